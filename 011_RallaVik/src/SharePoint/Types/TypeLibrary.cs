/*
 * Defines a field description and an extended list. ImvSpList derives from ISPList and redeclares
 * its members with setters, adding folder creation, field schema lookup and a web URL. Because the
 * redeclared members hide the base ones, which member runs depends on whether the caller holds the
 * object as ImvSpList or as ISPList.
 */
namespace RallaVik.SharePoint.Types
{
    using System;
    
    public interface IItemField
    {
        string CAMLName { get; set; }

        string DisplayFormat { get; set; }

        /// <summary>
        /// DisplayValue is the only get-only member, so it cannot be assigned through this
        /// interface.
        /// </summary>
        string DisplayValue { get; }

        Guid ID { get; set; }

        string InternalName { get; set; }

        bool IsLookup { get; set; }

        string Name { get; set; }

        string SourceType { get; set; }

        string Type { get; set; }

        string Value { get; set; }
        int LCID { get; set; }
        bool Hidden { get; set; }
        string SchemaXml { get; set; }
        bool IsSharePointInternalField { get; set; }
    }

    public interface ImvSpList : DMF.Extensibility.ISPList
    {
        bool EnableFolderCreation { get; set; }

        bool EnableMinorVersion { get; set; }

        bool EnableModeration { get; set; }

        bool EnableVersioning { get; set; }

        /// <summary>
        /// Fields is typed miveRenFieldCollection here, hiding the base ISPFieldCollection Fields
        /// rather than overriding it.
        /// </summary>
        miveRenFieldCollection Fields { get; set; }

        string GetInternalFieldName(string displayName);

        string GetFieldSchemaXml(string internalFieldName);

        Guid Id { get; set; }

        bool IsPictureLibrary { get; set; }

        string ListUrl { get; set; }

        string Name { get; set; }

        string ParentWebURL { get; set; }

        bool RequireCheckout { get; set; }

        string Title { get; set; }

        string WebUrl { get; set; }

        Guid webID { get; set; }
    }
}
