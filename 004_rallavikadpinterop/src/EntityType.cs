/*
 * Describes an entity kind backed by a SharePoint web or library. It records whether the user may
 * create one and where, pending-library details, a parent name, an optional child type and whether
 * a parent must be selected. Equality compares only names, ignoring case.
 */
using System;

namespace rallavik.adp.interop
{
    public class EntityType : IEquatable<EntityType>
    {
        public EntityType() { }

        public EntityType(string name, SPObjectType sharePointObjectType)
        {
            Name = name;
            SharePointObjectType = sharePointObjectType;
        }

        public string Name { get; set; }
        public bool IsUserAllowedToCreateEntity { get; set; }
        public string CreateEntityUrl { get; set; }
        public bool PendingLibraryExists { get; set; }
        public string PendingLibraryUrl { get; set; }
        public string PendingSiteUrl { get; set; }
        public string PendingTitle { get; set; }
        public SPObjectType SharePointObjectType { get; set; }
        public string ParentName { get; set; }

        public EntityType Child { get; set; }
        public bool RequiresParentSelection { get; set; }

        public bool Equals(EntityType other)
        {
            // A null other or a null Name throws NullReferenceException; "Matter" equals "MATTER"
            // under this comparison.
            return Name.Equals(other.Name, StringComparison.InvariantCultureIgnoreCase);
        }
    }

    public enum SPObjectType
    {
        Web,
        Library
    }
}
