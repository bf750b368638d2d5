/*
 * Connects this tree control to the application's services and to WPF's command system, and
 * handles back/forward navigation and the "search this site" command.
 * WireUpCommandBindingsAndEvents subscribes to local-service and registry-service events, hooks
 * mouse, key and bring-into-view events on miveRenTreeView, and registers one CommandBinding per
 * tree command on the control. WPF then asks each binding's CanExecute handler whether its command
 * is enabled, and runs the Executed handler only when it is. Back and forward navigation share two
 * stacks, pastLocations and futureLocations. Each navigation pops from one stack and pushes the
 * current selection's path onto the other before navigating.
 */
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.Interfaces;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using WinForms = System.Windows.Forms;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Data;
using System.Windows.Threading;
using System.IO;
using System.ServiceModel;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Windows.Controls.Primitives;
using System.Threading.Tasks.Dataflow;
using Microsoft.VisualStudio.Threading;
using Microsoft.SharePoint.Client;
using TreeViewItem = System.Windows.Controls.TreeViewItem;
using HostWFs = System.Windows.Forms;
using Windows = System.Windows;

namespace RallaVik.DMF.WPFExtensions.TreeView
{
    /// <summary>
    /// Interaction logic for TreeView.xaml
    /// </summary>
    public partial class TreeView : UserControl, IDisposable, IRetriable, RallaVik.DMF.Extensibility.IDMFTreeView
    {
        #region WireUpCommandBindingsAndEvents
        /// <summary>
        /// Add command bindings and events.
        /// This presumes that the treeControl has already been set
        /// </summary>
        private void WireUpCommandBindingsAndEvents()
        {
            //Wire the service callbacks to their respective app methods
            ServiceEvents.LocalService.FavoritesUpdated += OnFavoritesUpdated;
            // Each += adds one more subscription, so this method should run once per control
            // instance; a second call would make every handler run twice per raised event.
            ServiceEvents.LocalService.RecentSearchAdded += OnRecentSearchAdded;
            ServiceEvents.LocalService.RecentLocationAdded += OnRecentLocationAdded;
            ServiceEvents.LocalService.RecentLocationDeleted += OnRecentLocationDeleted;
            ServiceEvents.LocalService.RecentSearchDeleted += OnRecentSearchDeleted;
            ServiceEvents.LocalService.CommandExecuted += OnCommandExecuted;
            // The registry-service events cover server-list changes and user-option changes;
            // OnUserOptionsChanged below is the handler for the second.
            ServiceEvents.RegistryService.ServersUpdated += OnServersUpdated;
            ServiceEvents.RegistryService.UserOptionsChanged += OnUserOptionsChanged;

            //Wire the TreeView events 
            miveRenTreeView.PreviewMouseDown += miveRenTreeView_PreviewMouseDown;
            // MouseDown and MouseUp bubble, so they fire after the tunnelling PreviewMouseDown
            // wired just above, and only if no earlier handler on the route has marked the event
            // handled.
            miveRenTreeView.MouseDown += TreeView_MouseDown;
            miveRenTreeView.MouseUp += TreeView_MouseUp;
            // PreviewKeyDown tunnels, so this handler sees a key before the tree's own keyboard
            // handling and can mark it handled to suppress the default behaviour.
            miveRenTreeView.PreviewKeyDown += MvTreeView_PreviewKeyDown;
            miveRenTreeView.KeyUp += MvTreeView_KeyUp;
            miveRenTreeView.AllowDrop = true; //allow dragging URLs to Tree Lookup
            // RequestBringIntoView is raised when an element inside the tree asks to be scrolled
            // into view, for example on focus or selection; the handler can intercept that
            // scrolling.
            miveRenTreeView.RequestBringIntoView += miveRenTreeView_RequestBringIntoView;

            //Wire the Command Bindings
            var copyURLBinding = new CommandBinding();
            // The pattern repeats for every command below: WPF calls CanExecute to enable or
            // disable menu items and gestures, and calls Executed only when CanExecute has set
            // e.CanExecute to true.
            copyURLBinding.CanExecute += new CanExecuteRoutedEventHandler(copyURLBinding_CanExecute);
            copyURLBinding.Executed += new ExecutedRoutedEventHandler(copyURLBinding_Executed);
            copyURLBinding.Command = ListItemCommands.CopyURLCommand;
            // Adding the binding to this control's CommandBindings lets it handle the command when
            // it is raised on this control or on any element inside it, because command routing
            // bubbles up to here.
            this.CommandBindings.Add(copyURLBinding);

            var sendAsLinkBinding = new CommandBinding();
            sendAsLinkBinding.CanExecute += new CanExecuteRoutedEventHandler(sendAsLinkBinding_CanExecute);
            sendAsLinkBinding.Executed += new ExecutedRoutedEventHandler(sendAsLinkBinding_Executed);
            sendAsLinkBinding.Command = TreeCommands.SendAsLinkCommand;
            this.CommandBindings.Add(sendAsLinkBinding);

            var filterFoldersBinding = new CommandBinding();
            // The folder filter and the sites-and-libraries filter share one CanExecute handler,
            // so both are enabled under the same conditions.
            filterFoldersBinding.CanExecute += new CanExecuteRoutedEventHandler(FilterSitesOrFoldersBinding_CanExecute);
            // Every filter command except the favourites filter uses
            // FilterChildrenBinding_Executed, so that handler must tell the commands apart through
            // e.Command.
            filterFoldersBinding.Executed += new ExecutedRoutedEventHandler(FilterChildrenBinding_Executed);
            filterFoldersBinding.Command = TreeCommands.FilterFoldersCommand;
            this.CommandBindings.Add(filterFoldersBinding);

            var filterSitesAndLibrariesBinding = new CommandBinding();
            filterSitesAndLibrariesBinding.CanExecute += new CanExecuteRoutedEventHandler(FilterSitesOrFoldersBinding_CanExecute);
            filterSitesAndLibrariesBinding.Executed += new ExecutedRoutedEventHandler(FilterChildrenBinding_Executed);
            filterSitesAndLibrariesBinding.Command = TreeCommands.FilterSitesAndLibrariesCommand;
            this.CommandBindings.Add(filterSitesAndLibrariesBinding);

            var filterSitesCollectionsBinding = new CommandBinding();
            // The site-collection filter has its own enabling rule but still runs the shared
            // FilterChildrenBinding_Executed.
            filterSitesCollectionsBinding.CanExecute += new CanExecuteRoutedEventHandler(FilterSiteCollectionsBinding_CanExecute);
            filterSitesCollectionsBinding.Executed += new ExecutedRoutedEventHandler(FilterChildrenBinding_Executed);
            filterSitesCollectionsBinding.Command = TreeCommands.FilterSitesCollectionsCommand;
            this.CommandBindings.Add(filterSitesCollectionsBinding);

            var filterHubsAndSitesBinding = new CommandBinding();
            filterHubsAndSitesBinding.CanExecute += new CanExecuteRoutedEventHandler(FilterHubsAndSitesBinding_CanExecute);
            filterHubsAndSitesBinding.Executed += new ExecutedRoutedEventHandler(FilterChildrenBinding_Executed);
            filterHubsAndSitesBinding.Command = TreeCommands.FilterHubsAndSitesCommand;
            this.CommandBindings.Add(filterHubsAndSitesBinding);

            var filterSitesCollectionsFavBinding = new CommandBinding();
            // The favourites filter is the only filter with its own Executed handler rather than
            // the shared one.
            filterSitesCollectionsFavBinding.Executed += new ExecutedRoutedEventHandler(FilterSiteCollectionsByFavBinding_Executed);
            filterSitesCollectionsFavBinding.CanExecute += new CanExecuteRoutedEventHandler(FilterSiteCollectionsByFavBinding_CanExecute);
            filterSitesCollectionsFavBinding.Command = TreeCommands.FilterSitesCollectionsByFavsCommand;
            this.CommandBindings.Add(filterSitesCollectionsFavBinding);
            
            var clearFilterBinding = new CommandBinding();
            clearFilterBinding.Executed += new ExecutedRoutedEventHandler(clearFilterBinding_Executed);
            clearFilterBinding.CanExecute += new CanExecuteRoutedEventHandler(clearFilterBinding_CanExecute);
            clearFilterBinding.Command = TreeCommands.ClearFilterCommand;
            this.CommandBindings.Add(clearFilterBinding);

            var navigateURLBinding = new CommandBinding();
            navigateURLBinding.Executed += new ExecutedRoutedEventHandler(NavigateURLBinding_Executed);
            navigateURLBinding.Command = TreeCommands.NavigateToUrlCommand;
            // Navigate and highlight share NavigateURLBinding_CanExecute, so they are always
            // enabled or disabled together.
            navigateURLBinding.CanExecute += NavigateURLBinding_CanExecute;
            this.CommandBindings.Add(navigateURLBinding);

            var highlightURLBinding = new CommandBinding();
            highlightURLBinding.Executed += new ExecutedRoutedEventHandler(HighlightURLBinding_Executed);
            highlightURLBinding.Command = TreeCommands.HighlightUrlCommand;
            // Only the Executed handler differs from the navigate binding above; the enabling rule
            // is the same method.
            highlightURLBinding.CanExecute += NavigateURLBinding_CanExecute;
            this.CommandBindings.Add(highlightURLBinding);

            var searchSiteTreeBinding = new CommandBinding();
            searchSiteTreeBinding.Executed += new ExecutedRoutedEventHandler(SearchSiteTreeBinding_Executed);
            searchSiteTreeBinding.Command = TreeCommands.SearchSiteTreeCommand;
            searchSiteTreeBinding.CanExecute += SearchSiteTreeBinding_CanExecute;
            this.CommandBindings.Add(searchSiteTreeBinding);

            var searchThisSiteBinding = new CommandBinding();
            searchThisSiteBinding.Executed += new ExecutedRoutedEventHandler(SearchThisSiteBinding_Executed);
            searchThisSiteBinding.Command = TreeCommands.SearchThisSiteCommand;
            searchThisSiteBinding.CanExecute += SearchThisSiteBinding_CanExecute;
            this.CommandBindings.Add(searchThisSiteBinding);

            var refreshCmdBinding = new CommandBinding();
            refreshCmdBinding.Executed += new ExecutedRoutedEventHandler(RefreshBinding_Executed);
            refreshCmdBinding.CanExecute += (new CanExecuteRoutedEventHandler(RefreshBinding_CanExecute));
            refreshCmdBinding.Command = TreeCommands.RefreshCommand;
            this.CommandBindings.Add(refreshCmdBinding);

            var resetTreeBinding = new CommandBinding();
            resetTreeBinding.Executed += new ExecutedRoutedEventHandler(ResetTreeBinding_Executed);
            resetTreeBinding.CanExecute += (new CanExecuteRoutedEventHandler(ResetTreeBinding_CanExecute));
            resetTreeBinding.Command = TreeCommands.ResetTreeCommand;
            this.CommandBindings.Add(resetTreeBinding);

            var addFavBinding = new CommandBinding();
            addFavBinding.Executed += new ExecutedRoutedEventHandler(AddFavBinding_Executed);
            addFavBinding.CanExecute += (new CanExecuteRoutedEventHandler(AddFavBinding_CanExecute));
            addFavBinding.Command = TreeCommands.AddToFavoritesCommand;
            this.CommandBindings.Add(addFavBinding);

            var openLocationBinding = new CommandBinding();
            openLocationBinding.Executed += new ExecutedRoutedEventHandler(OpenLocationBinding_Executed);
            openLocationBinding.CanExecute += (new CanExecuteRoutedEventHandler(OpenLocationBinding_CanExecute));
            openLocationBinding.Command = TreeCommands.OpenCommand;
            this.CommandBindings.Add(openLocationBinding);

            var createFolderBinding = new CommandBinding();
            // CreateFolderBinding_Executed is shared by CreateFolder, CreateNewFolder and
            // CreateFavGroup; only their CanExecute handlers differ.
            createFolderBinding.Executed += new ExecutedRoutedEventHandler(CreateFolderBinding_Executed);
            createFolderBinding.CanExecute += (new CanExecuteRoutedEventHandler(CreateFolderBinding_CanExecute));
            createFolderBinding.Command = TreeCommands.CreateFolderCommand;
            this.CommandBindings.Add(createFolderBinding);

            var createNewFolderBinding = new CommandBinding();
            // Same Executed handler as the binding above with a different enabling rule, so the
            // handler's behaviour depends on which command was routed to it.
            createNewFolderBinding.Executed += new ExecutedRoutedEventHandler(CreateFolderBinding_Executed);
            createNewFolderBinding.CanExecute += (new CanExecuteRoutedEventHandler(CreateNewFolderBinding_CanExecute));
            createNewFolderBinding.Command = TreeCommands.CreateNewFolderCommand;
            this.CommandBindings.Add(createNewFolderBinding);

            var createDocumentSetBinding = new CommandBinding();
            // CreateDocumentSet and CreateNewDocumentSet share this Executed handler and differ
            // only in when they are enabled.
            createDocumentSetBinding.Executed += new ExecutedRoutedEventHandler(CreateDocumentSetBinding_Executed);
            createDocumentSetBinding.CanExecute += (new CanExecuteRoutedEventHandler(CreateDocumentSetBinding_CanExecute));
            createDocumentSetBinding.Command = TreeCommands.CreateDocumentSetCommand;
            this.CommandBindings.Add(createDocumentSetBinding);

            var createNewDocumentSetBinding = new CommandBinding();
            createNewDocumentSetBinding.Executed += new ExecutedRoutedEventHandler(CreateDocumentSetBinding_Executed);
            createNewDocumentSetBinding.CanExecute += (new CanExecuteRoutedEventHandler(CreateNewDocumentSetBinding_CanExecute));
            createNewDocumentSetBinding.Command = TreeCommands.CreateNewDocumentSetCommand;
            this.CommandBindings.Add(createNewDocumentSetBinding);

            var createNewContainerBinding = new CommandBinding();
            createNewContainerBinding.CanExecute += (new CanExecuteRoutedEventHandler(CreateContainerBinding_CanExecute));
            createNewContainerBinding.Command = TreeCommands.CreateContainerCommand;
            this.CommandBindings.Add(createNewContainerBinding);

            var createNewLibraryBinding = new CommandBinding();
            createNewLibraryBinding.Executed += new ExecutedRoutedEventHandler(CreateLibraryBinding_Executed);
            createNewLibraryBinding.CanExecute += (new CanExecuteRoutedEventHandler(CreateLibraryBinding_CanExecute));
            createNewLibraryBinding.Command = TreeCommands.CreateLibraryCommand;
            this.CommandBindings.Add(createNewLibraryBinding);

            var deleteBinding = new CommandBinding();
            deleteBinding.Executed += new ExecutedRoutedEventHandler(DeleteBinding_Executed);
            deleteBinding.CanExecute += (new CanExecuteRoutedEventHandler(DeleteBinding_CanExecute));
            deleteBinding.Command = TreeCommands.DeleteCommand;
            this.CommandBindings.Add(deleteBinding);

            var advancedBrowserSearchBinding = new CommandBinding();
            advancedBrowserSearchBinding.Executed += new ExecutedRoutedEventHandler(AdvancedBrowserSearchBinding_Executed);
            advancedBrowserSearchBinding.CanExecute += (new CanExecuteRoutedEventHandler(AdvancedBrowserSearchBinding_CanExecute));
            advancedBrowserSearchBinding.Command = TreeCommands.AdvancedBrowserSearchCommand;
            this.CommandBindings.Add(advancedBrowserSearchBinding);

            var connectSPWorkSpaceBinding = new CommandBinding();
            connectSPWorkSpaceBinding.Executed += new ExecutedRoutedEventHandler(ConnectSPWorkSpaceBinding_Executed);
            connectSPWorkSpaceBinding.CanExecute += (new CanExecuteRoutedEventHandler(ConnectSPWorkSpaceBinding_CanExecute));
            connectSPWorkSpaceBinding.Command = TreeCommands.ConnectSPWorkSpaceCommand;
            this.CommandBindings.Add(connectSPWorkSpaceBinding);

            var takeAllOfflineBinding = new CommandBinding();
            takeAllOfflineBinding.Executed += new ExecutedRoutedEventHandler(TakeAllOfflineBinding_Executed);
            takeAllOfflineBinding.CanExecute += (new CanExecuteRoutedEventHandler(TakeAllOfflineBinding_CanExecute));
            takeAllOfflineBinding.Command = TreeCommands.TakeAllOfflineCommand;
            this.CommandBindings.Add(takeAllOfflineBinding);

            var createFavGroupBinding = new CommandBinding();
            // Creating a favourites group is routed to the folder-creation handler, which
            // therefore also covers the favourites case.
            createFavGroupBinding.Executed += new ExecutedRoutedEventHandler(CreateFolderBinding_Executed);
            createFavGroupBinding.CanExecute += (new CanExecuteRoutedEventHandler(CreateGroupBinding_CanExecute));
            createFavGroupBinding.Command = TreeCommands.CreateFavGroupCommand;
            this.CommandBindings.Add(createFavGroupBinding);

            var moveFavVouriteBinding = new CommandBinding();
            // The favourite commands come in pairs that share an Executed handler: move, rename
            // and delete. Each pair's item version is enabled by IsFavouriteBinding_CanExecute and
            // its group version by IsFavouriteGroupBinding_CanExecute.
            moveFavVouriteBinding.Executed += new ExecutedRoutedEventHandler(MoveFavouriteBinding_Executed);
            moveFavVouriteBinding.CanExecute += (new CanExecuteRoutedEventHandler(IsFavouriteBinding_CanExecute));
            moveFavVouriteBinding.Command = TreeCommands.MoveFavouriteCommand;
            this.CommandBindings.Add(moveFavVouriteBinding);

            var moveFavVouriteGroupBinding = new CommandBinding();
            // This binding subscribes with method-group syntax; it is equivalent to wrapping the
            // method in a handler delegate as the others do.
            moveFavVouriteGroupBinding.Executed += MoveFavouriteBinding_Executed;
            moveFavVouriteGroupBinding.CanExecute += IsFavouriteGroupBinding_CanExecute;
            moveFavVouriteGroupBinding.Command = TreeCommands.MoveFavGroupCommand;
            this.CommandBindings.Add(moveFavVouriteGroupBinding);

            var renameFavVouriteBinding = new CommandBinding();
            renameFavVouriteBinding.Executed += new ExecutedRoutedEventHandler(RenameFavouriteBinding_Executed);
            renameFavVouriteBinding.CanExecute += (new CanExecuteRoutedEventHandler(IsFavouriteBinding_CanExecute));
            renameFavVouriteBinding.Command = TreeCommands.RenameFavouriteCommand;
            this.CommandBindings.Add(renameFavVouriteBinding);

            var renameFavVouriteGroupBinding = new CommandBinding();
            // Group rename reuses the favourite rename handler; only the enabling check differs.
            renameFavVouriteGroupBinding.Executed += new ExecutedRoutedEventHandler(RenameFavouriteBinding_Executed);
            renameFavVouriteGroupBinding.CanExecute += (new CanExecuteRoutedEventHandler(IsFavouriteGroupBinding_CanExecute));
            renameFavVouriteGroupBinding.Command = TreeCommands.RenameFavGroupCommand;
            this.CommandBindings.Add(renameFavVouriteGroupBinding);

            var deleteFavourieBinding = new CommandBinding();
            deleteFavourieBinding.Executed += (new ExecutedRoutedEventHandler(DeleteFavouriteBinding_Executed));
            deleteFavourieBinding.CanExecute += (new CanExecuteRoutedEventHandler(IsFavouriteBinding_CanExecute));
            deleteFavourieBinding.Command = TreeCommands.RemoveFavouriteCommand;
            this.CommandBindings.Add(deleteFavourieBinding);

            var deleteFavourieGroupBinding = new CommandBinding();
            // Group delete reuses the favourite delete handler; only the enabling check differs.
            deleteFavourieGroupBinding.Executed += (new ExecutedRoutedEventHandler(DeleteFavouriteBinding_Executed));
            deleteFavourieGroupBinding.CanExecute += (new CanExecuteRoutedEventHandler(IsFavouriteGroupBinding_CanExecute));
            deleteFavourieGroupBinding.Command = TreeCommands.DeleteFavouriteGroupCommand;
            this.CommandBindings.Add(deleteFavourieGroupBinding);

            var propertiesBinding = new CommandBinding();
            propertiesBinding.Executed += new ExecutedRoutedEventHandler(PropertiesBinding_Executed);
            propertiesBinding.CanExecute += (new CanExecuteRoutedEventHandler(PropertiesBinding_CanExecute));
            propertiesBinding.Command = TreeCommands.PropertiesCommand;
            this.CommandBindings.Add(propertiesBinding);

            var showRecycleBinBinding = new CommandBinding();
            showRecycleBinBinding.Executed += new ExecutedRoutedEventHandler(ShowRecycleBinItemsBinding_Executed);
            showRecycleBinBinding.CanExecute += (new CanExecuteRoutedEventHandler(ShowRecycleBinItemsBinding_CanExecute));
            showRecycleBinBinding.Command = TreeCommands.ShowRecycleBinItemsCommand;
            this.CommandBindings.Add(showRecycleBinBinding);

            //Backwards Binding
            var navigateBackBinding = new CommandBinding();
            // The back and forward bindings below read and change the pastLocations and
            // futureLocations stacks, and their CanExecute checks guard the Pop calls in their
            // Executed handlers.
            navigateBackBinding.Executed += new ExecutedRoutedEventHandler(NavigateBackBinding_Executed);
            navigateBackBinding.CanExecute += (new CanExecuteRoutedEventHandler(NavigateBackBinding_CanExecute));
            navigateBackBinding.Command = TreeCommands.NavigateBackCommand;
            this.CommandBindings.Add(navigateBackBinding);

            //Forwards Binding
            var navigateForwardBinding = new CommandBinding();
            navigateForwardBinding.Executed += new ExecutedRoutedEventHandler(NavigateForwardBinding_Executed);
            navigateForwardBinding.CanExecute += (new CanExecuteRoutedEventHandler(NavigateForwardBinding_CanExecute));
            navigateForwardBinding.Command = TreeCommands.NavigateForwardCommand;
            this.CommandBindings.Add(navigateForwardBinding);

            //Manage Permissions Binding
            var managePermissionsBinding = new CommandBinding();
            managePermissionsBinding.Executed += new ExecutedRoutedEventHandler(ManagePermBinding_Executed);
            managePermissionsBinding.CanExecute += new CanExecuteRoutedEventHandler(ManagePermBinding_CanExecute);
            managePermissionsBinding.Command = TreeCommands.ManagePermissionsCommand;
            this.CommandBindings.Add(managePermissionsBinding);

            //Add Email Content Type Libraries 
            var addEmailContentTypeBindung = new CommandBinding();
            addEmailContentTypeBindung.Executed += new ExecutedRoutedEventHandler(AddEmailContentTypeBinding_Executed);
            addEmailContentTypeBindung.CanExecute += new CanExecuteRoutedEventHandler(AddEmailContentTypeBinding_CanExecute);
            addEmailContentTypeBindung.Command = TreeCommands.AddEmailContentTypeCommand;
            this.CommandBindings.Add(addEmailContentTypeBindung);

            //Signin Binding
            var signInBinding = new CommandBinding();
            // Three bindings cover sign-in: signing in, the signed-in state, and signing in with
            // another account; each has its own enabling rule.
            signInBinding.Executed += new ExecutedRoutedEventHandler(SignInBinding_Executed);
            signInBinding.CanExecute += new CanExecuteRoutedEventHandler(SignInBinding_CanExecute);
            signInBinding.Command = TreeCommands.SignInCommand;
            this.CommandBindings.Add(signInBinding);

            //SignedIn Binding
            var signedInBinding = new CommandBinding();
            signedInBinding.Executed += new ExecutedRoutedEventHandler(SignedInBinding_Executed);
            signedInBinding.CanExecute += new CanExecuteRoutedEventHandler(SignedInBinding_CanExecute);
            signedInBinding.Command = TreeCommands.SignedInCommand;
            this.CommandBindings.Add(signedInBinding);

            //SignInAnotherAccountBinding
            var signInAntherAccountBinding = new CommandBinding();
            signInAntherAccountBinding.Executed += new ExecutedRoutedEventHandler(SignInAnotherAccountBinding_Executed);
            signInAntherAccountBinding.CanExecute += new CanExecuteRoutedEventHandler(SignInAnotherAccountBinding_CanExecute);
            signInAntherAccountBinding.Command = TreeCommands.SignInAnotherAccountCommand;
            this.CommandBindings.Add(signInAntherAccountBinding);

            //Move Workspace To Binding
            var moveToBinding = new CommandBinding();
            moveToBinding.Executed += new ExecutedRoutedEventHandler(MoveToBinding_Executed);
            moveToBinding.CanExecute += MoveToBinding_CanExecute;
            moveToBinding.Command = TreeCommands.MoveToCommand;
            this.CommandBindings.Add(moveToBinding);

            //Share Item Binding
            var shareItemBinding = new CommandBinding();
            shareItemBinding.Executed += new ExecutedRoutedEventHandler(ShareBinding_Executed);
            shareItemBinding.CanExecute += ShareBinding_CanExecute;
            shareItemBinding.Command = TreeCommands.ShareCommand;
            this.CommandBindings.Add(shareItemBinding);

            //Alert Me Binding
            var alertBinding = new CommandBinding();
            alertBinding.Executed += new ExecutedRoutedEventHandler(AlertBinding_Executed);
            alertBinding.CanExecute += AlertBinding_CanExecute;
            alertBinding.Command = TreeCommands.AlertCommand;
            this.CommandBindings.Add(alertBinding);

            //Open In File Explorer Binding
            var openFileInExplorerBinding = new CommandBinding();
            openFileInExplorerBinding.Executed += new ExecutedRoutedEventHandler(OpenFileInExplorerBinding_Executed);
            openFileInExplorerBinding.CanExecute += OpenFileInExplorerBinding_CanExecute;
            openFileInExplorerBinding.Command = TreeCommands.OpenInFileExplorerCommand;
            this.CommandBindings.Add(openFileInExplorerBinding);

            //Collapse All
            var collapseAllBinding = new CommandBinding();
            // Collapse All is the last binding registered; the order of registration has no effect
            // on which binding handles a command, since each binding targets a different command.
            collapseAllBinding.Executed += new ExecutedRoutedEventHandler(CollapseAllBinding_Executed);
            collapseAllBinding.CanExecute += CollapseAllBinding_CanExecute;
            collapseAllBinding.Command = TreeCommands.CollapseAllCommand;
            this.CommandBindings.Add(collapseAllBinding);

        }
        #endregion

