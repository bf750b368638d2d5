using System.Runtime.InteropServices;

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
        /// Gets the format
        /// </summary>
        string Format { get; }

        /// <summary>
        /// Gets the internal name.
        /// </summary>
        string InternalName { get; }

        /// <summary>
        /// Gets the LCID of the field.
        /// </summary>
        int LCID { get; }

        /// <summary>
        /// Gets the display name of the field.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Gets the type of the field.
        /// </summary>
        string Type { get; }

        /// <summary>
        /// Gets the full xml for the field.
        /// </summary>
        string Xml { get; }
    }
}
