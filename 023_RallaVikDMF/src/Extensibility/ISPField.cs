using System.Runtime.InteropServices;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Represents a SharePoint field.
    /// </summary>
    [ComVisible(true)]
    [Guid("303DC8AF-51B9-4D4A-9C91-2E9B4BC5D715")]
    public interface ISPField
    {
        /// <summary>
        /// Gets the internal name of the field.
        /// </summary>
        string InternalName { get; }

        /// <summary>
        /// Gets the LCID.
        /// </summary>
        int LCID { get; }

        /// <summary>
        /// Gets the type of the field.
        /// </summary>
        string Type { get; }
    }
}
