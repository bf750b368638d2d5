/*
 * Handles the tree's right-click commands and its drag-and-drop gestures. Most command pairs
 * follow one pattern. The CanExecute handler resolves the right-clicked item through
 * TryGetRightClickItem and turns any exception into a disabled command. The Executed handler
 * resolves the same item again, calls the local service or opens a page or dialog, and reports the
 * command through TrackRightClickCommand. Drag and drop keeps shared state across handlers: the
 * mouse-down position, the dragged item with its source and parent containers, the last hovered
 * destination with its time, and the drop target in _target. CurrentMode decides how collapse and
 * drop behave.
 */
namespace RallaVik.DMF.WPFExtensions.TreeView;

using System;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Xml;

using DMFUtilities;

using Microsoft.VisualStudio.Threading;

using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceProxy.Cache;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions.EDLS;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.DMF.WPFExtensions.Windows.Alerting;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs.ViewModel;
using RallaVik.DMF.WPFExtensions.Windows.Sharing;
using RallaVik.DMF.WPFExtensions.Controls;

public partial class TreeView
{
    /// <summary>
    /// Adds the email content type to the right-clicked item's web through the local service. An
    /// "access denied" text, found either in the returned string or in an exception message, shows
    /// the localized access-denied message. Any other exception shows the generic error, and any
    /// other returned text is ignored. The command is tracked after success and after a handled
    /// failure, but not when no item resolves.
    /// </summary>
    private void AddEmailContentTypeBinding_Executed(
        object sender, 
        ExecutedRoutedEventArgs args)
    {
        if (!this.TryGetRightClickItem(out TreeItemVM? treeItemVM))
        {
            Trace.WriteWarning($"{nameof(AddEmailContentTypeBinding_Executed)} - Could not get TreeViewItem. Cannot perform command action.");
            return;
        }

        try
        {
            // The lambda writes into this local, and the check after the call reads whatever it
            // stored; an empty or null result is treated as success.
            var result = string.Empty;

            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                result = proxy.AddEmailContentType(treeItemVM.WebUrl);
            });


