namespace RallaVik.DMF.WPFExtensions.TreeView;

using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;

/// <summary>
/// What the Outlook add-in (024) asks of the tree from its ribbon, panes and information bar; each
/// acts on the selected node and calls the handlers of the tree commands.
/// </summary>
public partial class TreeView
{
    /// <summary>The local service has loaded its caches, so favourites and recents can be shown.</summary>
    public bool CheckReady
    {
        get
        {
            var ready = false;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => ready = proxy.CheckReady());
            return ready;
        }
    }

    /// <summary>SetMode goes to a given location in any case, so enforceNavigateToLocation asks nothing more.</summary>
    public void SetMode(TreeMode mode, string navigateLocation, bool highlightOnly, bool enforceNavigateToLocation) =>
        SetMode(mode, navigateLocation, highlightOnly);

    public bool FilterCanExecute() =>
        SelectedItem is TreeItemVM { HasChildren: true } item && (item.FilterType == FilterType.SitesAndLibraries || IsFolderContainer(item));

    public bool AddFavoriteCanExecute() =>
        SelectedItem is TreeItemVM item && item.SupportsNavigation && item.CanNavigate && CurrentMode != TreeMode.Favourites
        && item is not RecycleBinVM && item is not DummyVM;

    public Task AddFavoriteExecutedAsync()
    {
        if (SelectedItem is TreeItemVM item)
        {
            ShowFavouriteDialog(item, null, FavouriteOperation.Add);
        }

        return Task.CompletedTask;
    }

    /// <summary>The synced favourites changed in the settings: the favourites are read again.</summary>
    public async Task RefreshSyncedFavoritesAfterUpdateAsync(FavouriteRootVM root, bool expand)
    {
        await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
        if (CurrentMode is TreeMode.Favourites or TreeMode.AddFavourite)
        {
            SetMode(CurrentMode);
            favTop.IsExpanded = expand;
        }
    }

    /// <summary>Search this site: a mask scoped to the selected node, and the node.</summary>
    public (Search.SearchMask, TreeItemVM) TryGetSelectedItemSearchMask()
    {
        var item = TryGetRightClickItem(out var clicked) && clicked != null ? clicked : SelectedItem as TreeItemVM;
        return (item == null ? null : new Search.SearchMask { Location = item.Path, ServerLocation = item.WebAppUrl }, item);
    }

    public void NavigateToUrl(string url, bool highlightOnly, bool loadAllChildren) =>
        _ = NavigateToUrlAsync(url, highlightOnly, loadAllChildren, !highlightOnly);

    public async Task<TreeItemVM> NavigateToChildOfSelectedItemAsync(string url) =>
        SelectedItem is TreeItemVM item ? (await item.NavigateToChildItemAsync(url, false, true)).selectedTreeItem : null;

    /// <summary>Goes to the location among the roots of the current mode (search, home); false when it is not there.</summary>
    public async Task<bool> TryNavigateToPathInNonBrowseModeAsync(string url) =>
        await NavigateToUrlAsync(url, false, false, true) != null;

    /// <summary>The local folder of a location taken offline (legacy take-offline): created with its hidden TreeItemVM.xml.</summary>
    public static string EnsureLocalOfflineLocation(TreeViewItem treeViewItem) =>
        treeViewItem?.DataContext is TreeItemVM item ? EnsureLocalOfflineLocation(item) : null;

    /// <summary>The file list asks to drop the selected files from the recent files.</summary>
    public void RemoveRecentFileItems(RoutedEventArgs e)
    {
        if (e.OriginalSource is List<FileListItem> { Count: > 0 } items)
        {
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => proxy.DeleteRecentFiles(items));
            RaiseEvent(new RoutedEventArgs(RefreshFilelist, this));
        }

        e.Handled = true;
    }

    /// <summary>Item1: the right-clicked node is a favourite (in a favourites group).</summary>
    public (bool, TreeItemVM) IsCurrentTreeItemAFavorite()
    {
        var found = TryGetRightClickItem(out var item) && item != null;
        return (found && FavouriteGroupVM.GetFavoriteAndGroupFromNode(item).favoritesGroup != null, item);
    }
}
