/*
 * Implements the command and mouse handlers of the file list control, plus the helpers that sort
 * search results with empty-valued items kept apart. Most async handlers first wait for open
 * context menus to close and switch to the main thread before showing dialogs. They catch and
 * trace exceptions, since an async void handler has no caller to rethrow to. The handlers share
 * the control's ItemData, which supplies the items, the current filter and the refresh methods,
 * and its Items.SelectedUIItems list. Handlers copy the current selection into that list before
 * operations that refresh the list, so the selection can be restored afterwards.
 */
using RallaVik.DMF.WPFExtensions.Interfaces;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Threading.Tasks;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.FileOperations;
using FileOperation = RallaVik.DMF.Types.FileOperation;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.Outlook;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.Extensibility;
using RallaVik.SharePoint.Types;
using System.Linq.Expressions;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Interaction logic for FileList.xaml
    /// </summary>
    public sealed partial class FileList : IRetriable, IDMFFileList
    {
        /// <summary>
        /// Returns the caller's empty-valued items first, followed by every item in ItemData whose
        /// value for the key parses, in ascending order. The value is parsed as an ISO 8601 date
        /// when the key is a DateTime column, and as an invariant-culture number for number or size
        /// columns. Otherwise items are ordered by their non-empty DisplayValue as strings. For
        /// example, numbers 10 and 9 sort as 9, 10, but as display strings "10" comes before "9".
        /// </summary>
        private List<FileListItem> SortSearchResultsAscending(SearchFilter currentFilter, string keyToSortOn, IEnumerable<FileListItem> sortedItemsWithNull)
        {
            List<FileListItem> returnValue;
            if (IsKeyToSortOnOfGivenType(currentFilter, keyToSortOn, "DateTime"))
            {
                // The where clause filters with TryParse so that the Parse call in orderby never
                // meets an unparseable value. Items whose field is missing drop out through the
                // null-conditional.
                var sortedItemsWithoutNull = (
                    from p in ItemData.Items.ItemsCollection
                    where RallaVik.SharePoint.Types.Utilities.DateTimeUtility.TryParseISO8601String(p.Fields[keyToSortOn]?.Value, out _)
                    orderby RallaVik.SharePoint.Types.Utilities.DateTimeUtility.ParseISO8601String(p.Fields[keyToSortOn].Value)
                    select p);

                // The empty-valued items supplied by the caller go at the top when sorting
                // ascending.
                returnValue = sortedItemsWithNull.ToList();
                returnValue.AddRange(sortedItemsWithoutNull.ToList());
            }
            else if (IsKeyToSortOnNumberOrSize(currentFilter, keyToSortOn))
            {
                var sortedItemsWithoutNull = (
                    from p in ItemData.Items.ItemsCollection
                    where double.TryParse(p.Fields[keyToSortOn]?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out _)
                    orderby double.Parse(p.Fields[keyToSortOn].Value, NumberStyles.Any, CultureInfo.InvariantCulture)
                    select p);

                returnValue = sortedItemsWithNull.ToList();
                returnValue.AddRange(sortedItemsWithoutNull.ToList());
            }
            else
            {
                var sortedItemsWithoutNull = (
                    from p in ItemData.Items.ItemsCollection
                    where (!string.IsNullOrEmpty(p.Fields[keyToSortOn]?.DisplayValue))
                    orderby p.Fields[keyToSortOn].DisplayValue
                    select p);

                returnValue = sortedItemsWithNull.ToList();
                returnValue.AddRange(sortedItemsWithoutNull.ToList());
            }

            return returnValue;
        }

        /// <summary>
        /// Mirrors the ascending sort but reverses each ordering, and appends the caller's
        /// empty-valued items at the end rather than the start. Date, number and plain-text keys
        /// are chosen by the same tests.
        /// </summary>
        private List<FileListItem> SortSearchResultsDescending(SearchFilter currentFilter, string keyToSortOn, IEnumerable<FileListItem> sortedItemsWithNull)
        {
            List<FileListItem> returnValue;
            if (IsKeyToSortOnOfGivenType(currentFilter, keyToSortOn, "DateTime"))
            {
                returnValue = (
                    from p in ItemData.Items.ItemsCollection
                    where RallaVik.SharePoint.Types.Utilities.DateTimeUtility.TryParseISO8601String(p.Fields[keyToSortOn]?.Value, out _)
                    orderby RallaVik.SharePoint.Types.Utilities.DateTimeUtility.ParseISO8601String(p.Fields[keyToSortOn].Value)
                    descending
                    select p).ToList();
                // Empty-valued items are appended after the parsed ones, so they sit at the bottom
                // in descending order.
                returnValue.AddRange(sortedItemsWithNull.ToList());
            }
            else if (IsKeyToSortOnNumberOrSize(currentFilter, keyToSortOn))
            {
                returnValue = (from p in ItemData.Items.ItemsCollection
                               where double.TryParse(p.Fields[keyToSortOn]?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out _)
                               orderby double.Parse(p.Fields[keyToSortOn].Value, NumberStyles.Any, CultureInfo.InvariantCulture)
                               descending
                               select p).ToList();
                returnValue.AddRange(sortedItemsWithNull.ToList());
            }
            else
            {
                returnValue = (from p in ItemData.Items.ItemsCollection
                               where (!string.IsNullOrEmpty(p.Fields[keyToSortOn]?.DisplayValue))
                               orderby p.Fields[keyToSortOn].DisplayValue
                               descending
                               select p).ToList();
                returnValue.AddRange(sortedItemsWithNull.ToList());
            }

            return returnValue;
        }

        private void FilesListView_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Focusing the list before the right-click is handled lets the context menu's commands
            // route to this control.
            FilesListView.Focus();

            // Raises the MouseAction routed event with the control itself as the event's source,
            // so parent elements can react to the menu opening.
            RoutedEventArgs menuOpenEvent = new RoutedEventArgs(MouseAction, this);
            RaiseEvent(menuOpenEvent);
        }
        
        /// <summary>
        /// AuditBinding_Executed
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        private async void AuditBinding_Executed(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                // Waiting for context menus to close first keeps the modal audit window from
                // opening while a menu is still shown.
                await OperationContextMenu.WaitForMenusToCloseAsync();
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                if (this.SelectedItems.Count <= 0)
                {
                    return;
                }
                // Only the first selected item is audited, even when several are selected.
                FileListItem item = this.SelectedItems[0];
                if (item == null)
                {
                    return;
                }
                // The server entry is looked up in the current server collection using the item's
                // web application URL.
                AuditDetailsWindow auditDetailsWindow = new AuditDetailsWindow(item.FullFilePath, DMFUtilities.ServerCollection.Current[item.WebAppURL]);
                auditDetailsWindow.ShowDialog();
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
            }
        }
        private void moveNextBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            // Paging while a load is already running is ignored, so two page requests are never
            // started at once.
            if (this.FileDataIsBusy)
            {
                return;
            }

            // The spinner is shown before MoveNext, which starts loading the next page.
            this.ShowProgressSpinner();
            this.ItemData.MoveNext();
        }

        private void movePrevious_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            if (this.FileDataIsBusy)
            {
                return;
            }

            // The spinner is shown before MovePrevious, which starts loading the previous page.
            this.ShowProgressSpinner();
            this.ItemData.MovePrevious();
        }

        private async void OpenBinding_Executed(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                await OperationContextMenu.WaitForMenusToCloseAsync();
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                // The handler acts only when the command was raised on a FileList; the selection
                // is read from that control's list view.
                if (!(sender is FileList fileListControl))
                {
                    return;
                }

                List<FileListItem> selectedItemList = fileListControl.FilesListView.SelectedItems.OfType<FileListItem>().ToList();

                //Only for the items like folder file we need to just open first and 
                //it not has any click operations
                object firstItem = FilesListView.SelectedItems[0];

                // The type of the first selected item alone decides the action: a folder, a
                // folder-like file or a search hit for a folder is navigated into, and the rest of
                // the selection is not opened.
                if (firstItem is SPFolderItem folderItem)
                {
                    OpenFolder(sender, folderItem);
                    return;
                }

                if (firstItem is SPFileItem fileItem)
                {
                    // Document sets are opened like folders rather than as files.
                    if (fileItem.IsFolder || fileItem.IsDocSet)
                    {
                        OpenFolder(sender, fileItem);
                        return;
                    }
                }
                else if (firstItem is SPSearchResultItem searchItem)
                {
                    // searched item can be file or folder.
                    if (!string.IsNullOrEmpty(searchItem.ContentTypeId) && searchItem.ContentTypeId.ToUpperInvariant().StartsWith("0X0120"))
                    {
                        // LEGACY folder content type always starts with 0X0120
                        openLocationBinding_Executed(sender, null);
                        // Opening the location of a folder search hit takes the place of opening
                        // the item itself.
                        return;
                    }
                }

                // The whole selection list becomes the event's source, so handlers of FilesOpen
                // get every selected item and not just the first.
                RoutedEventArgs filesOpenEvent = new RoutedEventArgs(FilesOpen, selectedItemList);
                RaiseEvent(filesOpenEvent);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
            }
        }

        private async void OpenWithBinding_Executed(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                await OperationContextMenu.WaitForMenusToCloseAsync();
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                // "Open with" applies to exactly one item; none or several selected items end the
                // handler quietly.
                if (this.SelectedItems.Count != 1)
                {
                    return;
                }

                FileListItem item = this.SelectedItems.First();
                string fileUrl = item.FullFilePath;

                // Get shortcut URL if IsLink
                if (item is SPFileItem linkItem)
                {
                    // Every SPFileItem goes through GetLinkItemShortcutUrl, which supplies the URL
                    // used in place of the item's own path.
                    fileUrl = linkItem.GetLinkItemShortcutUrl();
                }

                // Get UNC and check availability
                string unc = DMFUtilities.FileUtils.GetUNCFromHTTPPath(fileUrl);
                // An HTTP path that cannot be mapped to a UNC path cannot be handed to the Windows
                // shell, so the handler stops.
                if (string.IsNullOrEmpty(unc))
                {
                    return; //item not valid for open with
                }

                //set session on DMF Service
                ServiceClient.LocalServiceAsync.RunOnChannel(proxy => proxy.SetAuthCookiesForShell(fileUrl));

                // A missing UNC file only logs a warning; the Open With dialog is still launched.
                if (!File.Exists(unc))
                {
                    DMFUtilities.Trace.WriteWarning($"Couldn't determine whether '{unc}' exists. Open With might not succeed.");
                }

                //launch Windows 'Open With' UI
                Process.Start("rundll32.exe", $"shell32.dll,OpenAs_RunDLL {unc}");
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
            }
        }

        private async void PropertiesBinding_Executed(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                // Marking the command handled and closing the item menu first stops the command
                // from routing further and removes the menu before property dialogs appear.
                args.Handled = true;
                FileItemMenu.IsOpen = false;
                await OperationContextMenu.WaitForMenusToCloseAsync();
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                // Only selected items of type SPFileItem get a properties dialog; other item types
                // in the selection are skipped.
                var selections = this.GetSelectedItemsOfType<SPFileItem>();
                await ShowPropertiesForItemsAsync(selections);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
            }
        }

        /// <summary>
        /// Shows the properties for multiple items. Selected items are retained, and if there were
        /// any updated items, then the latest properties are refreshed after all property dialogs are closed.
        /// If multiple dialogs are open, properties ideally need to be refreshed for each item.
        /// Due to performance and usability considerations with refreshing properties
        /// for multiple items, just refresh all properties manually after all property dialogs have closed.
        /// If only one item is selected, only refresh that one.
        /// </summary>
        private async Task ShowPropertiesForItemsAsync(IList<SPFileItem> items)
        {
            try
            {
                // Collects the IDs of items whose dialog returned OK. Only IDs that parse as a
                // non-empty Guid are kept, because the targeted refresh below works by ID.
                var itemsToUpdate = new List<Guid>();
                var okResultCheck = DialogResultType.Ok.ToString();

                //since there may be multiple property dialogs open at the same time,
                //the resulting changes to items would need to be tracked so each of them can be updated.
                //show document properties one at a time.
                foreach (var currentItem in items)
                {
                    // Dialogs are awaited one after another, so only one properties dialog is open
                    // at a time. For example, results OK, Cancel and OK with valid IDs leave two
                    // IDs to refresh.
                    var result = await ShowPropertiesForItemAsync(currentItem);
                    if (okResultCheck.Equals(result, StringComparison.OrdinalIgnoreCase) &&
                        Guid.TryParse(currentItem.UniqueID, out Guid id) &&
                        id != Guid.Empty)
                    {
                        itemsToUpdate.Add(id);
                    }
                }

                

                // When no dialog returned OK with a usable ID, nothing changed that needs
                // reloading, so no refresh runs.
                if (!itemsToUpdate.Any())
                {
                    return;
                }

                // With a collapsed group-by, single rows cannot be refreshed in place, so the
                // grouping is flagged and the whole list reloads without cache. Otherwise only the
                // changed IDs are refreshed, keeping existing items and the more-count.
                if (GroupBy.IsGroupByCollapsed(ItemData?.Items?.GroupBy))
                {
                    ItemData.Items.GroupBy.NeedsRefresh = true;
                    ItemData.RefreshFiles(FileOperation.RefreshWithoutCache);

                }
                else
                {
                    this.RefreshFiles(itemsToUpdate, addTrailingSlashForChildrenItems: false, clearItems: false, updateMoreCount: false);
                }
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
            }
        }

        /// <summary>
        /// Shows the document properties for a single item.
        /// Returns values that map to those in <see cref="RallaVik.DMF.FileOperations.DialogResultType"/>
        /// </summary>
        /// <param name="item"></param>
        private async Task<string> ShowPropertiesForItemAsync(SPFileItem item)
        {
            try
            {
                // The URL is read before and after the dialog, because editing properties such as
                // the name can change the item's path.
                var oldUrl = item.FullFilePath;
                var result = await item.ShowPropertiesAsync();
                var newUrl = item.FullFilePath;
                if (!result.Equals(DialogResultType.Ok.ToString(), StringComparison.OrdinalIgnoreCase))
                {
                    return result;
                }

                // The comparison is ordinal, so a change in letter case alone counts as a URL
                // change.
                if (oldUrl.Equals(newUrl, StringComparison.Ordinal))
                {
                    return result;
                }

                // Only folders raise the URL-change event, so listeners can follow a renamed
                // folder.
                if (item is SPFolderItem)
                {
                    this.InvokeFolderUrlChangeEvent(oldUrl, newUrl);
                }

                return result;
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
                // On failure the string for WinForms Cancel is returned. Callers compare against
                // OK, so a failed dialog is treated as not confirmed and the item is not
                // refreshed.
                return System.Windows.Forms.DialogResult.Cancel.ToString();
            }
        }

        private async void HistoryBinding_Executed(object sender, ExecutedRoutedEventArgs args)
        {            
            try
            {                
                // The selection is captured before PersistSelectedItems runs, and that captured
                // list is handed to the history window.
                var selectionsToReopen = this.SelectedItems;
                PersistSelectedItems();
                await OpenVersionHistoryWindowAsync(selectionsToReopen);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
            }
        }

        private async Task OpenVersionHistoryWindowAsync(List<FileListItem> items)
        {
            // Both flags default to false and stay false when no list details can be read.
            bool checkout = false;
            bool minor = false;
            // For ordinary list data, the checkout and minor-version settings are read straight
            // from the loaded list.
            if (ItemData.Items.List != null && !(ItemData is RecentFilesData) && !(ItemData is SearchResultsData))
            {
                checkout = ItemData.Items.List.RequireCheckout;
                minor = ItemData.Items.List.EnableMinorVersion;
            }
            else if ((ItemData is RecentFilesData) || (ItemData is SearchResultsData))
            {
                // Recent-files and search data have no loaded list, so the list details are
                // fetched from the service using the item's container path. Both item types are
                // cast to SlimListItem here.
                try
                {
                    var client = new DMFServiceClient((items[0] as SlimListItem).ActualItem.ContainerPath, DMFUtilities.ServerCollection.Current[(items[0] as SlimListItem).WebAppURL]);
                    var listDetails = client.GetListDetailsFromURL((SelectedItems[0] as SlimListItem).ActualItem.ContainerPath, true);

                    // Each attribute is read only when present on the first child node, and its
                    // text is converted to a bool.
                    if (listDetails.FirstChild.Attributes.GetNamedItem("requirecheckout") != null)
                    {
                        checkout = Convert.ToBoolean(listDetails.FirstChild.Attributes.GetNamedItem("requirecheckout").Value);
                    }
                    if (listDetails.FirstChild.Attributes.GetNamedItem("enableminorversions") != null)
                    {
                        minor = Convert.ToBoolean(listDetails.FirstChild.Attributes.GetNamedItem("enableminorversions").Value);
                    }
                }
                catch (Exception ex)
                {
                    // A failed lookup is traced, and the window still opens with whatever flags
                    // were set.
                    DMFUtilities.Trace.WriteError("historyBinding_Executed" + ex.ToString());
                }
            }

            // The history window is modal and shows only the first of the given items.
            WPFExtensions.Windows.Dialogs.VersionHistoryWindow historyWin = new WPFExtensions.Windows.Dialogs.VersionHistoryWindow(items[0], checkout, minor);
            historyWin.ShowDialog();

            // A version change in the dialog triggers a refresh without clearing the cache. The
            // selection is saved first so the refresh does not lose it.
            if (historyWin.HasChanged)
            {
                //Any item change will clear multi-select. To preserve the selection, persist it first.
                PersistSelectedItems();
                ItemData.RefreshFiles(FileOperation.RefreshOnly);
            }

            // A version chosen for opening is opened only after the modal dialog has returned. The
            // window and the Office dialog are then closed.
            if (historyWin.PendingOpen)
            {
                await historyWin.OpenVersion();
                historyWin.Close();
                this.CloseOfficeDialog();
            }
        }

        private void PersistSelectedItems(List<FileListItem> items)
        {
            // A null or empty list leaves the previously saved selection in place, so an empty
            // selection never erases it.
            if (items != null && items.Count > 0)
            {
                // Clear empties the currently stored list object before the new list replaces it.
                ItemData.Items.SelectedUIItems.Clear();
                ItemData.Items.SelectedUIItems = items.Cast<FileListItem>().Select(o => o).ToList();
            }
        }

        private void PersistSelectedItems()
        {
            // Cast throws if the list view holds an item that is not a FileListItem.
            var selectedItems = FilesListView.SelectedItems.Cast<FileListItem>().ToList();
            PersistSelectedItems(selectedItems);
        }

        private void RefreshBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            // Without data there is nothing to refresh; the command is left unhandled.
            if (this.ItemData == null)
            {
                DMFUtilities.Trace.WriteError("ItemData is null, cannot refresh current ItemData.");
                return;
            }

            if (this.ItemData.CurrentItemFilter is SPListFilter listFilter)
            {
                // A list filter's page size is reset to the configured row count, so a refresh
                // reloads a fresh first page of the usual size.
                listFilter.PageSize = DMFUtilities.DMFSettings.Current.FileListReturnRows.Value;
            }

            this.ShowProgressSpinner();

            //Some data items have different handling of refresh.
            if (this.ItemData.CurrentItemFilter is RecentFilesItemFilter)
            {                
                // For recent files with a selection, only the selected items are reloaded without
                // cache; otherwise the whole recent list is.
                if (this.SelectedItems != null && this.SelectedItems.Count > 0)
                {
                    this.ItemData.RefreshFilesWithoutCache(this.SelectedItems, updateMoreCount: false);
                }
                else
                {
                    this.ItemData.RefreshFilesWithoutCache();
                }
            }
            else
            {

                // A collapsed grouping is flagged so its groups are rebuilt by the full uncached
                // refresh.
                if (GroupBy.IsGroupByCollapsed(this.ItemData.Items?.GroupBy))
                {
                    this.ItemData.Items.GroupBy.NeedsRefresh = true;
                }

                this.ItemData.RefreshFilesWithoutCache();
            }

            // The command is marked handled only after a refresh was started.
            e.Handled = true;
        }


        private void printBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            // The user is asked to confirm when the selection includes checked-out items;
            // declining cancels printing.
            if (!CheckedOutFileHelper.PromptConfirmCheckedOutItems("Confirm Print", this.SelectedItems))
            {
                return;
            }

            // PrintAsync is started without being awaited, so the handler returns while printing
            // goes on.
            PrintItems.PrintAsync(this.SelectedItems);
        }

        private void OpenFileVersion_Clicked(object sender, RoutedEventArgs e)
        {
            bool closeOfficeDialog = false;
            FileListItem selectedItem = null;

            try
            {
                // Only the first selected item is used; with no selection the handler does
                // nothing.
                FileListItem item = this.SelectedItems?.FirstOrDefault();
                if (null == item)
                {
                    return;
                }

                selectedItem = item;

                if (!(e.OriginalSource is MenuItem menuClicked))
                {
                    return;
                }

                // Opening versions from the menu requires the ShowOpenVersionsOnMenu setting to be
                // true; a missing setting converts to false and stops here.
                if (!Convert.ToBoolean(DMFUtilities.DMFSettings.Current.ShowOpenVersionsOnMenu?.Value))
                {
                    return;
                }

                // The version label is the first space-separated word of the clicked menu header,
                // so a header "3.0 something" gives the key "3.0".
                string versionLabel = menuClicked.Header.ToString().Split(' ')[0].Trim();
                var version = selectedItem.VersionHistoryURL[versionLabel];
                var latestVersion = selectedItem.VersionHistoryURL.Values.FirstOrDefault(v => v.IsLatestVersion);

                // The latest version is opened as the normal file. An older version is opened
                // alongside the latest version's URI and its label.
                if (version.IsLatestVersion)
                {
                    DMFUtilities.FileHelper.OpenFile(selectedItem.SitePath, version.Uri.ToString());
                }
                else
                {
                    DMFUtilities.FileHelper.OpenFileVersion(selectedItem.SitePath, latestVersion.Uri.ToString(), version.Uri.ToString(), versionLabel);
                }

                // The flag is set only after an open call returned without an exception, so the
                // finally block closes the Office dialog only on success.
                closeOfficeDialog = true;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(string.Format("Error opening document version for item \"{0}\" {1}", selectedItem?.FullFilePath, ex));
            }
            finally
            {
                if (closeOfficeDialog)
                {
                    this.CloseOfficeDialog();
                }
            }
        }

        private async void openVersionBinding_Executed(object sender, ExecutedRoutedEventArgs args)
        {
            var selectedItems = this.SelectedItems;
            // This command opens the history window only when the setting exists and is false,
            // meaning versions are not listed on the menu itself. A missing setting does nothing.
            if (DMFUtilities.DMFSettings.Current.ShowOpenVersionsOnMenu != null && !Convert.ToBoolean(DMFUtilities.DMFSettings.Current.ShowOpenVersionsOnMenu.Value))
            {
                await OpenVersionHistoryWindowAsync(selectedItems);
            }
        }

        /// <summary>
        /// ManagePermBinding_Executed
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        private async void ManagePermBinding_Executed(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                await OperationContextMenu.WaitForMenusToCloseAsync();
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                bool refreshData = false;
                // The selection is copied before it is persisted, so the loop works on a stable
                // list.
                List<FileListItem> items = this.SelectedItems.ToList();
                PersistSelectedItems();
                foreach (FileListItem item in items)
                {
                    // ManagePermissions is called first so that every item's dialog still runs
                    // after an earlier one reported a change. Putting refreshData first would
                    // short-circuit the later calls.
                    refreshData = (item.ManagePermissions() || refreshData);
                }

                // One uncached refresh covers all items, and runs only if at least one permission
                // dialog reported a change.
                if (refreshData)
                {
                    this.ItemData.RefreshFiles(FileOperation.RefreshWithoutCache);
                }
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
            }
        }
        /// <summary>
        /// downloadBinding_Executed
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        private async void downloadBinding_Executed(object sender, ExecutedRoutedEventArgs args)
        {
            // Selections larger than the bulk-file limit end the download before any folder is
            // chosen.
            if (DMFUtilities.FileUtils.IsMaximumBulkFileCountExceeded(((FileList)sender).FilesListView.SelectedItems.Count))
            {
                return;
            }

            string folderName = string.Empty;
            using System.Windows.Forms.FolderBrowserDialog folderChooser = new();
            folderChooser.Description = DMFUtilities.DMFLanguageCentre._SelectTheFolderToDownloadTo();
            // The dialog starts in the last download folder, and a confirmed choice is saved as
            // the new last folder.
            folderChooser.SelectedPath = DMFUtilities.DMFRegistryInterface.GetLastDownloadLocation();
            if (folderChooser.ShowDialog().Equals(System.Windows.Forms.DialogResult.OK))
            {
                folderName = folderChooser.SelectedPath;
                DMFUtilities.DMFRegistryInterface.SetLastDownloadLocation(folderName);
            }
            else
            {
                folderName = string.Empty;
            }

            folderChooser.Dispose();
            List<FileListItem> selectedItemList = new();
            // Null entries in the list view selection are dropped from the download list.
            foreach (FileListItem item in ((FileList)sender).FilesListView.SelectedItems)
            {
                if (null != item)
                {
                    selectedItemList.Add(item);
                }
            }

            if (!string.IsNullOrWhiteSpace(folderName))
            {
                System.Windows.Forms.DialogResult overWrite;
                FileListItem item = null;

                //Listing all the items which might cause overwrite 
                // Even though the system checks for duplicates internally
                //we should show a single prompt
                //Overall overwrite means only to overwrite the checked 
                //out document

                List<FileListItem> alreadyExistingList = new();

                // Conflicts are found by checking whether each item's link-aware file name already
                // exists in the chosen folder.
                foreach (FileListItem i in selectedItemList)
                {
                    item = i;
                    string outputFileName = item.GetLinkItemFilename();

                    if (File.Exists(Path.Combine(folderName, outputFileName)))
                    {
                        alreadyExistingList.Add(item as FileListItem);
                    }
                }

                // One prompt covers all conflicts, with different wording for several conflicts or
                // exactly one. With no conflicts, the result defaults to Yes without asking.
                if (alreadyExistingList.Count > 1)
                {
                    overWrite = System.Windows.Forms.MessageBox.Show(DMFUtilities.DMFLanguageCentre._SimpleOverWriteMulti(), Application.Current.Resources["_DMF_BrandNameLong"].ToString(), System.Windows.Forms.MessageBoxButtons.YesNo);
                }
                else if (alreadyExistingList.Count == 1)
                {
                    overWrite = System.Windows.Forms.MessageBox.Show(DMFUtilities.DMFLanguageCentre._SimpleOverWriteSingle(), Application.Current.Resources["_DMF_BrandNameLong"].ToString(), System.Windows.Forms.MessageBoxButtons.YesNo);
                }
                else
                {
                    overWrite = System.Windows.Forms.DialogResult.Yes;
                }

                // A fresh download ID is created for each run of the command; the per-item path
                // below passes it along as a Guid.
                DownloadId = Guid.NewGuid().ToString();
                if (overWrite == System.Windows.Forms.DialogResult.Yes)
                {
                    // On Yes, or with no conflicts, all items go to the list downloader in one
                    // batch sized to the item count.
                    ListFileDownloader downloader = new(selectedItemList.Count, false);
                    await downloader.Download(selectedItemList, folderName);
                }
                else
                {
                    //Removing overwrite prone files from the list
                    foreach (FileListItem i in alreadyExistingList)
                    {
                        // On No, the conflicting items are removed. For example, 5 selected with 2
                        // already present leaves 3 to download one at a time.
                        selectedItemList.Remove(i);
                    }

                    //Downloading individually only non-conflict files 
                    //with us avoiding overwrite prompt
                    foreach (FileListItem i in selectedItemList)
                    {
                        item = i;

                        await item.Download(System.IO.Path.Combine(folderName, item.FileName), new Guid(DownloadId));
                    }
                }
            }

            // The selection is persisted even when no folder was chosen and nothing was
            // downloaded.
            PersistSelectedItems();
        }
    }
}