        /// <summary>
        /// This is async void because it is an event handler, so nothing awaits it; the try/catch
        /// keeps any exception from escaping into the caller's synchronization context. The new
        /// options are stored first and the theme is refreshed afterwards.
        /// </summary>
        private async void OnUserOptionsChanged(object sender, UserOptionsChangedEventArgs e)
        {
            try
            {
                // When the service raises the event on a background thread, this moves the rest of
                // the method onto the UI thread, which settings and theme changes need. If it is
                // already on the UI thread, it continues without switching.
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                DMFUtilities.DMFSettings.Current = e.UserOptions;
                ThemeHelper.SetThemeColorFromUserOptions();
            }
            catch (Exception ex)
            {
                // Failures are logged and swallowed; if the theme update throws,
                // DMFSettings.Current has already been replaced with the new options.
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        private void NavigateForwardBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Enabled only when a forward entry exists, which keeps the Pop in the Executed
            // handler from running on an empty stack.
            e.CanExecute = futureLocations.Count > 0;
        }

        /// <summary>
        /// Example: past [A], selected B, future [C]. Pop gives C, the past stack's top A differs
        /// from B so B is pushed, giving past [A, B] and future [], and the tree then navigates to
        /// C.
        /// </summary>
        private async void NavigateForwardBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            string next = futureLocations.Pop();

            // The Count check comes first so Peek is never called on an empty stack. The Peek
            // comparison keeps the same path from being pushed twice in a row. A TreeItemVM must
            // be selected, because the cast is not guarded.
            if (pastLocations.Count == 0 || pastLocations.Peek() != ((TreeItemVM)SelectedItem).Path)
            {
                pastLocations.Push(((TreeItemVM)SelectedItem).Path);
            }

            // A null entry is still consumed by the Pop above but causes no navigation.
            if (next != null)
            {
                // Back and forward call NavigateToUrlAsync with the same argument values, so both
                // reach the target the same way.
                await NavigateToUrlAsync(next, false, false, true, false);
            }

            // This runs only after the awaited navigation completes, so the command is tracked
            // after the tree has moved.
            TrackRightClickCommand(e);
        }

