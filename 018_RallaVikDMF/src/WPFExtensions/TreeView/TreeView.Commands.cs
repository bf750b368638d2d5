namespace RallaVik.DMF.WPFExtensions.TreeView;

using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Xml.Linq;

using DMFUtilities;

using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Dialogs;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs.ViewModel;

using Trace = DMFUtilities.Trace;

/// <summary>
/// The handlers of the tree commands bound in WireUpCommandBindingsAndEvents. Each acts on the
/// right-clicked (else the selected) node and calls what the local service and the dialogs offer.
/// </summary>
public partial class TreeView
{
    #region Helpers

    /// <summary>Sets CanExecute from the right-click item; no item, or a failing check, disables the command.</summary>
    private void CanExecuteFor(CanExecuteRoutedEventArgs e, Func<TreeItemVM, bool> condition)
    {
        try
        {
            e.CanExecute = TryGetRightClickItem(out var item) && item != null && condition(item);
        }
        catch (Exception ex)
        {
            Trace.WriteError($"Can Execute for {(e.Command as RoutedCommand)?.Name} failed. {ex}");
            e.CanExecute = false;
        }
    }

    /// <summary>Runs the action on the right-click item on the main thread, logs failures and tracks the command.</summary>
    private async void ExecuteFor(ExecutedRoutedEventArgs e, Func<TreeItemVM, Task> action)
    {
        try
        {
            await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
            if (TryGetRightClickItem(out var item) && item != null)
            {
                await action(item);
            }
        }
        catch (Exception ex)
        {
            Trace.WriteError(ex);
            DMFMessageBox.ShowError();
        }

        TrackRightClickCommand(e);
    }

    private void ExecuteFor(ExecutedRoutedEventArgs e, Action<TreeItemVM> action) =>
        ExecuteFor(e, item => { action(item); return Task.CompletedTask; });

    private static bool Has(TreeItemVM item, SPBasePermissions permissions) =>
        EnsureEffectiveBasePermissionsForCanExecute(item) && item.DoesUserHavePermissions(permissions);

    private static miveRenList? ListOf(TreeItemVM item) => item switch
    {
        ListVM listVm => listVm.List,
        FolderVM folderVm => folderVm.List,
        FolderGroupVM groupVm => groupVm.List,
        _ => null
    };

    /// <summary>Libraries, their "Folders" group and folders (not document sets) can hold new folders.</summary>
    private static bool IsFolderContainer(TreeItemVM item) =>
        item is ListVM or FolderGroupVM || (item is FolderVM && item is not DocumentSetVM);

    private bool IsFavourite(TreeItemVM item) =>
        CurrentMode == TreeMode.Favourites && item is not FavouriteGroupVM && item is not FavouriteRootVM
        && FavouriteGroupVM.GetFavoriteAndGroupFromNode(item).favoritesGroup != null;

    private async Task ReloadAsync(TreeItemVM item)
    {
        item.ReLoadChildrenAsync();
        item.IsExpanded = true;
        await Task.CompletedTask;
        RaiseEvent(new RoutedEventArgs(RefreshFilelist, this));
    }

    #endregion

    #region Location

