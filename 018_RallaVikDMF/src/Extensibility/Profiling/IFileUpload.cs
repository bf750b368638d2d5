/*
 * Declares one COM-visible file in an upload. It holds the local file, name, extension and
 * destination path, along with flags for cancelled, success, duplicate search and complete
 * metadata. It also carries an XmlNode for updates, its field values and its list item.
 */
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Xml;

namespace RallaVik.DMF.Extensibility.Profiling
{
    [ComVisible(true)]
    [Guid("60B70E72-D213-48FE-96B1-3CE7DF879C2D")]
    public interface IFileUpload
    {
        bool Cancelled { get; set; }
        string DestinationFilePath { get; set; }
        string LocalFilePath { get; }
        bool MetadataComplete { get; set; }
        bool SearchDuplicate { get; set; }
        bool Success { get; set; }
        XmlNode UpdateXml { get; set; }
        IDictionary<string, string> Values { get; }
        IEnumerable<IFieldValue> FieldValues { get; }
        string FileName { get; set; }
        ISPListItem ListItem { get; }
        FileInfo File { get; set; }
        string FileExtension { get; }
    }
}
