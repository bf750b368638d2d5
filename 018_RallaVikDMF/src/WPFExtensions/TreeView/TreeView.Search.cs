/*
 * Handles the tree view's in-place search, the search-scope preference, lazy expansion of tree
 * items, right-click command telemetry and DPI changes. Text typed in the search control goes to
 * TreeViewSearch.GetSearchResultsAsync along with the selected TreeItemVM and the current scope.
 * Results are kept only if the input box still shows the same text, and then they replace
 * SearchResults. Clicking a result navigates through NavigateToUrlAsync. The async void handlers
 * switch to the main thread first and write any exception to the trace instead of letting it
 * escape.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Concurrent;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.Converters;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.SharePointArtifacts;
using Microsoft.VisualStudio.Threading;
using RallaVik.DMF.WPFExtensions.Controls.InPlaceSearch;

namespace RallaVik.DMF.WPFExtensions.TreeView
{
    /// <summary>
    /// Interaction logic for TreeView.xaml
    /// </summary>
    public partial class TreeView : UserControl, IDisposable, Interfaces.IRetriable, IDMFTreeView
    {
        private static object lockObject = new object();

        // Fields 
        public static readonly DependencyProperty SelectedItemsFilterDescriptionProp = DependencyProperty.Register("SelectedItemsFilterDescription", typeof(string), typeof(TreeView));
        /// <summary>
        /// Holds the TreeItemVM that a right-click targeted, so that context-menu commands can read
        /// it through binding.
        /// </summary>
        public static readonly DependencyProperty RightClickTargetTreeItemProperty = DependencyProperty.Register("RightClickTargetTreeItem", typeof(TreeItemVM), typeof(TreeView));

        /// <summary>
        /// The default collection is created once, when the property is registered; the search
        /// handler assigns a new collection whenever it has results to show.
        /// </summary>
        public static readonly DependencyProperty SearchResultsProperty = DependencyProperty.Register("SearchResults",
            typeof(ObservableCollection<SearchResult>), typeof(TreeView), new PropertyMetadata(new ObservableCollection<SearchResult>()));

        public static readonly DependencyProperty SearchPlaceholderProperty = DependencyProperty.Register("SearchPlaceholder",
            typeof(string), typeof(TreeView), new PropertyMetadata(string.Empty));
        
        public static readonly DependencyProperty ShowTreeViewSearchProperty = DependencyProperty.Register("ShowTreeViewSearch", typeof(bool), 
            typeof(TreeView), new PropertyMetadata(false));
        
        /// <summary>
        /// Starts at CurrentLocation. TreeViewSearch_OnSearchOptionsUpdated changes it and also
        /// stores it in the registry.
        /// </summary>
        public static readonly DependencyProperty TreeViewSearchScopeProperty = DependencyProperty.Register("TreeViewSearchScope", typeof(SearchScope),
            typeof(TreeView), new PropertyMetadata(SearchScope.CurrentLocation));

        // Routed Event Infrastructure
        public static readonly RoutedEvent FavouriteAdded = EventManager.RegisterRoutedEvent("FavouriteAdded", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));
        /// <summary>
        /// Each routed event uses the Bubble strategy, so handlers on ancestor elements receive it
        /// after the TreeView raises it.
        /// </summary>
        public static readonly RoutedEvent LocationChanged = EventManager.RegisterRoutedEvent("LocationChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));
        public static readonly RoutedEvent LocationChanging = EventManager.RegisterRoutedEvent("LocationChanging", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));
        public static readonly RoutedEvent ServerCollectionChanged = EventManager.RegisterRoutedEvent("ServerCollectionChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));
        public static readonly RoutedEvent TreeViewItemMouseEnter = EventManager.RegisterRoutedEvent("TreeViewItemMouseEnter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));
        public static readonly RoutedEvent TreeViewItemMouseLeave = EventManager.RegisterRoutedEvent("TreeViewItemMouseLeave", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));
        public static readonly RoutedEvent SearchCurrentSite = EventManager.RegisterRoutedEvent("SearchCurrentSite", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));
        public static readonly RoutedEvent SetSearchMode = EventManager.RegisterRoutedEvent("SetSearchMode", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));
        public static readonly RoutedEvent DeleteFavourite = EventManager.RegisterRoutedEvent("DeleteFavourite", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));
        public static readonly RoutedEvent RefreshFilelist = EventManager.RegisterRoutedEvent("RefreshFilelist", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));
        public static readonly RoutedEvent InvalidLocation = EventManager.RegisterRoutedEvent("InvalidLocation", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));
        public static readonly RoutedEvent NoSelectedItem = EventManager.RegisterRoutedEvent("NoSelectedItem", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));
        public static readonly RoutedEvent ClearFilter = EventManager.RegisterRoutedEvent("ClearFilter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));
        public static readonly RoutedEvent UseFileListCache = EventManager.RegisterRoutedEvent("UseFileListCache", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TreeView));

        private static object serverLock = new object();
        private static object dragStartLock = new object();

        public delegate void RefreshRecentFiles(object sender, RoutedPropertyChangedEventArgs<object> e);
        public delegate void SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e);

        private async void TreeViewSearch_OnSearch(object sender, InPlaceSearchEventArgs args)
        {
            try
            {
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                // Empty text, or a selection that is not a TreeItemVM, clears the result list and
                // skips the search entirely.
                if (string.IsNullOrEmpty(args?.SearchText) || SelectedItem is not TreeItemVM selectedItemVm)
                {
                    SearchResults.Clear();
                    return;
                }

                // The third argument is true only when the scope is Tenant; every other scope
                // value passes false.
                var results = await TreeViewSearch.GetSearchResultsAsync(args.SearchText, selectedItemVm,
                    TreeViewSearchScope == SearchScope.Tenant);

                var inputText = TreeViewSearchControl.InputTextBox.Text;
                // Drops stale results from a slower earlier search. Example: the user types "rep"
                // and then "repo". The "rep" search finishes late, sees "repo" in the box, and
                // returns without touching SearchResults.
                if (string.IsNullOrEmpty(inputText) || !inputText.Equals(args.SearchText)) return;

                // An empty result set becomes a single entry whose title is the
                // _DMF_noSearchResults resource plus a period. This way the list shows a message
                // rather than nothing.
                SearchResults = results.Any()
                    ? new ObservableCollection<SearchResult>(results)
                    : new ObservableCollection<SearchResult>
                    {
                        new SearchResult { Title = $"{Application.Current.Resources["_DMF_noSearchResults"]}." }
                    };
            }
            catch (Exception e)
            {
                // Errors are logged rather than rethrown, because an exception leaving an async
                // void handler would surface on the dispatcher.
                DMFUtilities.Trace.WriteError(e);
            }
        }

        private async void TreeViewSearch_OnSearchResultClicked(object sender, InPlaceSearchResultClickedEventArgs args)
        {
            try
            {
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();

                // Set before navigation starts, so the flag is already true while
                // NavigateToUrlAsync runs.
                IsFileListFromOutlookVisible = true;

                await NavigateToUrlAsync(args?.Path, false, false, true);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
            }
        }

        private void TreeViewSearch_OnSearchOptionsUpdated(object sender, InPlaceSearchOptionsUpdatedEventArgs args)
        {
            // Updates the bound property first, so the next search already reads the new scope.
            TreeViewSearchScope = args.SearchScope;

            // Stores the scope as its enum member name under SearchScopeKey, for example "Tenant".
            DMFUtilities.DMFRegistryInterface.SetPreferenceValueAsString(SearchScopeKey, args.SearchScope.ToString());

            // The placeholder is recomputed only when a TreeItemVM is selected; otherwise it keeps
            // its previous text.
            if (SelectedItem is TreeItemVM selectedItemVm)
                SetTreeViewSearchPlaceHolder(selectedItemVm);
        }

        private async void TreeViewItem_Expanded(object sender, RoutedEventArgs e)
        {
            try
            { 
                // Marked handled before the first await, because routing finishes synchronously.
                // Set after an await, it would come too late to stop the event bubbling to parent
                // TreeViewItems.
                e.Handled = true;

                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();

                // Only containers whose DataContext is a TreeItemVM are expanded this way; other
                // senders are ignored.
                if ((sender as FrameworkElement)?.DataContext is not TreeItemVM vm) return;

                if (!vm.IsExpanded) return; // model view not meant to be expanded

                // The dummy child is the marker for children that have not been loaded yet. Once
                // loading has replaced it, later expansions return here without reloading.
                if (!vm.HasDummyChild) return; // Already added children

                // ExpandingAsync must finish before Expanded is called, so Expanded runs after the
                // asynchronous loading step is complete.
                await vm.ExpandingAsync();

                vm.Expanded();
            }
            catch (Exception exception)
            {
                DMFUtilities.Trace.WriteError(exception);
            }
        }
        
       /// <summary>
       /// Only miveRenTreeCommand and miveRenItemCommand are tracked; other commands, and blank names,
       /// send nothing.
       /// </summary>
       private void TrackRightClickCommand(ExecutedRoutedEventArgs e)
    {
        string commandAsString = null;

        // A null argument, or a command of any other type, reaches the else branch and returns
        // without tracking.
        if (e?.Command is miveRenTreeCommand miveRenTreeCommand)
            commandAsString = miveRenTreeCommand.Name;
        else if (e?.Command is miveRenItemCommand miveRenItemCommand)
            commandAsString = miveRenItemCommand.Name;
        else
            return;

        // A name that is empty or only whitespace is not sent, even when the command type matches.
        if (!string.IsNullOrWhiteSpace(commandAsString))
            ServiceProxy.TelemetryServiceClient.TrackRightClickTreeViewCommand(commandAsString);
    }

    /// <summary>
    /// Calls the base first so that the standard DPI handling runs before the context menu's
    /// transform is adjusted.
    /// </summary>
    protected override void OnDpiChanged(DpiScale oldDpi, DpiScale newDpi)
    {
        base.OnDpiChanged(oldDpi, newDpi);

        // The context menu's layout transform is rescaled to the new DPI only when the app context
        // is not Explorer.
        if (!DMFUtilities.AppContextHelper.IsExplorer)
            Utilities.DpiHelper.UpdateLayoutTransform(TreeViewContextMenu, newDpi);
    }
    }
}
