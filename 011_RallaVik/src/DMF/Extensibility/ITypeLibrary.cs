/*
 * Declares read-only views of a principal, a list and a list item, each marked ComImport,
 * TypeIdentifier and a Guid so the runtime's type equivalence can treat it as one type with an
 * interface of the same GUID declared in another assembly. ISPList hands out its fields as an
 * ISPFieldCollection and turns one name string into another. ISPListItem takes a name string to
 * test for a field and read its value, or gives all values at once as a dictionary.
 */
namespace RallaVik.DMF.Extensibility
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;
    
    /// <summary>
    /// Type equivalence matches on this Guid, so editing it cuts the link to the equivalent
    /// interface.
    /// </summary>
    [ComImport, TypeIdentifier, Guid("5F0C0887-A75B-46CE-8DE4-57D1A9EBB19E")]
    public interface ISPPrincipal
    {
        string Department { get; }

        string DisplayName { get; }

        string Email { get; }

        int Id { get; }

        bool IsGroup { get; }

        string JobTitle { get; }

        string LoginName { get; }

        string Name { get; }
    }

    [ComImport, TypeIdentifier, Guid("70945072-7E40-4C9F-A4AC-8E2A7EEB9BAE")]
    public interface ISPList
    {
        bool EnableMinorVersion { get; }

        bool EnableModeration { get; }

        bool EnableVersioning { get; }

        ISPFieldCollection Fields { get; }

        string GetInternalFieldName(string displayName);

        Guid Id { get; }

        bool IsPictureLibrary { get; }

        string ListUrl { get; }

        string Name { get; }

        string ParentWebURL { get; }

        bool RequireCheckout { get; }

        string Title { get; }

        Guid webID { get; }

        string WebServerRelativeURL { get; }
    }

    [ComImport, TypeIdentifier, Guid("4CB279DA-10C4-4CB6-911D-B72ED9625CFD")]
    public interface ISPListItem
    {
        string ContentType { get; }

        string ContentTypeId { get; }

        string EncodedAbsUrl { get; }

        string FileLeafRef { get; }

        string FileName { get; }

        string FileRef { get; }

        string GUID { get; }

        /// <summary>
        /// Id here is a string, while ISPPrincipal.Id is an int, so comparing them needs a
        /// conversion.
        /// </summary>
        string Id { get; }

        string Modified { get; }

        string PermissionMask { get; }

        string RootServerURL { get; }

        string Title { get; }

        string UniqueID { get; }

        string URL { get; }

        /// <summary>
        /// Calling FieldExists first avoids depending on what GetFieldValue does with a name the
        /// item lacks.
        /// </summary>
        bool FieldExists(string internalName);

        string GetFieldValue(string internalName);

        bool IsCheckedOut();

        IDictionary<string, string> Values { get; }
    }
}
