namespace RallaVik.DMF.WPFExtensions.TreeView;

using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using DMFUtilities;

using Microsoft.VisualStudio.Threading;

using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Controls.InPlaceSearch;
using RallaVik.DMF.WPFExtensions.Models;

/// <summary>
/// The tree's state and its start: the mode and its root items, the selection, back / forward
/// history and the handlers of the service events and tree events wired in
/// WireUpCommandBindingsAndEvents.
/// </summary>
public partial class TreeView
{
    private const string SearchScopeKey = "TreeViewSearchScope";

    private readonly Stack<string> pastLocations = new Stack<string>();
    private readonly Stack<string> futureLocations = new Stack<string>();

    private TreeItemVM? target;
    private TreeItemVM? draggedItem;
    private TreeViewItem? _sourceTreeItem;
    private TreeViewItem? _sourcesParentTreeItem;
    private TreeViewItem? _lastDragDestination;
    private DateTime _lastDragDestinationTime;
    private Point _lastMouseDown;
    private bool _disposing;
    private BackgroundWorker? CacheWorker;

    private ServersVM? serverVM;
    private FavouriteRootVM? favTop;
    private RecentRootVM? recentRoot;

    /// <summary>Where SetMode is to go once the SharePoint tree has loaded.</summary>
    private (string Url, bool HighlightOnly) _pendingLocation;

    public TreeView()
    {
        InitializeComponent();
        TreeViewSearchScope = Enum.TryParse(DMFRegistryInterface.GetPreferenceValueAsString(SearchScopeKey), out SearchScope scope)
            ? scope
            : SearchScope.CurrentLocation;
        WireUpCommandBindingsAndEvents();
        ContextMenuOpening += TreeView_ContextMenuOpening;
        ContextMenuClosing += TreeView_ContextMenuClosing;
    }

    #region Properties

    public TreeMode CurrentMode { get; private set; }

    public TreeMode PreviousMode { get; set; }

    /// <summary>The tree's selected item (a TreeItemVM, or null).</summary>
    public object? SelectedItem => miveRenTreeView?.SelectedItem;

    IDMFTreeViewItem? IDMFTreeView.SelectedItem => SelectedItem as IDMFTreeViewItem;

    public TreeViewItem? SelectedTreeViewItem { get; set; }

    /// <summary>True while a right click on a node is being handled.</summary>
    public bool RightClick { get; set; }

    public TreeItemVM? RightClickTargetTreeItem
    {
        get => (TreeItemVM?)GetValue(RightClickTargetTreeItemProperty);
        set => SetValue(RightClickTargetTreeItemProperty, value);
    }

    /// <summary>True when the tree sits in a Save / Open / Insert dialog.</summary>
    public bool IsFromDialog { get; set; }

    /// <summary>Who owns the tree (which drops it takes and which commands it offers).</summary>
    public ActiveTreeOwner ActiveTreeOwner { get; set; } = ActiveTreeOwner.DMF;

    /// <summary>Set when the Outlook file list is to be shown for the next navigation.</summary>
    public bool IsFileListFromOutlookVisible { get; set; }

    public string SelectedItemsFilterDescription
    {
        get => (string)GetValue(SelectedItemsFilterDescriptionProp);
        set => SetValue(SelectedItemsFilterDescriptionProp, value);
    }

    public ObservableCollection<SearchResult> SearchResults
    {
        get => (ObservableCollection<SearchResult>)GetValue(SearchResultsProperty);
        set => SetValue(SearchResultsProperty, value);
    }

    public string SearchPlaceholder
    {
        get => (string)GetValue(SearchPlaceholderProperty);
        set => SetValue(SearchPlaceholderProperty, value);
    }

    public bool ShowTreeViewSearch
    {
        get => (bool)GetValue(ShowTreeViewSearchProperty);
        set => SetValue(ShowTreeViewSearchProperty, value);
    }

    public SearchScope TreeViewSearchScope
    {
        get => (SearchScope)GetValue(TreeViewSearchScopeProperty);
        set => SetValue(TreeViewSearchScopeProperty, value);
    }

    /// <summary>
    /// The folder under which taken-offline locations are kept, one sub-folder each with a hidden
    /// TreeItemVM.xml naming the location (read by the offline upload, 002).
    /// </summary>
    public static string GetOfflineFilePath()
    {
        var path = Path.Combine(WindowsUtils.RallaVikLocalAppDataRoot(), "Offline");
        Directory.CreateDirectory(path);
        return path;
    }

