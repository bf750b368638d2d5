/*
 * Defines the types that extensions and the tree view share: bit-flag enums for item types and
 * tree modes, an insert position, a 64-bit permission mask, and COM-visible interfaces for reading
 * the tree's selected item and an extension's metadata. None of these types holds state. The
 * [Flags] enums take values that combine with | and are tested with &.
 */
using RallaVik.DMF.Extensibility.Commands;
using System;
using System.ComponentModel.Composition;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Each member is a distinct power of two, so values combine without overlap: Site | Library is
    /// 4 + 8 = 12, and None (0) sets no bit.
    /// </summary>
    [Flags, Guid("A306015E-1768-44FA-8042-E38DE57AD08D")]
    public enum TreeItemTypes
    {
        None = 0,
        WebApplication = 1,
        SiteCollection = 2,
        Site = 4,
        Library = 8,
        Folder = 16,
        DocumentSet = 32,
        MetadataNavigationFolderGroup = 64,
        MetadataNavigationTaxonomyTerm = 128,
        MetadataNavigationTaxonomyTermSet = 256,
        MetadataNavigationContentType = 512,
        MetadataNavigationContentTypeGroup = 1024,
        MetadataNavigationChoice = 2048,
        MetadataNavigationChoiceGroup = 4096,
        Servers = 8192,
        HubSite = 16384,
        /// <summary>
        /// All sets every bit from 1 through 16384, which sums to 32767. A new member is not
        /// included unless it is also added here.
        /// </summary>
        All = WebApplication | SiteCollection | Site | Library | Folder | DocumentSet | MetadataNavigationChoiceGroup | MetadataNavigationChoice | MetadataNavigationContentTypeGroup | MetadataNavigationContentType | MetadataNavigationTaxonomyTermSet | MetadataNavigationTaxonomyTerm | MetadataNavigationFolderGroup | Servers | HubSite
    }

    [Flags, Guid("FBB158CE-B016-4927-A6AF-CB97C4591419")]
    public enum TreeModes
    {
        SharePoint = 0x1,
        Favourites = 0x2,
        AddFavourite = 0x4,
        Recents = 0x8,
        Search = 0x10,
        /// <summary>
        /// All is 0x1F, or 31. There is no zero member, so default(TreeModes) has no name.
        /// </summary>
        All = SharePoint | Favourites | AddFavourite | Recents | Search
    }

    [Guid("4CDA59D7-684F-40D7-B873-13BF0D917CC6")]
    public enum InsertPosition
    {
        /// <summary>
        /// Before is 0, so it is this enum's default value.
        /// </summary>
        Before,
        After
    }


    /// <summary>
    /// It is backed by ulong because several bits lie above 32. EditMyUserInfo is 2^40 and
    /// EnumeratePermissions is 2^62.
    /// </summary>
    [Flags, ComVisible(true), Guid("1A802A6D-3F1F-47D8-BB68-0C5D011D9C69")]
    public enum BasePermissions : ulong
    {
        AddAndCustomizePages = 262144UL,
        AddDelPrivateWebParts = 268435456UL,
        AddListItems = 2UL,
        AnonymousSearchAccessList = 8192UL,
        AnonymousSearchAccessWebLists = 2147483648UL,
        ApplyStyleSheets = 1048576UL,
        ApplyThemeAndBorder = 524288UL,
        ApproveItems = 16UL,
        BrowseDirectories = 67108864UL,
        BrowseUserInfo = 134217728UL,
        CancelCheckout = 256UL,
        CreateAlerts = 549755813888UL,
        CreateGroups = 16777216UL,
        CreateSSCSite = 4194304UL,
        DeleteListItems = 8UL,
        DeleteVersions = 128UL,
        EditListItems = 4UL,
        EditMyUserInfo = 1099511627776UL,
        EmptyMask = 0UL,
        EnumeratePermissions = 4611686018427387904UL,
        /// <summary>
        /// FullMask is 2^63 − 1, every bit but the highest, so it contains every other member,
        /// including EnumeratePermissions at bit 62.
        /// </summary>
        FullMask = 9223372036854775807UL,
        ManageAlerts = 274877906944UL,
        ManageLists = 2048UL,
        ManagePermissions = 33554432UL,
        ManagePersonalViews = 512UL,
        ManageSubwebs = 8388608UL,
        ManageWeb = 1073741824UL,
        Open = 65536UL,
        OpenItems = 32UL,
        UpdatePersonalWebParts = 536870912UL,
        UseClientIntegration = 68719476736UL,
        UseRemoteAPIs = 137438953472UL,
        ViewFormPages = 4096UL,
        ViewListItems = 1UL,
        ViewPages = 131072UL,
        ViewUsageData = 2097152UL,
        ViewVersions = 64UL,
    }

    [ComVisible(true), Guid("D815D989-1FDA-48B3-9DF6-BFCFB1EE71C9")]
    public interface IDMFTreeView
    {
        void RefreshSelectedItem();
        IDMFTreeViewItem SelectedItem { get; }
    }

    [ComVisible(true), Guid("71ACFB98-1DAF-4E46-8F62-90630FE7BBAE")]
    public interface IDMFTreeViewItem
    {
        TreeItemTypes BaseItemType { get; }
        Guid ID { get; }
        string Path { get; }
        /// <summary>
        /// Parent links each item to the one above it, so a caller can walk up the tree.
        /// </summary>
        IDMFTreeViewItem Parent { get; }
        string WebUrl { get; }
        string WebAppUrl { get; }
    }
}

namespace RallaVik.DMF.Extensibility
{
    [ComVisible(true), Guid("51698978-5CB7-46DE-9DCE-3183E307C0A6")]
    public interface IDMFExtension
    {
        string Author { get; }
        string Name { get; }
        /// <summary>
        /// Version values are plain strings here, and nothing in this file parses or compares them.
        /// </summary>
        string MinSupportedVersion { get; }
        string Version { get; }
        bool RequiresLicence { get; }
        string[] ConfigurationFiles { get; }
    }
}