    private void copyURLBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => !string.IsNullOrWhiteSpace(item.Path));

    private void copyURLBinding_Executed(object sender, ExecutedRoutedEventArgs e) =>
        ExecuteFor(e, item => Clipboard.SetText(item.Path));

    private void sendAsLinkBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => !string.IsNullOrWhiteSpace(item.Path));

    /// <summary>Opens a new mail in the default mail program with the location's name and address.</summary>
    private void sendAsLinkBinding_Executed(object sender, ExecutedRoutedEventArgs e) =>
        ExecuteFor(e, item => Process.Start($"mailto:?subject={Uri.EscapeDataString(item.Name)}&body={Uri.EscapeDataString(item.Path)}"));

    private void OpenLocationBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item.SupportsWebNavigation);

    private void OpenLocationBinding_Executed(object sender, ExecutedRoutedEventArgs e) =>
        ExecuteFor(e, item => FileHelper.OpenWebPageInBrowser(item.Path));

    private void AdvancedBrowserSearchBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item.SupportsWebNavigation && !string.IsNullOrEmpty(item.WebUrl));

    private void AdvancedBrowserSearchBinding_Executed(object sender, ExecutedRoutedEventArgs e) =>
        ExecuteFor(e, item => FileHelper.OpenWebPageInBrowser(item.WebUrl.TrimEnd('/') + "/_layouts/OSSSearchResults.aspx"));

    private void NavigateURLBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        e.CanExecute = e.Parameter is string url && !string.IsNullOrWhiteSpace(url);

    private async void NavigateURLBinding_Executed(object sender, ExecutedRoutedEventArgs e)
    {
        await NavigateToUrlAsync((string)e.Parameter, false, false, true);
    }

    private async void HighlightURLBinding_Executed(object sender, ExecutedRoutedEventArgs e)
    {
        await NavigateToUrlAsync((string)e.Parameter, true, false, false, false);
    }

    private void PropertiesBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item is ListVM or FolderVM or WebVM or SiteVM);

    /// <summary>Libraries and sites open their settings page; folders and document sets their metadata.</summary>
    private void PropertiesBinding_Executed(object sender, ExecutedRoutedEventArgs e) => ExecuteFor(e, async item =>
    {
        switch (item)
        {
            case ListVM listVm:
                FileHelper.OpenWebPageInBrowser($"{listVm.WebUrl.TrimEnd('/')}/_layouts/listedit.aspx?List={{{listVm.ID}}}");
                break;
            case FolderVM folderVm:
                var mode = folderVm is DocumentSetVM ? FolderViewModel.Mode.EditDocumentSet : FolderViewModel.Mode.EditFolder;
                var prompter = await FolderMetadataPrompter.CreateAsync(folderVm.FolderName, folderVm.List.FullPathString, folderVm.Path,
                    folderVm.List.ID.ToString(), mode, ServerCollection.Current[folderVm.WebAppUrl]);
                if (new FolderWindow(prompter.FolderViewModel, null).ShowDialog() == true)
                {
                    await RefreshThisNode();
                }
                break;
            default:
                FileHelper.OpenWebPageInBrowser(item.Path.TrimEnd('/') + "/_layouts/settings.aspx");
                break;
        }
    });

    #endregion

    #region Filters and refresh

    /// <summary>The folder filter serves libraries and folders, the sites-and-libraries filter sites.</summary>
    private void FilterSitesOrFoldersBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item.HasChildren && item.FilterType == (e.Command == TreeCommands.FilterFoldersCommand
            ? FilterType.Folder
            : FilterType.SitesAndLibraries) && (e.Command != TreeCommands.FilterFoldersCommand || IsFolderContainer(item)));

    private void FilterSiteCollectionsBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item is WebAppVM);

    private void FilterHubsAndSitesBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item is HubSiteVM { IsDummyHubSite: false });

    private void FilterChildrenBinding_Executed(object sender, ExecutedRoutedEventArgs e) =>
        ExecuteFor(e, item => item.FilterChildren());

    private void FilterSiteCollectionsByFavBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item is WebAppVM);

    /// <summary>Shows only the site collections the user has among the favourites of the server.</summary>
    private void FilterSiteCollectionsByFavBinding_Executed(object sender, ExecutedRoutedEventArgs e) => ExecuteFor(e, item =>
    {
        System.Collections.Generic.List<miveRenSite>? sites = null;
        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => sites = proxy.GetFavoriteSites(item.WebAppUrl));
        item.Children.Clear();
        foreach (var site in sites ?? new System.Collections.Generic.List<miveRenSite>())
        {
            item.Children.Add(new SiteVM(site, item) { Children = { new DummyVM() } });
        }
        item.UrlFilter = item.Path;
        item.IsExpanded = true;
    });

    private void clearFilterBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item.IsFiltered);

    private void clearFilterBinding_Executed(object sender, ExecutedRoutedEventArgs e) => ExecuteFor(e, item =>
    {
        item.ClearFilters();
        RaiseEvent(new RoutedEventArgs(ClearFilter, item));
    });

    private void RefreshBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => true);

    private void RefreshBinding_Executed(object sender, ExecutedRoutedEventArgs e) => ExecuteFor(e, async item =>
    {
        item.Update();
        if (item.HasChildren && !item.HasDummyChild)
        {
            await ReloadAsync(item);
        }
        else
        {
            RaiseEvent(new RoutedEventArgs(RefreshFilelist, this));
        }
    });

    private void ResetTreeBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        e.CanExecute = CurrentMode == TreeMode.SharePoint;

    /// <summary>Drops the cached server tree and builds it again from the configured servers.</summary>
    private void ResetTreeBinding_Executed(object sender, ExecutedRoutedEventArgs e) => ExecuteFor(e, _ =>
    {
        serverVM = new ServersVM(true);
        ShowRoots(serverVM, serverVM.WebApps);
        SaveTree();
    });

    #endregion

    #region Create and delete

    private void CreateContainerBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => IsFolderContainer(item) && Has(item, SPBasePermissions.AddListItems));

    private void CreateFolderBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => IsFolderContainer(item) && ListOf(item)?.EnableFolderCreation != false && Has(item, SPBasePermissions.AddListItems));

    private void CreateNewFolderBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => IsFolderContainer(item) && ListOf(item)?.EnableFolderCreation != false && !item.LimitedAccess);

    private void CreateDocumentSetBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => IsFolderContainer(item) && ListOf(item)?.HasDocumentSetContentType == true && Has(item, SPBasePermissions.AddListItems));

    private void CreateNewDocumentSetBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => IsFolderContainer(item) && ListOf(item)?.HasDocumentSetContentType == true && !item.LimitedAccess);

    private void CreateGroupBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => CurrentMode == TreeMode.Favourites && item is FavouriteGroupVM or FavouriteRootVM);

    /// <summary>New folder below the node (also new favourites group, which shares this binding's handler).</summary>
    private void CreateFolderBinding_Executed(object sender, ExecutedRoutedEventArgs e)
    {
        if (e.Command == TreeCommands.CreateFavGroupCommand)
        {
            ExecuteFor(e, item => ShowFavouriteDialog(new FavouriteGroupVM(), item, FavouriteOperation.CreateGroup));
            return;
        }

        ExecuteFor(e, item => CreateFolderOrDocumentSetAsync(item, FolderViewModel.Mode.NewFolder));
    }

    private void CreateDocumentSetBinding_Executed(object sender, ExecutedRoutedEventArgs e) =>
        ExecuteFor(e, item => CreateFolderOrDocumentSetAsync(item, FolderViewModel.Mode.NewDocumentSet));

    /// <summary>The folder dialog creates the folder through the local service; the node is then reloaded.</summary>
    private async Task CreateFolderOrDocumentSetAsync(TreeItemVM item, FolderViewModel.Mode mode)
    {
        var list = ListOf(item);
        if (list == null)
        {
            return;
        }

        var prompter = await FolderMetadataPrompter.CreateAsync(null, list.FullPathString, item.Path, list.ID.ToString(), mode,
            ServerCollection.Current[item.WebAppUrl]);
        if (new FolderWindow(prompter.FolderViewModel, null).ShowDialog() == true)
        {
            await ReloadAsync(item);
        }
    }

    private void CreateLibraryBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item is WebVM or SiteVM && Has(item, SPBasePermissions.ManageLists));

    private void CreateLibraryBinding_Executed(object sender, ExecutedRoutedEventArgs e) => ExecuteFor(e, async item =>
    {
        var server = ServerCollection.Current[item.WebAppUrl];
        var window = new CreateLibraryWindow(item.WebAppUrl, item.Path, server);
        WindowHelper.SetDialogOwner(this, window);
        if (window.ShowDialog() == true)
        {
            await ReloadAsync(item);
        }
    });

    private void DeleteBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item is FolderVM && Has(item, SPBasePermissions.DeleteListItems));

    /// <summary>After a confirmation the folder (or document set) is deleted through the local service and leaves the tree.</summary>
    private void DeleteBinding_Executed(object sender, ExecutedRoutedEventArgs e) => ExecuteFor(e, item =>
    {
        var folderVm = (FolderVM)item;
        var question = folderVm is DocumentSetVM ? DMFLanguageCentre._AreYouSureDeleteDocSet() : DMFLanguageCentre._AreYouSureDeleteFolder();
        if (MessageBox.Show(question, string.Empty, MessageBoxButton.YesNo) != MessageBoxResult.Yes)
        {
            return;
        }

        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
        {
            var folderItem = proxy.CreateFolderFromPath(folderVm.Path, ServerCollection.Current[folderVm.WebAppUrl],
                folderVm.List?.ID.ToString() ?? folderVm.Folder.ListID.ToString(), folderVm.Folder.ItemId);
            proxy.Delete(folderItem);
        });

        folderVm.Parent?.Children.Remove(folderVm);
        folderVm.Parent?.Select();
    });

    #endregion

    #region Favourites

    private void AddFavBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item.SupportsNavigation && item.CanNavigate && CurrentMode != TreeMode.Favourites
                                 && item is not RecycleBinVM && item is not DummyVM);

    private void AddFavBinding_Executed(object sender, ExecutedRoutedEventArgs e) =>
        ExecuteFor(e, item => ShowFavouriteDialog(item, null, FavouriteOperation.Add));

    private void IsFavouriteBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => IsFavourite(item) && !item.IsPushFavourite);

    private void IsFavouriteGroupBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => CurrentMode == TreeMode.Favourites && item is FavouriteGroupVM { IsRootNode: false } && !item.IsPushFavourite);

    private void MoveFavouriteBinding_Executed(object sender, ExecutedRoutedEventArgs e) =>
        ExecuteFor(e, item => ShowFavouriteDialog(item, null, FavouriteOperation.Move));

    private void RenameFavouriteBinding_Executed(object sender, ExecutedRoutedEventArgs e) =>
        ExecuteFor(e, item => ShowFavouriteDialog(item, null, FavouriteOperation.Rename));

    /// <summary>Removes the favourite (or group) from its group through the local service after a confirmation.</summary>
    private void DeleteFavouriteBinding_Executed(object sender, ExecutedRoutedEventArgs e) =>
        ExecuteFor(e, item => RemoveFavoriteWithPromptAsync(item));

    public async Task<bool> RemoveFavoriteWithPromptAsync(TreeItemVM item)
    {
        var (member, group) = FavouriteGroupVM.GetFavoriteAndGroupFromNode(item);
        if (group == null || MessageBox.Show(DMFLanguageCentre._AreYouSureDelete(item.Name), string.Empty, MessageBoxButton.YesNo) != MessageBoxResult.Yes)
        {
            return false;
        }

        var removed = false;
        await LocalServiceClient.LocalServiceNoCallback.RunOnChannelAsync(async proxy => removed = await proxy.RemoveFavoriteItemOrGroupAsync(group, member));
        if (removed)
        {
            group.Children.Remove(member);
            RaiseEvent(new RoutedEventArgs(DeleteFavourite, member));
        }

        return removed;
    }

    /// <summary>The favourite dialog adds, moves or renames a favourite or creates a group; the favourites are then shown again.</summary>
    private void ShowFavouriteDialog(TreeItemVM item, TreeItemVM? parent, FavouriteOperation operation)
    {
        using var dialog = new AddFavourite(item) { FavouriteOperation = operation, TargetGroup = parent };
        WindowHelper.SetDialogOwner(this, dialog);
        dialog.ShowDialog();
        if (dialog.DialogResult == true)
        {
            RaiseEvent(new RoutedEventArgs(FavouriteAdded, item));
            if (CurrentMode is TreeMode.Favourites)
            {
                SetMode(CurrentMode);
            }
        }
    }

    #endregion

    #region Site tree, recycle bin, offline, alerts

    private void SearchSiteTreeBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item is WebAppVM && item.Server != null && !item.IsLite);

    /// <summary>Picks site collections of the server in the site-tree search and goes to the chosen one.</summary>
    private void SearchSiteTreeBinding_Executed(object sender, ExecutedRoutedEventArgs e) => ExecuteFor(e, async item =>
    {
        string config = null!;
        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => config = proxy.GetSearchSiteTreeConfig(item.WebAppUrl));
        var dialog = new SearchSiteTree(item.WebAppUrl, item.Path,
            string.IsNullOrWhiteSpace(config) ? new XDocument() : XDocument.Parse(config), ServerCollection.Current[item.WebAppUrl]);
        WindowHelper.SetDialogOwner(this, dialog);
        dialog.ShowDialog();

        if (dialog.FavouritesNeedUpdate)
        {
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => proxy.OnPublishFavouriteUpdates());
        }

        if (!string.IsNullOrWhiteSpace(dialog.URL))
        {
            await NavigateToUrlAsync(dialog.URL, !dialog.SelectItemOnNavigation, false, dialog.SelectItemOnNavigation);
        }
    });

    private void ShowRecycleBinItemsBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item is WebVM or SiteVM && !Convert.ToBoolean(DMFSettings.Current.DisableRecycleBin?.Value));

    /// <summary>Selects the site's recycle bin node, which lists the deleted items.</summary>
    private void ShowRecycleBinItemsBinding_Executed(object sender, ExecutedRoutedEventArgs e) => ExecuteFor(e, item =>
    {
        var bin = item.Children.OfType<RecycleBinVM>().FirstOrDefault();
        if (bin == null)
        {
            bin = new RecycleBinVM(item);
            item.Children.Insert(0, bin);
        }

        item.IsExpanded = true;
        bin.Select();
    });

    private void TakeAllOfflineBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item is ListVM or FolderVM && !item.IsLite);

    private void ConnectSPWorkSpaceBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item is ListVM or FolderVM && !FileSyncUtility.UseLegacyTakeOffline());

    /// <summary>The sync client (OneDrive) takes the library or folder offline.</summary>
    private void ConnectSPWorkSpaceBinding_Executed(object sender, ExecutedRoutedEventArgs e) =>
        ExecuteFor(e, item => FileSyncUtility.AddToSyncClient(item));

    /// <summary>
    /// With the legacy option the location gets its folder under the offline path with a hidden
    /// TreeItemVM.xml naming it (files saved there are uploaded later); otherwise the sync client
    /// takes it offline.
    /// </summary>
    private void TakeAllOfflineBinding_Executed(object sender, ExecutedRoutedEventArgs e) => ExecuteFor(e, item =>
    {
        if (!FileSyncUtility.UseLegacyTakeOffline())
        {
            FileSyncUtility.AddToSyncClient(item);
            return;
        }

        TreeAndFiles.OpenInFileExplorer(EnsureLocalOfflineLocation(item));
    });

    public static string EnsureLocalOfflineLocation(TreeItemVM item)
    {
        var folder = Path.Combine(GetOfflineFilePath(), string.Concat(item.Name.Split(Path.GetInvalidFileNameChars())));
        Directory.CreateDirectory(folder);
        var marker = Path.Combine(folder, "TreeItemVM.xml");
        if (File.Exists(marker))
        {
            File.SetAttributes(marker, FileAttributes.Normal);
        }

        File.WriteAllText(marker, Serializer.DataContractSerialize(item.Clone()));
        File.SetAttributes(marker, FileAttributes.Hidden);
        return folder;
    }

    private void AlertBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item is ListVM or FolderVM && !item.IsLite);

    private void AddEmailContentTypeBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) =>
        CanExecuteFor(e, item => item is WebVM or SiteVM && Has(item, SPBasePermissions.ManageLists));

    #endregion
}
