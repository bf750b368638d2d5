using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Members take implicit values from zero upward, so COM callers see them as integers;
    /// inserting or reordering a member renumbers every later one.
    /// </summary>
    [ComVisible(true)]
    [Guid("679FA872-C6E8-4088-AC87-56341E8BF783")]
    public enum OutlookFileType
    {
        Attachment,
        Email,
        EmailNoAttachment,
        MailAsAttachment,
        File,
    }

    /// <summary>
    /// Types of items shown in the file list.
    /// </summary>
    [Flags]
    [ComVisible(true)]
    [Guid("EBD4A8F3-87A4-437C-9396-1623F9A3E737")]
    public enum ItemTypes
    {
        /// <summary>
        /// Every member is a single bit, so a command can support several item types at once; there
        /// is no zero member, so an empty set has no name.
        /// </summary>
        Default = 1 << 0,
        Lite = 1 << 1,
        Recent = 1 << 2,
        Search = 1 << 3,
        LiteFolder = 1 << 4,
        Folder = 1 << 5,
        Recycle = 1 << 6,
        Slim = 1 << 7,
        SearchFileSystem = 1 << 8,
        Shared = 1 << 9,
        /// <summary>
        /// All must list every flag by hand; a new item type added without updating it is left out
        /// of All.
        /// </summary>
        All = Default | Lite | Recent | Search | LiteFolder | Folder | Recycle | Slim | SearchFileSystem | Shared
    }

    /// <summary>
    /// Each member is one bit and None is zero, so combined masks can be tested with HasFlag or
    /// bitwise AND.
    /// </summary>
    [Flags]
    [ComVisible(true)]
    [Guid("A306015E-1768-44FA-8042-E38DE57AD08D")]
    public enum TreeItemTypes
    {
        None = 0,
        WebApplication = 1 << 0,
        SiteCollection = 1 << 1,
        Site = 1 << 2,
        Library = 1 << 3,
        Folder = 1 << 4,
        DocumentSet = 1 << 5,
        MetadataNavigationFolderGroup = 1 << 6,
        MetadataNavigationTaxonomyTerm = 1 << 7,
        MetadataNavigationTaxonomyTermSet = 1 << 8,
        MetadataNavigationContentType = 1 << 9,
        MetadataNavigationContentTypeGroup = 1 << 10,
        MetadataNavigationChoice = 1 << 11,
        MetadataNavigationChoiceGroup = 1 << 12,
        Servers = 1 << 13,
        HubSite = 1 << 14,
        /// <summary>
        /// All is built by hand from every flag through HubSite; a new flag must be added here too.
        /// </summary>
        All = WebApplication | SiteCollection | Site | Library | Folder | DocumentSet
            | MetadataNavigationFolderGroup | MetadataNavigationTaxonomyTerm | MetadataNavigationTaxonomyTermSet
            | MetadataNavigationContentType | MetadataNavigationContentTypeGroup | MetadataNavigationChoice | MetadataNavigationChoiceGroup | Servers
            | HubSite
    }

    /// <summary>
    /// Before is zero, so an unset InsertPosition means insert before the InsertAt command.
    /// </summary>
    [ComVisible(true)]
    [Guid("4CDA59D7-684F-40D7-B873-13BF0D917CC6")]
    public enum InsertPosition
    {
        Before,
        After,
    }

    /// <summary>
    /// Available TreeViewItem modes.
    /// </summary>
    [Flags]
    [ComVisible(true)]
    [Guid("FBB158CE-B016-4927-A6AF-CB97C4591419")]
    public enum TreeModes
    {
        SharePoint = 1 << 0,
        Favourites = 1 << 1,
        AddFavourite = 1 << 2,
        Recents = 1 << 3,
        Search = 1 << 4,

        /// <summary>
        /// All covers the five modes above; a mode added later is outside All unless it is listed
        /// here as well.
        /// </summary>
        All = SharePoint | Favourites | AddFavourite | Recents | Search
    }
}

namespace RallaVik.DMF.Extensibility.Office
{
    #region Office Interfaces

    /// <summary>
    /// Application member for the definition of external products.
    /// </summary>
    [ComVisible(true)]
    [Guid("B657A72B-C403-4D3B-A3F5-5DA5852C8494")]
    public interface IDmfApplication
    {
        /// <summary>
        /// Get the main win32 window handle of this product.
        /// </summary>
        IntPtr MainWindowHandle { get; }

        /// <summary>
        /// Get a string resource from the current product.
        /// </summary>
        /// <param name="resourceKey">
        /// The name of the resource to retrieval.
        /// </param>
        /// <returns>Localized string.</returns>
        string GetStringResource(string resourceKey);

        /// <summary>
        /// Get the Central Configuration management
        /// </summary>
        ICentralConfiguration CentralConfiguration { get; }
    }
    
    /// <summary>
    /// Location and RefreshData both act on the same central configuration file, so set Location
    /// before refreshing.
    /// </summary>
    [ComVisible(true)]
    [Guid("FD3653DA-551F-46F2-9C42-8DA225A70496")]
    public interface ICentralConfiguration
    {
        /// <summary>
        /// Get or set the active central configuration file.
        /// </summary>
        string Location { get; set; }

        /// <summary>
        /// Refresh all configuration data tied to the central configuration file.
        /// </summary>
        /// <param name="tcs">Remote callback for task completion.</param>
        void RefreshData(IRemoteTaskCompletionSource tcs = null);
    }
    #endregion
}
