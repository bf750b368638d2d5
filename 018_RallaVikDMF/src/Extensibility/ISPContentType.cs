using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Represents a SharePoint content type.
    /// </summary>
    [ComVisible(true)]
    [Guid("35421C54-CCF0-49B4-8A8A-F3FB3CB41BF9")]
    public interface ISPContentType
    {
        /// <summary>
        /// Gets the ID of the content type.
        /// </summary>
        string Id { get; }

        /// <summary>
        /// Gets the name of the content type
        /// </summary>
        string Name { get; }
    }
}
