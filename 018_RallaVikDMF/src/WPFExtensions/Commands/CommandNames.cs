/*
 * Collects the string identifiers for commands, grouped by the menu or panel that offers them, so
 * code passes these constants instead of repeating literals. Because they are const, each value is
 * copied into every referencing assembly at compile time. Changing a string therefore takes effect
 * only in assemblies rebuilt afterwards, and any copy compiled earlier keeps the old text.
 */
namespace RallaVik.DMF.WPFExtensions.Commands
{
    public static class CommandNames
    {   // Item Commands
        #region ========== ITEM COMMANDS ==========
        /// <summary>
        /// Delete is a separate identifier from DeleteFile and DeleteSelection further down. A
        /// handler matched on one of these strings does not receive the others.
        /// </summary>
        public const string   OpenInBrowserCommand = "OpenInBrowser";
        public const string   DeleteCommand = "Delete";
        #endregion

        #region ========== HEADER ==========
        /// <summary>
        /// Several values differ from their constant names, such as RecycleBin here and
        /// FilterSiteCollections below. Code that matches on strings must use the value, not the
        /// constant's name.
        /// </summary>
        public const string ShowRecycleBinItemsCommand = "RecycleBin";
        public const string SearchSiteTreeCommand = "SearchSiteTree";
        public const string AdvancedBrowserSearchCommand = "AdvancedBrowserSearch";
        public const string FilterFoldersCommand = "FilterFolders";
        public const string FilterSitesAndLibrariesCommand = "FilterSitesAndLibraries";
        public const string FilterSitesCollectionsCommand = "FilterSiteCollections";
        public const string FilterHubsAndSitesCommand = "FilterHubsAndSites";
        public const string ClearFilterCommand = "ClearFilter";
        public const string FilterSitesCollectionsByFavsCommand = "FilterSiteCollectionsByFavs";
        public const string AddToFavoritesCommand = "AddToFavorites";
        #endregion

        #region ========== TREE MENU ==========
        /// <summary>
        /// CreateFolder and CreateNewFolder, and CreateDocumentSet and CreateNewDocumentSet, are
        /// distinct strings and so distinct commands.
        /// </summary>
        public const string CreateLibraryCommand = "CreateLibrary";
        public const string CreateFolderCommand = "CreateFolder";
        public const string CreateNewFolderCommand = "CreateNewFolder";
        public const string CreateContainerCommand = "CreateContainer";
        public const string ConnectSPWorkSpaceCommand = "ConnectSPWorkSpace";
        public const string TakeAllOfflineCommand = "TakeAllOffline";
        public const string RefreshNodeCommand = "RefreshNode";
        public const string ResetTreeCommand = "ResetTree";
        public const string PropertiesCommand = "Properties";
        public const string NavigateToUrlCommand = "NavigateToUrl";
        public const string CreateNewDocumentSetCommand = "CreateNewDocumentSet";
        public const string CreateDocumentSetCommand = "CreateDocumentSet";
        public const string CreateFolderOrDocumentSetCommand = "CreateFolderOrDocumentSet";
        public const string MoveToCommand = "MoveTo";
        public const string ShareCommand = "Share";
        /// <summary>
        /// ShowMask has no Command suffix in its name, and its value is ShowSearchMask.
        /// </summary>
        public const string ShowMask = "ShowSearchMask";
        #endregion

        #region ========== Favourites ==========
        public const string DeleteFavouriteGroupCommand = "DeleteFavouriteGroup";
        public const string CreateFavGroupCommand = "CreateFavouriteGroup";
        public const string RenameFavGroupCommand = "RenameFavouriteGroup";
        public const string MoveFavGroupCommand = "MoveFavouriteGroup";

        /// <summary>
        /// The value RemoveAllFavouritesForServer is worded differently from the constant name.
        /// </summary>
        public const string RemoveMissingServerFavoritesCommand = "RemoveAllFavouritesForServer";
        public const string RemoveFavouriteCommand = "RemoveFavourite";
        public const string MoveFavouriteCommand = "MoveFavourite";
        public const string RenameFavouriteCommand = "RenameFavourite";
        #endregion