            // The text is lowercased before matching, so "Access Denied" and "ACCESS DENIED" both
            // trigger the localized message.
            if (!string.IsNullOrEmpty(result) && result.ToLowerInvariant().Contains("access denied"))
            {
                Trace.WriteError("Add Email Content Type process failed. " + result);
                DMFMessageBox.ShowError(

                    Application.Current.Resources["_DMF__AccessDenied"].ToString());
            }
        }
        catch (Exception exception)
        {
            Trace.WriteError("Add Email Content Type process failed. " + exception.ToString());
            // Applies the same substring test as the returned-string path, so a denial reported
            // either way shows the same text.
            if (exception.Message.ToLowerInvariant().Contains("access denied"))
            {
                
                DMFMessageBox.ShowError(

                    Application.Current.Resources["_DMF__AccessDenied"].ToString());
            
            }
            else
            {
                DMFMessageBox.ShowError();
            }
        }

        this.TrackRightClickCommand(args);
    }

    /// <summary>
    /// Enabled whenever a right-clicked item resolves. Any exception while resolving is logged and
    /// disables the command instead of escaping from WPF's command query.
    /// </summary>
    private void SignInAnotherAccountBinding_CanExecute(
        object sender,
        CanExecuteRoutedEventArgs e)
    {
        try
        {
            e.CanExecute = this.TryGetRightClickItem(out TreeItemVM? _);
        }
        catch (Exception exception)
        {
            Trace.WriteError("Can Execute for Sign In Another Account failed. " + exception.ToString());
            e.CanExecute = false;
        }
    }

    /// <summary>
    /// This async void handler keeps its await inside the try, so a failed sign-out or sign-in is
    /// only traced and never reaches the dispatcher. Tracking runs after success or a caught
    /// failure. The early return when no item resolves skips tracking.
    /// </summary>
    private async void SignInAnotherAccountBinding_Executed(
        object sender,
        ExecutedRoutedEventArgs e)
    {
        try
        {
            if (!this.TryGetRightClickItem(out TreeItemVM? treeItemVM))
            {
                Trace.WriteWarning($"{nameof(SignInAnotherAccountBinding_Executed)} - Could not get TreeViewItem. Cannot perform command action.");
                return;
            }

            // Sign out and sign in again as a drop-in replacement for Sign in as another user
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async (IDMFServiceAsync proxy) =>
            {
                // Both calls use the same server path, and sign-in starts only after sign-out has
                // completed.
                var serverPath = treeItemVM.Server.Path.ToString();
                await proxy.SignOutAsync(serverPath);
                await proxy.SignInAsync(serverPath);
            });
        }
        catch (Exception exception)
        {
            Trace.WriteError("Execute for Sign In Another Account failed. " + exception.ToString());
        }
        this.TrackRightClickCommand(e);
    }

    /// <summary>
    /// Uses the same enablement rule as the other sign-in commands, while its Executed handler
    /// performs no action.
    /// </summary>
    private void SignedInBinding_CanExecute(
        object sender,
        CanExecuteRoutedEventArgs e)
    {
        try
        {
            e.CanExecute = this.TryGetRightClickItem(out TreeItemVM? _);
        }
        catch (Exception exception)
        {
            Trace.WriteError("Can Execute for Sign In failed. " + exception.ToString());
            e.CanExecute = false;
        }
    }

    private void SignedInBinding_Executed(
        object sender,
        ExecutedRoutedEventArgs e)
    {
        // Do nothing
    }

    private void SignInBinding_CanExecute(
        object sender,
        CanExecuteRoutedEventArgs e)
    {
        try
        {
            e.CanExecute = this.TryGetRightClickItem(out TreeItemVM? _);
        }
        catch (Exception exception)
        {
            Trace.WriteError("Can Execute for Sign In failed. " + exception.ToString());
            e.CanExecute = false;
        }
    }

    /// <summary>
    /// Signs in to the right-clicked item's server without signing out first. Errors are only
    /// traced, and tracking is skipped when no item resolves.
    /// </summary>
    private async void SignInBinding_Executed(
            object sender,
            ExecutedRoutedEventArgs e)
    {
        try
        {
            if (!this.TryGetRightClickItem(out TreeItemVM? treeItemVM))
            {
                Trace.WriteWarning($"{nameof(SignInBinding_Executed)} - Could not get TreeViewItem. Cannot perform command action.");
                return;
            }

            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async (IDMFServiceAsync proxy) =>
            {
                var serverPath = treeItemVM.Server.Path.ToString();
                await proxy.SignInAsync(serverPath);
            });
        }
        catch (Exception exception)
        {
            Trace.WriteError("Execute for Sign In failed. " + exception.ToString());
        }
        this.TrackRightClickCommand(e);
    }

    /// <summary>
    /// Opens the permission page that fits the item type. Sites and webs open User.aspx under their
    /// own path with trailing slashes removed. Lists pass their ID, wrapped in braces, as both the
    /// obj and List query values. For example, web "/sites/a/" and ID abc give
    /// "/sites/a/_layouts/User.aspx?obj={abc},doclib&amp;List={abc}". Folders go through
    /// ManagePermissionsForFolder, and any other type is only traced.
    /// </summary>
    private async void ManagePermBinding_Executed(object sender, ExecutedRoutedEventArgs args)
    {
        try
        {
            if (!this.TryGetRightClickItem(out var treeItemVM))
            {
                Trace.WriteWarning($"{nameof(ManagePermBinding_Executed)} - Could not get TreeViewItem. Cannot perform command action.");
                return;
            }
            string listId;
            switch (treeItemVM)
            {
                case SiteVM siteVm:
                    FileHelper.OpenWebPageInBrowser(siteVm.Path.TrimEnd(new char[] { '/' }) + "/_layouts/User.aspx");
                    return;
                case WebVM webVm:
                    FileHelper.OpenWebPageInBrowser(webVm.Path.TrimEnd(new char[] { '/' }) + "/_layouts/User.aspx");
                    return;
                case ListVM listViewModel:
                    // Stripping braces first means the ID ends up wrapped in exactly one pair
                    // below, whether or not its string form already had them.
                    listId = listViewModel.ID.ToString().TrimStart('{').TrimEnd('}');
                    FileHelper.OpenWebPageInBrowser(listViewModel.WebUrl.TrimEnd('/') + "/_layouts/User.aspx?obj={" +
                                                    listId + "},doclib&List={" + listId + "}");
                    return;
                case FolderVM folderVM:
                    await ManagePermissionsForFolder(folderVM);
                    break;
                default:
                    Trace.WriteWarning("Type not supported");
                    break;
            }
        }
        catch (Exception exception)
        {
            Trace.WriteError(exception.ToString());
            TrackRightClickCommand(args);
        }
    }

    /// <summary>
    /// Chooses between two permission UIs for a folder. If the folder's server is lite or has no
    /// EDLS server, it asks the local service for the folder's list item XML and opens the
    /// item-level permission page using the item's ows_ID. Otherwise it builds a folder view model
    /// through FolderMetadataPrompter and shows the EDLS permissions picker.
    /// </summary>
    [ExcludeFromCodeCoverage]
    private static async Task ManagePermissionsForFolder(FolderVM folderVm)
    {
        if (folderVm is null)
        {
            Trace.WriteWarning($"{nameof(folderVm)} is null. Cannot manage permissions.");
            return;
        }
        // The server is looked up by the folder's web application URL and is also handed to the
        // prompter further down.
        var server = ServerCollection.Current[folderVm.WebAppUrl];

        var isLite = server.IsLiteServer;
        // EDLS is only probed for non-lite servers; for a lite server ServerExists is never
        // called.
        var edlsAvailable = !isLite && EdlsUtility.ServerExists(folderVm.WebAppUrl);

        Trace.WriteInformation($"{nameof(isLite)}:{isLite} {nameof(edlsAvailable)}:{edlsAvailable}");
        
        if (!edlsAvailable)
        {
            // Use the SharePoint out of box permission page
            XmlNode? items = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                items = proxy.GetLiteListItemFromFolderPath(
                    folderVm.List.FullPathString,
                    folderVm.Path,
                    folderVm.FolderName,
                    folderVm.List.ID.ToString());
            });

            // Slices the ItemXML element out of the returned XML. "</ItemXML>" is 10 characters,
            // so if it starts at index 50, end becomes 59, which is its final '>'. The substring
            // of length end - start + 1 then runs from "<ItemXML" through that character.
            var start = items?.InnerXml.IndexOf("<ItemXML", StringComparison.Ordinal);
            var end = (items?.InnerXml.IndexOf("</ItemXML>", StringComparison.Ordinal) ?? 0) + 9;
            var itemXML = items?.InnerXml.Substring((start ?? 0), end - (start ?? 0) + 1);
            // With a null XmlResolver, loading does not resolve external resources referenced by
            // the document.
            var doc = new XmlDocument { XmlResolver = null };
            doc.LoadXml(itemXML);

            // The page opens only when a fields node with an ows_ID attribute exists. Otherwise
            // the method returns without showing anything.
            if (doc.SelectSingleNode("//fields") != null &&
                doc.SelectSingleNode("//fields").Attributes.GetNamedItem("ows_ID") != null) 
            {
                // Each tripled brace in the interpolated string emits one literal brace around the
                // list ID, giving obj={listId},itemId,LISTITEM and List={listId}.
                FileHelper.OpenWebPageInBrowser(
                    $"{folderVm.WebUrl}/_layouts/User.aspx?obj={{{folderVm.List.ID}}},{doc.SelectSingleNode("//fields").Attributes.GetNamedItem("ows_ID").Value},LISTITEM&List={{{folderVm.List.ID}}}");
            }
            return;
        }

        var listUrl = folderVm.Folder.FullPathString.Substring(0, folderVm.Folder.FullPathString.Trim('/').LastIndexOf('/'));

        // Created before the folder window so it can be passed into that window's constructor. Its
        // dialog is shown only after the prompter has finished building the view model.
        var edlsPermissionsWindow = new PermissionsPicker();

        // Document sets and plain folders open the folder view model in different editing modes.
        var mode = folderVm is DocumentSetVM
                ? FolderViewModel.Mode.EditDocumentSetPerms
                : FolderViewModel.Mode.EditFolderPerms;

        var folderWindow = new FolderWindow((await FolderMetadataPrompter.CreateAsync(
            folderVm.FolderName,
            folderVm.List.FullPathString,
            listUrl,
            folderVm.Folder.ListID.ToString(),
            mode,
            server)).FolderViewModel,
            edlsPermissionsWindow);

        edlsPermissionsWindow.ShowPermissionsDialog();

    }

    /// <summary>
    /// Enabled only for a resolved item that EnsureEffectiveBasePermissionsForCanExecute accepts.
    /// Sites, webs and lists need every bit of managePermissionsMask set in
    /// EffectiveBasePermissions; for example, 0x2000001 passes and 0x1000000 does not. A folder
    /// passes on that same bit or, failing it, when its server is not lite and has an EDLS server.
    /// Other item types and any exception disable the command.
    /// </summary>
    private void ManagePermBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
        const long managePermissionsMask = 0x2000000;
        IDMFCommand? dmfCommand = null;
        try
        {
            // Assigned first so the catch can name the command in its warning. It stays null when
            // the command is not an IDMFCommand, and the warning then says "unknown command".
            dmfCommand = e.Command as IDMFCommand;
            if (!this.TryGetRightClickItem(out var treeItemVM))
            {
                e.CanExecute = false;
                return;
            }

            if (!EnsureEffectiveBasePermissionsForCanExecute(treeItemVM))
            {
                e.CanExecute = false;
                return;
            }
            switch (treeItemVM)
            {
                case SiteVM _:
                case WebVM _:
                case ListVM _:
                    e.CanExecute = ((long)treeItemVM.EffectiveBasePermissions & managePermissionsMask) == managePermissionsMask;
                    break;
                case FolderVM folderVM:
                {
                    if (((long)treeItemVM.EffectiveBasePermissions & managePermissionsMask) == managePermissionsMask)
                    {
                        e.CanExecute = true;
                        break;
                    }

                    var isLite = ServerCollection.Current[folderVM.WebAppUrl].IsLiteServer;
                    e.CanExecute = !isLite && EdlsUtility.ServerExists(folderVM.WebAppUrl);
                    break;
                }
                default:
                    e.CanExecute = false;
                    break;
            }
        }
        catch (Exception exception)
        {
            if (dmfCommand is not null)
            {
                Trace.WriteWarning($"Failed to set {nameof(e.CanExecute)} on {dmfCommand.Name} command. " + exception.ToString());
            }
            else
            {
                Trace.WriteWarning($"Failed to set {nameof(e.CanExecute)} on unknown command. " + exception.ToString());
            }
            e.CanExecute = false;
        }
    }

    /// <summary>
    /// Moves nothing itself. It raises FileList.MoveToExecuted with the item as the event's source,
    /// so a handler up the element tree carries out the move. Nothing is raised or tracked when no
    /// item resolves.
    /// </summary>
    private void MoveToBinding_Executed(object sender, ExecutedRoutedEventArgs args)
    {
        if (!this.TryGetRightClickItem(out TreeItemVM? treeItemVM))
        {
            return;
        }

        var routedEventArgs = new RoutedEventArgs(FileList.MoveToExecuted, treeItemVM);
        this.RaiseEvent(routedEventArgs);
        this.TrackRightClickCommand(args);
    }

    private void MoveToBinding_CanExecute(
        object sender,
        CanExecuteRoutedEventArgs e)
    {
        try
        {
            if (!this.TryGetRightClickItem(out TreeItemVM? treeItemVM))
            {
                e.CanExecute = false;
                return;
            }

            // Items whose Parent is null cannot be moved.
            e.CanExecute = treeItemVM.Parent != null;
        }
        catch (Exception exception)
        {
            Trace.WriteError($"Can Execute for Move To... failed: {exception} ");
            e.CanExecute = false;
        }
    }

    /// <summary>
    /// Waits for context menus to close, then switches to the main thread before touching the tree
    /// or creating a window, since both are WPF objects. Only folders are shared. The sharing
    /// capabilities come from the local service, and the modal sharing window opens only when they
    /// are non-null. The finally block tracks the command on every path, including early returns
    /// and errors.
    /// </summary>
    private async void ShareBinding_Executed(object sender, ExecutedRoutedEventArgs args)
    {
        try
        {
            await OperationContextMenu.WaitForMenusToCloseAsync();

            await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();

            if (!this.TryGetRightClickItem(out TreeItemVM? treeItemVM))
            {
                return;
            }

            // Can only share folders
            if (treeItemVM is not FolderVM folderVm)
            {
                return;
            }

            var urlToSelectedItem = treeItemVM.Path;
            var currentListId = folderVm.List.ID.ToString();
            var itemId = folderVm.Folder.ItemId;
            SharingCapabilities? capabilities = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                capabilities = proxy.GetSharingCapabilitiesForSite(urlToSelectedItem, itemId, currentListId);
            });
            
            if (capabilities is not null)
            {
                var w = new SharingLinkWindow(capabilities, treeItemVM.Name, treeItemVM.WebUrl, urlToSelectedItem, itemId, currentListId);
                w.ShowDialog();
            }
        }
        catch (Exception exception)
        {
            Trace.WriteError(exception);
        }
        finally
        {
            TrackRightClickCommand(args);
        }
    }

    /// <summary>
    /// Enables sharing for any item that has a parent, not only folders; the Executed handler
    /// returns without action for other types.
    /// </summary>
    private void ShareBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
        try
        {
            if (!TryGetRightClickItem(out TreeItemVM? treeItemVM))
            {
                e.CanExecute = false;
                return;
            }

            e.CanExecute = treeItemVM?.Parent is not null;
        }
        catch (Exception exception)
        {
            Trace.WriteError($"Can Execute '{nameof(ShareBinding_CanExecute)}' failed: {exception} ");
            e.CanExecute = false;
        }
    }

    /// <summary>
    /// Switches to the main thread before reading the right-clicked item, then waits for menus to
    /// close. A folder supplies its parent list's ID and display text plus its own item ID. A list
    /// supplies its own ID and name and leaves the item ID empty. Other types return with no window
    /// and no tracking. Tracking happens only after the modal alert window closes, and any
    /// exception is traced.
    /// </summary>
    private async void AlertBinding_Executed(object sender, ExecutedRoutedEventArgs args)
    {
        try
        {
            await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
            if (!TryGetRightClickItem(out TreeItemVM? rightClickedItem))
            {
                return;
            }

            await OperationContextMenu.WaitForMenusToCloseAsync();

            if (rightClickedItem is null)
            {
                return;
            }

            // These defaults remain for values a given item type does not supply, such as itemId
            // for a list.
            var itemIdOfFolderOrList = Guid.Empty;
            var itemId = string.Empty;
            var name = string.Empty;
            switch (rightClickedItem)
            {
                case FolderVM folderVM:
                    itemIdOfFolderOrList = folderVM.List.ID;
                    name = folderVM.List.DisplayText;
                    itemId = folderVM.Folder.ItemId;
                    break;
                case ListVM listVM:
                    itemIdOfFolderOrList = listVM.ID;
                    name = listVM.Name;
                    break;
                default:
                    return;
            }

            var w = new CreateAlertWindow(rightClickedItem,
                                          itemIdOfFolderOrList,
                                          name,
                                          itemId);

            w.ShowDialog();

            this.TrackRightClickCommand(args);
        }
        catch (Exception exception)
        {
            Trace.WriteError(exception);
        }
    }

    /// <summary>
    /// Enabled whenever a right-clicked item resolves; exceptions are not caught in this handler.
    /// </summary>
    private void OpenFileInExplorerBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
        e.CanExecute =  TryGetRightClickItem(out TreeItemVM? _);
    }

    private void OpenFileInExplorerBinding_Executed(object sender, ExecutedRoutedEventArgs args)
    {
        if (!TryGetRightClickItem(out TreeItemVM? treeItemVM))
        {
            return;
        }
        
        // Opens the item's Path in File Explorer. Tracking follows only when an item resolved.
        Windows.TreeAndFiles.OpenInFileExplorer(treeItemVM.Path);

        TrackRightClickCommand(args);
    }

    private void CollapseAllBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
        e.CanExecute = TryGetRightClickItem(out TreeItemVM? _);
    }

    /// <summary>
    /// Favourites mode collapses the whole favourites tree. SharePoint mode collapses only the web
    /// application of the right-clicked item. In any other mode nothing changes, but the command is
    /// still tracked.
    /// </summary>
    private void CollapseAllBinding_Executed(object sender, ExecutedRoutedEventArgs args)
    {
        if (CurrentMode == TreeMode.Favourites)
        {
            CollapseTreeModeFavourites();
        }
        else if (CurrentMode == TreeMode.SharePoint)
        {
            CollapseTreeModeSharePoint();
        }

        TrackRightClickCommand(args);
    }

    private void CollapseTreeModeFavourites()
    {
        // An empty or absent favourites root leaves nothing to collapse.
        if (this.favTop == null ||  !this.favTop.Children.Any())
        {
            return;
        }

        foreach (var child in this.favTop.Children)
        {
            this.CollapseFavourite(child);
        }
    }

    /// <summary>
    /// Collapses an expanded branch bottom-up: children are handled before the node itself. A node
    /// that is already collapsed is not descended into, so its children keep their state. Favourite
    /// roots, shared groups and favourite groups flagged IsRootNode stay expanded, though their
    /// descendants still collapse. For example, with root R, non-root group G and folder F all
    /// expanded, F collapses, then G, and R stays open.
    /// </summary>
    private void CollapseFavourite(TreeItemVM? treeItemVM)
    {
        if (treeItemVM == null)
        {
            return;
        }

        if (!treeItemVM.IsExpanded)
        {
            return;
        }

        foreach (var child in treeItemVM.Children)
        {
            this.CollapseFavourite(child);
        }

        if (treeItemVM is FavouriteRootVM
            or SharedGroupVM
            || treeItemVM is FavouriteGroupVM { IsRootNode: true })
        {
            return;
        }

        treeItemVM.IsExpanded = false;
    }

    /// <summary>
    /// Finds the web application whose Name equals the right-clicked item's server Title, ignoring
    /// case, then selects and collapses it. Nothing happens when no item resolves or no web
    /// application matches.
    /// </summary>
    private void CollapseTreeModeSharePoint()
    {
        if (!TryGetRightClickItem(out var item))
        {
            return;
        }

        var webAppVM = serverVM.WebApps.FirstOrDefault(x => x.Name.Equals(item.Server.Title, StringComparison.OrdinalIgnoreCase));

        if (webAppVM == null)
        {
            return;
        }
        
        this.SelectTreeNode(webAppVM);
        CollapseTreeNode(webAppVM);
    }

    /// <summary>
    /// Relies on the tree's own ItemContainerGenerator, which only yields containers for top-level
    /// items that have already been generated. For any other item it returns null and nothing is
    /// selected. On success the container is selected, stored as SelectedTreeViewItem, scrolled
    /// into view and given both logical and keyboard focus.
    /// </summary>
    private void SelectTreeNode(TreeItemVM? treeItemVm)
    {
        if (this.miveRenTreeView.ItemContainerGenerator.ContainerFromItem(treeItemVm) is not TreeViewItem c)
        {
            return;
        }

        c.IsSelected = true;
        this.SelectedTreeViewItem = c;
        this.SelectedTreeViewItem.BringIntoView();
        this.SelectedTreeViewItem.Focus();
        Keyboard.Focus(this.SelectedTreeViewItem);
    }

    /// <summary>
    /// Collapses the node. If the node had children, they are all replaced with a single DummyVM,
    /// so it still shows one child afterwards. The list context cache entry for the node's path is
    /// invalidated in both cases.
    /// </summary>
    private static void CollapseTreeNode(TreeItemVM treeItemVm)
    {
        treeItemVm.IsExpanded = false;

        if (treeItemVm.Children.Any())
        {
            treeItemVm.Children.Clear();
            treeItemVm.Children.Add(new DummyVM());
        }

        ListContextCache.Invalidate(treeItemVm.Path);
    }

    /// <summary>
    /// Toggles FilterDescendents on the selected term and reruns the selection-change handling,
    /// passing the old and new flag values. The event is marked handled before the lite check, so a
    /// click on a lite term is consumed without toggling. When the selection is not a term, the
    /// event stays unhandled.
    /// </summary>
    private async void FilterDescendants_MouseUp(object sender, MouseButtonEventArgs e)
    {
        if (SelectedItem is not TermVM termVm)
        {
            return;
        }

        if (e is not null)
        {
            e.Handled = true;
        }
        
        if (termVm.IsLite)
        {
            return;
        }

        var old = termVm.FilterDescendents;

        termVm.FilterDescendents = !old;

        await HandleSelectedItemChange(termVm, new RoutedPropertyChangedEventArgs<object>(old, !old));

    }

    /// <summary>
    /// Returns true for a null item or one that does not require a license. Otherwise it checks the
    /// license for the item's Path, or for its WebAppUrl when Path is blank or whitespace. The
    /// calling thread blocks until the async check completes.
    /// </summary>
    public bool IsSelectedItemLicensed(TreeItemVM? item)
    {
        if (!(item?.RequiresLicense ?? false))
        {
            //no license required, no need to check license
            //if license is required, then check for license
            return true;
        }

        var itemPath = string.IsNullOrWhiteSpace(item.Path) ? item.WebAppUrl : item.Path;
        return AsyncUtility.RunSync(async () => await LicenseUtility.IsLicenseForLocationAsync(this, itemPath));
    }

    /// <summary>
    /// Holds the drop target during a drag. TreeView_MouseMove reads it after DoDragDrop returns
    /// and clears it after copying.
    /// </summary>
    public TreeItemVM? _target
    {
        get => target;
        set => target = value;
    }

    /// <summary>
    /// Records where a left press began, relative to the tree, as the origin for the drag
    /// thresholds. Any other button resets it to default (0,0), which the move and drag handlers
    /// treat as no press, so a right press cannot start a drag. A left press exactly at (0,0) is
    /// treated the same way.
    /// </summary>
    [ExcludeFromCodeCoverage] //This method fires upon the user action which is not part of unit testing scope
    private void treeView_MouseDown(object sender, MouseButtonEventArgs e)
    {
        if (e.ChangedButton == MouseButton.Left)
        {
            this._lastMouseDown = e.GetPosition(this.miveRenTreeView);
        }
        else
        {
            this._lastMouseDown = default;
        }
    }

    /// <summary>
    /// Starts a drag once the left button is held and the pointer has moved far enough from the
    /// recorded press. The first qualifying move captures the sender container, its header item and
    /// its parent container, all under dragStartLock. Exceptions from any of these steps are
    /// swallowed.
    /// </summary>
    [ExcludeFromCodeCoverage] //This method fires upon the user action which is not part of unit testing scope
    private void TreeView_MouseMove(object sender, MouseEventArgs e)
    {
        try
        {
            
             if (e.LeftButton == MouseButtonState.Pressed)
            {
                if (this._lastMouseDown != default)
                {

                    lock (dragStartLock)
                    {

                        Point currentPosition = e.GetPosition(this.miveRenTreeView);
                        // The threshold is 5 units on either axis. For example, a press at
                        // (100,100) and a pointer at (103,106) differ by 6 on Y, so the drag
                        // starts.
                        if ((Math.Abs(currentPosition.X - this._lastMouseDown.X) > 5.0) ||
                            (Math.Abs(currentPosition.Y - this._lastMouseDown.Y) > 5.0))
                        {
                            if (this._sourceTreeItem == null)
                            {
                                this._sourceTreeItem = sender as TreeViewItem;
                                this.draggedItem = (TreeItemVM)this._sourceTreeItem.Header;
                                this._sourcesParentTreeItem = TreeUtils.TryFindParent<TreeViewItem>(this._sourceTreeItem);
                            }

                        // A folder can be dragged with the Move effect only when its parent
                        // container's header is a favourite group or root. Every other item type
                        // always can. Anything else starts a drag with no allowed effect.
                        if (this.draggedItem != null &&
                            (this.draggedItem is not FolderVM || this._sourcesParentTreeItem.Header is FavouriteGroupVM || this._sourcesParentTreeItem.Header is FavouriteRootVM))
                        {
                            DragDropEffects finalDropEffect = DragDrop.DoDragDrop(
                                this.miveRenTreeView,
                                this.miveRenTreeView.SelectedValue,
                                DragDropEffects.Move);
                            // DoDragDrop returns only when the drop ends. An accepted Move onto a
                            // target other than the dragged item copies the item there and clears
                            // both references.
                            if ((finalDropEffect == DragDropEffects.Move) && (this._target != null))
                            {
                                // A Move drop was accepted
                                if (!this.draggedItem.Equals(this._target))
                                {
                                    CopyItem(this.draggedItem, this._target);
                                    this._target = null;
                                    this.draggedItem = null;
                                }
                            }
                        }
                        else
                        {
                            DragDrop.DoDragDrop(
                                this.miveRenTreeView,
                                this.miveRenTreeView.SelectedValue,
                                DragDropEffects.None);
                        }
                        }
                    }

                    // Set whenever a press was recorded and the left button is held, even if the
                    // pointer has not yet passed the threshold.
                    e.Handled = true;
                }

            }
        }
        catch (Exception)
        {
            // dont handle
        }
    }


    /// <summary>
    /// Ignores invalid drops, and reacts only when the pointer is more than 10 units from the
    /// original press on either axis. While the pointer stays over the same container, the hover
    /// start time is kept, and the item expands once more than one second has passed. Moving to a
    /// different container restarts the timer. The allowed effects are then set for the current
    /// target.
    /// </summary>
    [ExcludeFromCodeCoverage] //This method fires upon the user action which is not part of unit testing scope
    private void TreeView_DragOver(object sender, DragEventArgs e)
    {
        try
        {

            if (!IsValidDrop(sender, e))
            {
                return;
            }

            Point dropPosition = e.GetPosition(this.miveRenTreeView);
            if ((Math.Abs(dropPosition.X - this._lastMouseDown.X) > 10.0) ||
                (Math.Abs(dropPosition.Y - this._lastMouseDown.Y) > 10.0))
            {
                // The original source can be an element inside an item, so the enclosing
                // TreeViewItem is searched for; if none is found, the handler returns.
                TreeViewItem? item = TreeUtils.TryFindParent<TreeViewItem>((DependencyObject)e.OriginalSource);
                if (item == null)
                {
                    return;
                }

                if (item != this._lastDragDestination)
                {
                    this._lastDragDestination = item;
                    this._lastDragDestinationTime = DateTime.Now;
                }
                else
                {
                    TimeSpan elapsed = DateTime.Now.Subtract(this._lastDragDestinationTime);
                    if (elapsed.TotalSeconds > 1)
                    {
                        item.IsExpanded = true;
                    }
                }
                this.SetDragDropEffectsWhenDraggingOverTreeView(sender, e);
            }
        }
        catch (Exception exception)
        {
            Trace.WriteError(exception.ToString());
        }
    }

    /// <summary>
    /// Three outcomes. Targets that DragDropUtilities flags as invalid get its invalid-target
    /// effects. Targets the current mode supports get the tree-item effects. Everything else gets
    /// None, and the event is marked handled.
    /// </summary>
    private void SetDragDropEffectsWhenDraggingOverTreeView(object sender, DragEventArgs e)
    {
        if (DragDropUtilities.IsTreeViewItemInvalidDropTarget(sender))
        {
            DragDropUtilities.SetDragDropEffectsForInvalidTreeViewItemDropTarget(sender, e);
        }
        else if (this.DoesModeAndTreeViewItemSupportDrop(sender, e))
        {
            DragDropUtilities.SetDragDropEffectsForTreeViewItem(sender, e);
        }
        else
        {
            e.Effects = DragDropEffects.None;

            e.Handled = true;
        }
    }

    /// <summary>
    /// Decides from the mode, the target's header type and how many formats the dragged data
    /// carries. In Favourites mode, data with exactly one format may drop on a favourite group, and
    /// data with more than one format on a list or folder. In SharePoint and Recents modes, lists
    /// and folders accept any data. Every other combination returns false. The sender is cast to
    /// TreeViewItem, so it must be one.
    /// </summary>
    private bool DoesModeAndTreeViewItemSupportDrop(object sender, DragEventArgs e)
    {
        if (this.CurrentMode == TreeMode.Favourites && e.Data.GetFormats().Length == 1 &&
            ((TreeViewItem)sender).Header is FavouriteGroupVM)
        {
            return true;
        }

        if (this.CurrentMode == TreeMode.Favourites && e.Data.GetFormats().Length > 1 &&
            ((TreeViewItem)sender).Header is ListVM)
        {
            return true;
        }

        if (this.CurrentMode == TreeMode.Favourites && e.Data.GetFormats().Length > 1 &&
            ((TreeViewItem)sender).Header is FolderVM)
        {
            return true;
        }

        if (this.CurrentMode == TreeMode.SharePoint && ((TreeViewItem)sender).Header is ListVM)
        {
            return true;
        }

        if (this.CurrentMode == TreeMode.SharePoint && ((TreeViewItem)sender).Header is FolderVM)
        {
            return true;
        }

        if (this.CurrentMode == TreeMode.Recents && ((TreeViewItem)sender).Header is ListVM)
        {
            return true;
        }

        if (this.CurrentMode == TreeMode.Recents && ((TreeViewItem)sender).Header is FolderVM)
        {
            return true;
        }

        return false;
    }
}
