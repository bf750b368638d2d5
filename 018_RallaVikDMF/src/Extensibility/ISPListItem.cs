using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Represents a SharePoint list item.
    /// </summary>
    [ComVisible(true)]
    [Guid("4CB279DA-10C4-4CB6-911D-B72ED9625CFD")]
    public interface ISPListItem
    {
        /// <summary>
        /// Gets the absolute URL.
        /// </summary>
        string EncodedAbsUrl { get; }

        /// <summary>
        /// Gets the ID of the list item.
        /// </summary>
        string Id { get; }

        /// <summary>
        /// Gets the unique ID of the list item.
        /// </summary>
        string UniqueID { get; }

        /// <summary>
        /// Gets the actual URL of the list item.
        /// </summary>
        string URL { get; }

        /// <summary>
        /// Gets the values of the list item.
        /// </summary>
        IDictionary<string, string> Values { get; }

        string ContentType { get; }

        string ContentTypeId { get; }

        string FileLeafRef { get; }

        string FileName { get; }

        string FileRef { get; }

        string GUID { get; }

        string Modified { get; }

        string PermissionMask { get; }

        string RootServerURL { get; }

        string Title { get; }

        /// <summary>
        /// Check this before calling GetFieldValue, because the argument is an internal name and
        /// not a display name.
        /// </summary>
        bool FieldExists(string internalName);

        string GetFieldValue(string internalName);

        bool IsCheckedOut();
    }
}