    #endregion

    #region Modes

    /// <summary>
    /// Shows the roots of the mode (servers, favourites, recents or searches) and then goes to
    /// navigateLocation when one is given.
    /// </summary>
    public async void SetMode(TreeMode mode, string navigateLocation = "", bool highlightOnly = false)
    {
        try
        {
            PreviousMode = CurrentMode;
            CurrentMode = mode;
            ClearRightClickItem();

            switch (mode)
            {
                case TreeMode.SharePoint:
                    if (serverVM == null)
                    {
                        _pendingLocation = (navigateLocation, highlightOnly);
                        LoadSharePointTree();
                        return;
                    }
                    ShowRoots(serverVM, serverVM.WebApps);
                    break;
                case TreeMode.Favourites:
                case TreeMode.AddFavourite:
                    LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => favTop = proxy.GetFavorites(false));
                    favTop ??= new FavouriteRootVM();
                    ShowRoots(favTop, new[] { favTop });
                    favTop.IsExpanded = true;
                    break;
                case TreeMode.Recents:
                case TreeMode.Search:
                    LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => recentRoot = proxy.GetRecents());
                    recentRoot ??= RecentRootVM.CreateNew();
                    ShowRoots(recentRoot, mode == TreeMode.Search
                        ? recentRoot.Recents.Where(r => r is RecentSearchesVM).ToList()
                        : recentRoot.Recents);
                    break;
            }

