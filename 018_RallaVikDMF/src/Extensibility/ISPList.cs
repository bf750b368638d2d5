using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Represents a SharePoint list.
    /// </summary>
    [ComVisible(true)]
    [Guid("70945072-7E40-4C9F-A4AC-8E2A7EEB9BAE")]
    public interface ISPList
    {
        /// <summary>
        /// Gets the GUID of the list.
        /// </summary>
        Guid Id { get; }

        /// <summary>
        /// Gets the web relative URL of the list.
        /// </summary>
        string ListUrl { get; }


        /// <summary>
        /// Gets the parent web URL.
        /// </summary>
        string ParentWebURL { get; }

        /// <summary>
        /// Gets the title of the list.
        /// </summary>
        string Title { get; }

        /// <summary>
        /// Gets the parent web ID.
        /// </summary>
        Guid webID { get; }

        /// <summary>
        /// Gets the web relative URL of the web.
        /// </summary>
        string WebServerRelativeURL { get; }

        bool EnableMinorVersion { get; }

        bool EnableModeration { get; }

        bool EnableVersioning { get; }

        ISPFieldCollection Fields { get; }

        /// <summary>
        /// Maps a field's display name to its internal name, which is the key that
        /// ISPListItem.FieldExists and GetFieldValue take.
        /// </summary>
        string GetInternalFieldName(string displayName);

        bool IsPictureLibrary { get; }

        string Name { get; }

        bool RequireCheckout { get; }
    }
}
