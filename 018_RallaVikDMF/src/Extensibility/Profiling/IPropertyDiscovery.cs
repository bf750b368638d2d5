/*
 * Declares COM-visible property-discovery state for one or more files: base, current and original
 * names, extension, count, server, gathered IMetadata and a settable selected content type. It
 * points back to IMetadataPrompter, which in turn exposes this interface. FocusField takes the
 * ISPField to focus.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Profiling
{
    [ComVisible(true)]
    [Guid("20A17754-9822-422D-86C7-BDCC783F8179")]
    public interface IPropertyDiscovery
    {
        string BaseFileName { get; set; }
        bool Cancelled { get; }
        int FileCount { get; }
        string FileExtension { get; }
        string FileName { get; }
        bool IsCopyOrMove { get; }
        bool IsSingleItemOperation { get; }
        IEnumerable<IMetadata> Metadata { get; }
        IMetadataPrompter MetadataPrompter { get; }
        string OriginalFileName { get; set; }
        IServer Server { get; }
        bool FileNameChanged();
        ISPContentType SelectedContentType { get; set; }
        bool ReuseProperties { get; }
        void FocusField(ISPField field);
    }
}
