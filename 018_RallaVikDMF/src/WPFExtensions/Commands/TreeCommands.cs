using System.Windows.Input;

namespace RallaVik.DMF.WPFExtensions.Commands
{
    /// <summary>
    /// Commands of the tree; each is named by its CommandNames value, which is what a RemoteCommand carries.
    /// </summary>
    public static class TreeCommands
    {
        public static readonly RoutedCommand AddEmailContentTypeCommand = new RoutedCommand(CommandNames.AddEmailContentTypeCommand, typeof(TreeCommands));
        public static readonly RoutedCommand AddToFavoritesCommand = new RoutedCommand(CommandNames.AddToFavoritesCommand, typeof(TreeCommands));
        public static readonly RoutedCommand AdvancedBrowserSearchCommand = new RoutedCommand(CommandNames.AdvancedBrowserSearchCommand, typeof(TreeCommands));
        public static readonly RoutedCommand AlertCommand = new RoutedCommand(CommandNames.AlertCommand, typeof(TreeCommands));
        public static readonly RoutedCommand ClearFilterCommand = new RoutedCommand(CommandNames.ClearFilterCommand, typeof(TreeCommands));
        public static readonly RoutedCommand CollapseAllCommand = new RoutedCommand(CommandNames.CollapseAllCommand, typeof(TreeCommands));
        public static readonly RoutedCommand ConnectSPWorkSpaceCommand = new RoutedCommand(CommandNames.ConnectSPWorkSpaceCommand, typeof(TreeCommands));
        public static readonly RoutedCommand CreateContainerCommand = new RoutedCommand(CommandNames.CreateContainerCommand, typeof(TreeCommands));
        public static readonly RoutedCommand CreateDocumentSetCommand = new RoutedCommand(CommandNames.CreateDocumentSetCommand, typeof(TreeCommands));
        public static readonly RoutedCommand CreateFavGroupCommand = new RoutedCommand(CommandNames.CreateFavGroupCommand, typeof(TreeCommands));
        public static readonly RoutedCommand CreateFolderCommand = new RoutedCommand(CommandNames.CreateFolderCommand, typeof(TreeCommands));
        public static readonly RoutedCommand CreateLibraryCommand = new RoutedCommand(CommandNames.CreateLibraryCommand, typeof(TreeCommands));
        public static readonly RoutedCommand CreateNewDocumentSetCommand = new RoutedCommand(CommandNames.CreateNewDocumentSetCommand, typeof(TreeCommands));
        public static readonly RoutedCommand CreateNewFolderCommand = new RoutedCommand(CommandNames.CreateNewFolderCommand, typeof(TreeCommands));
        public static readonly RoutedCommand DeleteCommand = new RoutedCommand(CommandNames.DeleteCommand, typeof(TreeCommands));
        public static readonly RoutedCommand DeleteFavouriteGroupCommand = new RoutedCommand(CommandNames.DeleteFavouriteGroupCommand, typeof(TreeCommands));
        public static readonly RoutedCommand FilterFoldersCommand = new RoutedCommand(CommandNames.FilterFoldersCommand, typeof(TreeCommands));
        public static readonly RoutedCommand FilterHubsAndSitesCommand = new RoutedCommand(CommandNames.FilterHubsAndSitesCommand, typeof(TreeCommands));
        public static readonly RoutedCommand FilterSitesAndLibrariesCommand = new RoutedCommand(CommandNames.FilterSitesAndLibrariesCommand, typeof(TreeCommands));
        public static readonly RoutedCommand FilterSitesCollectionsByFavsCommand = new RoutedCommand(CommandNames.FilterSitesCollectionsByFavsCommand, typeof(TreeCommands));
        public static readonly RoutedCommand FilterSitesCollectionsCommand = new RoutedCommand(CommandNames.FilterSitesCollectionsCommand, typeof(TreeCommands));
        public static readonly RoutedCommand HighlightUrlCommand = new RoutedCommand(CommandNames.HighlightUrlCommand, typeof(TreeCommands));
        public static readonly RoutedCommand ManagePermissionsCommand = new RoutedCommand(CommandNames.ManagePermissionsCommand, typeof(TreeCommands));
        public static readonly RoutedCommand MoveFavGroupCommand = new RoutedCommand(CommandNames.MoveFavGroupCommand, typeof(TreeCommands));
        public static readonly RoutedCommand MoveFavouriteCommand = new RoutedCommand(CommandNames.MoveFavouriteCommand, typeof(TreeCommands));
        public static readonly RoutedCommand MoveToCommand = new RoutedCommand(CommandNames.MoveToCommand, typeof(TreeCommands));
        public static readonly RoutedCommand NavigateBackCommand = new RoutedCommand(CommandNames.NavigateBackCommand, typeof(TreeCommands));
        public static readonly RoutedCommand NavigateForwardCommand = new RoutedCommand(CommandNames.NavigateForwardCommand, typeof(TreeCommands));
        public static readonly RoutedCommand NavigateToUrlCommand = new RoutedCommand(CommandNames.NavigateToUrlCommand, typeof(TreeCommands));
        public static readonly RoutedCommand OpenInFileExplorerCommand = new RoutedCommand(CommandNames.OpenInFileExplorerCommand, typeof(TreeCommands));
        public static readonly RoutedCommand PropertiesCommand = new RoutedCommand(CommandNames.PropertiesCommand, typeof(TreeCommands));
        public static readonly RoutedCommand RemoveFavouriteCommand = new RoutedCommand(CommandNames.RemoveFavouriteCommand, typeof(TreeCommands));
        public static readonly RoutedCommand RenameFavGroupCommand = new RoutedCommand(CommandNames.RenameFavGroupCommand, typeof(TreeCommands));
        public static readonly RoutedCommand RenameFavouriteCommand = new RoutedCommand(CommandNames.RenameFavouriteCommand, typeof(TreeCommands));
        public static readonly RoutedCommand ResetTreeCommand = new RoutedCommand(CommandNames.ResetTreeCommand, typeof(TreeCommands));
        public static readonly RoutedCommand SearchSiteTreeCommand = new RoutedCommand(CommandNames.SearchSiteTreeCommand, typeof(TreeCommands));
        public static readonly RoutedCommand SearchThisSiteCommand = new RoutedCommand(CommandNames.SearchThisSiteCommand, typeof(TreeCommands));
        public static readonly RoutedCommand SendAsLinkCommand = new RoutedCommand(CommandNames.SendAsLinkCommand, typeof(TreeCommands));
        public static readonly RoutedCommand ShareCommand = new RoutedCommand(CommandNames.ShareCommand, typeof(TreeCommands));
        public static readonly RoutedCommand ShowMask = new RoutedCommand(CommandNames.ShowMask, typeof(TreeCommands));
        public static readonly RoutedCommand ShowRecycleBinItemsCommand = new RoutedCommand(CommandNames.ShowRecycleBinItemsCommand, typeof(TreeCommands));
        public static readonly RoutedCommand SignInAnotherAccountCommand = new RoutedCommand(CommandNames.SignInAnotherAccountCommand, typeof(TreeCommands));
        public static readonly RoutedCommand SignInCommand = new RoutedCommand(CommandNames.SignInCommand, typeof(TreeCommands));
        public static readonly RoutedCommand SignedInCommand = new RoutedCommand(CommandNames.SignedInCommand, typeof(TreeCommands));
        public static readonly RoutedCommand TakeAllOfflineCommand = new RoutedCommand(CommandNames.TakeAllOfflineCommand, typeof(TreeCommands));
        public static readonly RoutedCommand OpenCommand = new RoutedCommand(CommandNames.OpenCommand, typeof(TreeCommands));
        public static readonly RoutedCommand RefreshCommand = new RoutedCommand(CommandNames.RefreshCommand, typeof(TreeCommands));
    }
}