        #region ========== TreeCommands ==========
        /// <summary>
        /// Unlike most other groups, several values here keep the Command suffix, such as
        /// SearchHubCommand, NavigateBackCommand and SignInCommand. The string is therefore not
        /// always the name minus Command.
        /// </summary>
        public const string SearchHubCommand = "SearchHubCommand";
        public const string SearchThisSiteCommand = "SearchThisSite";
        public const string NavigateBackCommand = "NavigateBackCommand";
        public const string NavigateForwardCommand = "NavigateForwardCommand";
        public const string CollapseAllCommand = "CollapseAll";
        public const string ManagePermissionsCommand = "ManagePermissions";
        public const string AddEmailContentTypeCommand = "AddEmailContentType";
        public const string SignInCommand = "SignInCommand";
        public const string SignedInCommand = "SignedInCommand";
        public const string SignInAnotherAccountCommand = "SignInAnotherAccountCommand";        
        public const string ManageOfflineFilesCommand = "ManageOfflineFiles";
        public const string HighlightUrlCommand = "HighlightUrl";
        #endregion

        #region ========== ListDataView CONTEXT MENU ITEMS ==========
        public const string CopyURLCommand = "CopyURL";
        public const string OpenCommand = "Open";
        public const string OpenWithCommand = "OpenWith";
        public const string OpenLocationCommand = "OpenFileLocation";
        public const string RemoveInRecentFilesCommand = "RemoveInRecentFiles";
        public const string RestoreSelectionCommand = "RestoreSelection";
        public const string DeleteSelectionCommand = "DeleteSelection";
        public const string OpenReadOnlyCommand = "OpenReadOnly";
        public const string OpenVersionCommand = "OpenVersion";
        public const string CheckInCommand = "CheckIn";
        public const string DiscardCheckOutCommand = "DiscardCheckOut";
        public const string CheckOutCommand = "CheckOut";
        public const string RenameCommand = "RenameFile";
        public const string RenameRecentFileCommand = "RenameRecentFile";
        public const string DownloadCommand = "DownloadFile";
        public const string SendAsFileCommand = "SendAsFile";
        public const string SendAsLinkCommand = "SendAsLink";
        public const string PrintCommand = "PrintFile";
        public const string ViewHistoryCommand = "ViewHistory";
        public const string ComplianceDetailsCommand = "ComplianceDetails";
        public const string ViewPropertiesCommand = "ViewProperties";
        public const string RefreshCommand = "Refresh";
        public const string TakeOfflineCommand = "TakeFileOffline";
        public const string DeleteFileCommand = "DeleteFile";
        public const string AuditCommand = "Audit";
        public const string SendAsCommand = "SendAs";
        /// <summary>
        /// ComplianceCommand and ComplianceMenuCommand hold the same string. A lookup by value
        /// cannot tell them apart, and a dictionary keyed on both strings would reject the second
        /// as a duplicate key.
        /// </summary>
        public const string ComplianceCommand = "Compliance";
        public const string ComplianceMenuCommand = "Compliance";
        public const string HoldCommand = "Hold";
        public const string DeclareRecordCommand = "Declare";
        public const string UnDeclareRecordCommand = "UnDeclare";
        /// <summary>
        /// These version commands and RefreshVersions have no Command suffix in their constant
        /// names.
        /// </summary>
        public const string RestoreVersion = "RestoreVersion";
        public const string DeleteVersion = "DeleteVersion";
        public const string DeleteMinorVersions = "DeleteMinorVersions";
        public const string DeleteAllVersions = "DeleteAllVersions";
        public const string CompareDocumentCommand = "CompareDocuments";
        public const string PasteCommand = "Paste";
        public const string RefreshVersions = "RefreshVersions";
        /// <summary>
        /// The value is spelled Standardise while the name uses Standardize.
        /// </summary>
        public const string StandardizeCommand = "Standardise";
        public const string AlertCommand = "Alert";
        public const string OpenInFileExplorerCommand = "OpenInFileExplorer";
            #endregion
    }
}
