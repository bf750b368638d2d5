using System.Collections;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Email
{
    [ComVisible(true)]
    [Guid("4D4ED1F5-DC51-4367-921C-AA26BA2F3CA2")]
    public interface IOutlookItemSaveInfo
    {
        /// <summary>
        /// Non-generic IDictionary, so keys and values come back as Object and must be cast by the
        /// reader.
        /// </summary>
        IDictionary FilePaths { get; }
    }
}