        private void NavigateBackBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Mirrors the forward check: back is enabled only when pastLocations has an entry,
            // which guards the Pop below.
            e.CanExecute = pastLocations.Count > 0;
        }

        /// <summary>
        /// Example: past [A, B], selected C, future []. Pop gives B, the future stack is empty so C
        /// is pushed, giving past [A] and future [C], and the tree navigates to B.
        /// </summary>
        private async void NavigateBackBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            string previous = pastLocations.Pop();

            if (futureLocations.Count == 0 || futureLocations.Peek() != ((TreeItemVM)SelectedItem).Path)
            {
                // Pushing the current path here is what lets the forward command return to it
                // afterwards.
                futureLocations.Push(((TreeItemVM)SelectedItem).Path);
            }

            if (previous != null)
            {
                await NavigateToUrlAsync(previous, false, false, true, false);
            }

            TrackRightClickCommand(e);
        }


        #region
        /// <summary>
        /// The command is enabled only when every check passes in order: a right-clicked item
        /// exists, it is licensed, it has a WebAppUrl, the command supports its item type, its
        /// server supports search, and the tree owner is not Other. If the item is a hub site, it
        /// must also not be a dummy hub site.
        /// </summary>
        private void SearchThisSiteBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            try
            {
                // need to be sure that the right click item is selected
                if (!TryGetRightClickItem(out var sel))
                {
                    // With no right-clicked item there is nothing to search, so the command is
                    // disabled before any further lookup.
                    e.CanExecute = false;
                    return;
                }

                //Only check if the license was valid and the server supports search
                var cmd = (IDMFTreeCommand)e.Command;

                // WebAppUrl is checked here because it is used below as the key into
                // ServerCollection; an empty value never reaches that lookup.
                if (!IsSelectedItemLicensed(sel) || string.IsNullOrEmpty(sel.WebAppUrl))
                {
                    e.CanExecute = false;
                    return;
                }
                // HasFlag is true only when every bit set in the item's BaseItemType is also set
                // in the command's SupportedItemTypes.
                if (!cmd.SupportedItemTypes.HasFlag(sel.BaseItemType))
                {
                    // If the cast of e.Command to IDMFTreeCommand above fails, control goes to the
                    // catch below, which also disables the command.
                    e.CanExecute = false;
                }
                else if (!DMFUtilities.ServerCollection.Current[sel.WebAppUrl].search)
                {
                    // Reached when the server entry for the item's web application has search set
                    // to false. If that lookup throws instead, the catch below disables the
                    // command.
                    e.CanExecute = false;
                }
                else if (this.ActiveTreeOwner == ActiveTreeOwner.Other )
                {
                    // When another owner holds the active tree, search is disabled whatever the
                    // selected item is.
                    e.CanExecute = false;
                }
                else if (sel is HubSiteVM hm)
                {
                    // This check is reached only after all earlier checks pass; a hub site is
                    // enabled unless it is a dummy hub site.
                    e.CanExecute = !hm.IsDummyHubSite;
                }
                else
                {
                    // Every other supported, licensed item on a search-capable server is enabled.
                    e.CanExecute = true;
                }
            }
            catch (Exception ex)
            {
                // WPF calls CanExecute often whenever commands are requeried, so an exception is
                // logged and turned into a disabled command instead of propagating.
                DMFUtilities.Trace.WriteError("Can Execute for Search This Site failed. " + ex.ToString());
                e.CanExecute = false;
            }
        }

        /// <summary>
        /// Searching is not done here: the method raises the SearchCurrentSite routed event with
        /// this control as its source, and whatever handles that event runs the search.
        /// </summary>
        private void SearchThisSiteBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            RoutedEventArgs evArgs = new RoutedEventArgs(TreeView.SearchCurrentSite, this);
            RaiseEvent(evArgs);
            // RaiseEvent calls its handlers synchronously, so tracking happens after they have
            // run.
            TrackRightClickCommand(e);
        }
        #endregion
    }
}
