using System;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Security.AccessControl;
using System.Security.Principal;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Content of a column header: the shown title (ToString, also the key of the saved column widths) and the field.
    /// </summary>
    public class ColumnHeaderValue
    {
        public string Title { get; }
        public string InternalName { get; }
        public ItemFilter Filter { get; }

        public ColumnHeaderValue(string title, string internalName, ItemFilter filter)
        {
            Title = title;
            InternalName = internalName;
            Filter = filter;
        }

        public override string ToString() => Title;
    }

    /// <summary>
    /// One value offered by a column filter, and whether it occurs in the currently filtered items.
    /// </summary>
    [DataContract]
    public class FilterChoiceResult
    {
        [DataMember] public string Value { get; set; }
        [DataMember] public string DisplayValue { get; set; }
        [DataMember] public bool IsInFilteredResults { get; set; }
    }

    /// <summary>
    /// An attachment of a previewed mail; Link carries its index ("?site=…&amp;index=3") for download and drag.
    /// </summary>
    public class PreviewAttachmentDetails
    {
        public string FileName { get; }
        public string DisplayName { get; }
        public string Url { get; }
        public int Index { get; }
        public Uri Link { get; }

        public PreviewAttachmentDetails(string fileName, string displayName, string sitePath, int index)
        {
            FileName = fileName;
            DisplayName = displayName;
            Url = sitePath;
            Index = index;
            Link = Uri.TryCreate($"{sitePath}?site={Uri.EscapeDataString(sitePath ?? string.Empty)}&index={index}", UriKind.Absolute, out var link) ? link : null;
        }

        public PreviewAttachmentDetails(PreviewAttachmentDetails other) : this(other.FileName, other.DisplayName, other.Url, other.Index)
        {
        }
    }

    /// <summary>
    /// A place offered for filing a mail: the saved location of a rule or a predicted one.
    /// </summary>
    public class SuggestedLocation
    {
        public string Url { get; set; }
        public string UrlDisplayName { get; set; }
        public bool IsPredefinedSaveLocation { get; set; }
    }
}

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// The current user's NTFS rights on a file (allow rules of the user and the groups, minus deny rules).
    /// </summary>
    public class UserFileAccessRights
    {
        private readonly FileSystemRights _allowed;

        public UserFileAccessRights(string path)
        {
            var identity = WindowsIdentity.GetCurrent();
            var sids = new[] { identity.User }.Concat(identity.Groups ?? Enumerable.Empty<IdentityReference>()).ToList();
            FileSystemRights allow = 0, deny = 0;
            foreach (FileSystemAccessRule rule in File.GetAccessControl(path).GetAccessRules(true, true, typeof(SecurityIdentifier)))
            {
                if (!sids.Contains(rule.IdentityReference)) continue;
                if (rule.AccessControlType == AccessControlType.Allow) allow |= rule.FileSystemRights;
                else deny |= rule.FileSystemRights;
            }

            _allowed = allow & ~deny;
        }

        private bool Has(FileSystemRights rights) => (_allowed & rights) == rights;

        public bool canRead() => Has(FileSystemRights.Read);
        public bool canReadData() => Has(FileSystemRights.ReadData);
        public bool canWriteData() => Has(FileSystemRights.WriteData);
        public bool canDelete() => Has(FileSystemRights.Delete);
        public bool canFullControl() => Has(FileSystemRights.FullControl);
    }
}