            if (!string.IsNullOrWhiteSpace(navigateLocation))
            {
                await NavigateToUrlAsync(navigateLocation, highlightOnly, false, !highlightOnly);
            }
        }
        catch (Exception ex)
        {
            Trace.WriteError(ex);
        }
    }

    private void ShowRoots(object dataContext, IEnumerable? roots)
    {
        DataContext = dataContext;
        miveRenTreeView.ItemsSource = roots;
    }

    /// <summary>The cached server tree comes from the local service off the UI thread; without one the servers are read afresh.</summary>
    private void LoadSharePointTree()
    {
        if (CacheWorker?.IsBusy == true)
        {
            return;
        }

        CacheWorker ??= new BackgroundWorker();
        CacheWorker.DoWork += CacheWorker_DoWork;
        CacheWorker.RunWorkerCompleted += CacheWorker_RunWorkerCompleted;
        CacheWorker.RunWorkerAsync();
    }

    private void CacheWorker_DoWork(object sender, DoWorkEventArgs e)
    {
        ServersVM? cached = null;
        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => cached = proxy.GetSharePointTree());
        e.Result = cached?.WebApps != null ? cached : new ServersVM(true);
    }

    private void CacheWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
    {
        CacheWorker!.DoWork -= CacheWorker_DoWork;
        CacheWorker.RunWorkerCompleted -= CacheWorker_RunWorkerCompleted;
        if (e.Error != null)
        {
            Trace.WriteError(e.Error);
        }

        serverVM = e.Error == null ? (ServersVM)e.Result : new ServersVM(true);
        if (CurrentMode == TreeMode.SharePoint)
        {
            ShowRoots(serverVM, serverVM.WebApps);
            var (location, highlightOnly) = _pendingLocation;
            if (!string.IsNullOrWhiteSpace(location))
            {
                _ = NavigateToUrlAsync(location, highlightOnly, false, !highlightOnly);
            }
        }

        _pendingLocation = default;
    }

    private IEnumerable<TreeItemVM> RootItems => miveRenTreeView?.ItemsSource?.OfType<TreeItemVM>() ?? Enumerable.Empty<TreeItemVM>();

    #endregion

    #region Navigation

    /// <summary>
    /// Finds the node for url below the roots of the current mode (loading what is needed),
    /// selects or highlights it, and records the move in the back history when addToHistory.
    /// </summary>
    public async Task<TreeItemVM?> NavigateToUrlAsync(string url, bool highlightOnly, bool loadAllChildren, bool selectItem, bool addToHistory = true)
    {
        if (string.IsNullOrWhiteSpace(url))
        {
            return null;
        }

        await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
        var previousPath = (SelectedItem as TreeItemVM)?.Path;

        foreach (var root in RootItems.OrderByDescending(r => (r.Path ?? string.Empty).Length))
        {
            var (item, _) = await root.NavigateToChildItemAsync(url, loadAllChildren, selectItem && !highlightOnly);
            if (item == null)
            {
                continue;
            }

            if (addToHistory && !string.IsNullOrEmpty(previousPath) && previousPath != item.Path)
            {
                pastLocations.Push(previousPath);
                futureLocations.Clear();
            }

            return item;
        }

        RaiseEvent(new RoutedEventArgs(InvalidLocation, url));
        return null;
    }

    /// <summary>Reloads the selected node's children and refreshes the file list.</summary>
    public async Task RefreshThisNode()
    {
        await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
        if (SelectedItem is not TreeItemVM vm)
        {
            return;
        }

        vm.Update();
        if (vm.HasChildren && vm.IsExpanded)
        {
            vm.ReLoadChildrenAsync();
        }

        RaiseEvent(new RoutedEventArgs(RefreshFilelist, this));
    }

    /// <summary>Has the local service keep the tree of the current mode.</summary>
    public void SaveTree()
    {
        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
        {
            switch (CurrentMode)
            {
                case TreeMode.SharePoint when serverVM != null:
                    proxy.SaveSharePointTree(serverVM, true, true);
                    break;
                case TreeMode.Favourites when favTop != null:
                    proxy.UpdateFavorites(favTop, true);
                    break;
                case TreeMode.Recents when recentRoot != null:
                    proxy.SaveRecentTree(recentRoot);
                    break;
            }
        });
    }

    /// <summary>
    /// The selection moved to vm (or, for a term, its filter changed): tells the host through
    /// LocationChanging / LocationChanged (source = the item), unless the location is not
    /// licensed, which raises InvalidLocation instead.
    /// </summary>
    private async Task HandleSelectedItemChange(TreeItemVM vm, RoutedPropertyChangedEventArgs<object> e)
    {
        await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
        SetTreeViewSearchPlaceHolder(vm);
        SelectedItemsFilterDescription = vm.IsFiltered ? vm.Filter : string.Empty;

        if (!IsSelectedItemLicensed(vm))
        {
            RaiseEvent(new RoutedEventArgs(InvalidLocation, vm));
            return;
        }

        RaiseEvent(new RoutedEventArgs(LocationChanging, vm));
        RaiseEvent(new RoutedEventArgs(LocationChanged, vm));
        vm.CheckForChanges();
    }

    private void miveRenTreeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
    {
        if (e.NewValue is TreeItemVM vm)
        {
            SelectedTreeViewItem = vm.currentTreeItem;
            _ = HandleSelectedItemChange(vm, e);
        }
        else
        {
            RaiseEvent(new RoutedEventArgs(NoSelectedItem, this));
        }
    }

    private void SetTreeViewSearchPlaceHolder(TreeItemVM vm)
    {
        var scopeName = TreeViewSearchScope == SearchScope.Tenant ? vm.Server?.Title : vm.Name;
        SearchPlaceholder = $"{DMFApplication.Current.GetStringResource("_DMF_InplaceSearchPlaceholder")} ({scopeName})";
    }

    /// <summary>True when the item's permissions are known now; otherwise they load and the commands are asked again.</summary>
    private static bool EnsureEffectiveBasePermissionsForCanExecute(TreeItemVM treeItemVM)
    {
        return !treeItemVM.EnsureEffectiveBasePermissions(CommandManager.InvalidateRequerySuggested);
    }

    #endregion

    #region Service events

    private async void OnFavoritesUpdated(object sender, EventArgs e)
    {
        try
        {
            await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
            if (CurrentMode is TreeMode.Favourites or TreeMode.AddFavourite)
            {
                SetMode(CurrentMode);
            }
        }
        catch (Exception ex)
        {
            Trace.WriteError(ex);
        }
    }

    private async void OnRecentSearchAdded(object sender, SearchVM newRecentSearchVM, DateTime lastAccessed)
    {
        await RefreshRecentsAsync();
    }

    private async void OnRecentLocationAdded(object sender, TreeItemVM e)
    {
        await RefreshRecentsAsync();
    }

    private async void OnRecentLocationDeleted(object sender, TreeItemVM e)
    {
        await RefreshRecentsAsync();
    }

    private async void OnRecentSearchDeleted(object sender, SearchVM e)
    {
        await RefreshRecentsAsync();
    }

    private async Task RefreshRecentsAsync()
    {
        try
        {
            await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
            if (CurrentMode is TreeMode.Recents or TreeMode.Search)
            {
                SetMode(CurrentMode);
            }
        }
        catch (Exception ex)
        {
            Trace.WriteError(ex);
        }
    }

    /// <summary>A tree command sent by another process (e.g. the tray) runs here when it targets this window.</summary>
    private async void OnCommandExecuted(object sender, RemoteCommand command)
    {
        try
        {
            await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
            if (command != null && command.IsContextValid(this, CommandCategory.Tree))
            {
                command.Execute(this);
            }
        }
        catch (Exception ex)
        {
            Trace.WriteError(ex);
        }
    }

    private async void OnServersUpdated(object sender, EventArgs e)
    {
        try
        {
            if (serverVM == null)
            {
                return;
            }

            await serverVM.UpdateServersAsync(ServerCollection.Current.Cast<Server>().ToList());
            await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
            RaiseEvent(new RoutedEventArgs(ServerCollectionChanged, this));
        }
        catch (Exception ex)
        {
            Trace.WriteError(ex);
        }
    }

    #endregion

    #region Tree events

    private void miveRenTreeView_Loaded(object sender, RoutedEventArgs e)
    {
        if (CurrentMode == TreeMode.None && !IsFromDialog)
        {
            SetMode(TreeMode.SharePoint);
        }
    }

    private void miveRenTreeView_LayoutUpdated(object? sender, EventArgs e)
    {
        if (SelectedItem is TreeItemVM { currentTreeItem: null } vm && SelectedTreeViewItem != null)
        {
            vm.currentTreeItem = SelectedTreeViewItem;
        }
    }

    /// <summary>Every realized node gets its visual item, which the view-models use for the info panel and parent look-ups.</summary>
    private void TreeViewItem_Loaded(object sender, RoutedEventArgs e)
    {
        if (sender is TreeViewItem { DataContext: TreeItemVM vm } item)
        {
            vm.currentTreeItem = item;
        }
    }

    private void miveRenTreeView_PreviewMouseDown(object sender, MouseButtonEventArgs e)
    {
        var item = TreeUtils.TryFindParent<TreeViewItem>((DependencyObject)e.OriginalSource);
        SetRightClickItemFromMouseEvent(item?.DataContext as TreeItemVM, e);
        if (item != null && e.ChangedButton == MouseButton.Right)
        {
            item.Focus();
        }
    }

    private void TreeView_MouseDown(object sender, MouseButtonEventArgs e)
    {
        if (e.ChangedButton == MouseButton.XButton1 && pastLocations.Count > 0)
        {
            TreeCommands.NavigateBackCommand.Execute(null, this);
        }
        else if (e.ChangedButton == MouseButton.XButton2 && futureLocations.Count > 0)
        {
            TreeCommands.NavigateForwardCommand.Execute(null, this);
        }
    }

    private void TreeView_MouseUp(object sender, MouseButtonEventArgs e)
    {
        _lastMouseDown = default;
        _sourceTreeItem = null;
    }

    private void MvTreeView_PreviewKeyDown(object sender, KeyEventArgs e)
    {
        if (e.Key == Key.F5)
        {
            TreeCommands.RefreshCommand.Execute(null, this);
            e.Handled = true;
        }
    }

    private void MvTreeView_KeyUp(object sender, KeyEventArgs e)
    {
        if (e.Key == Key.Apps || (e.Key == Key.F10 && Keyboard.Modifiers == ModifierKeys.Shift))
        {
            if (SelectedItem is TreeItemVM vm)
            {
                SetRightClickAndItem(vm, true);
            }
        }
    }

    /// <summary>Keeps the tree from scrolling sideways when a node is brought into view.</summary>
    private void miveRenTreeView_RequestBringIntoView(object sender, RequestBringIntoViewEventArgs e)
    {
        if (e.TargetObject is TreeViewItem item && e.TargetRect.IsEmpty)
        {
            e.Handled = true;
            item.BringIntoView(new Rect(0, 0, 1, item.ActualHeight > 0 ? item.ActualHeight : 1));
        }
    }

    private void TreeGrid_DragOver(object sender, DragEventArgs e)
    {
        if (TreeUtils.TryFindParent<TreeViewItem>((DependencyObject)e.OriginalSource) == null)
        {
            e.Effects = DragDropEffects.None;
            e.Handled = true;
        }
    }

    private void TreeView_ContextMenuOpening(object sender, ContextMenuEventArgs e)
    {
        if (!TryGetRightClickItem(out var item) || !IsSelectedItemLicensed(item))
        {
            e.Handled = true;
            return;
        }

        AddExternalTreeCommands(item);
    }

    private void TreeView_ContextMenuClosing(object sender, ContextMenuEventArgs e)
    {
        RightClick = false;
    }

    #endregion
}
