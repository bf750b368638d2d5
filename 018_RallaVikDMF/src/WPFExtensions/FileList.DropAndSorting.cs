/*
 * Handles drops of items dragged from elsewhere in DMF onto the file list, prepares list uploaders
 * for dropped files, rebuilds selection-dependent menus after a short debounce, and turns
 * column-header clicks into sort requests. A DMF drop resolves source and destination containers
 * through DMFServiceClient, fetches the source list items as XML, parses them into
 * miveRenListItems, hands them to FileCopyMover and warns about any that did not come back.
 * Selection changes restart a 50 ms DispatcherTimer, so HandleSelectedItemChange runs once per
 * burst of changes. Sorting takes sortLock, clears CanSort, updates SortAscending and OrderBy on
 * ItemData.CurrentItemFilter and asks ItemData to refresh.
 */
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Utilities;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.Interfaces;
using RallaVik.DMF.WPFExtensions.Search;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.DMF.WPFExtensions.Workers;
using RallaVik.SharePoint.Types;
using miveRenFolder = RallaVik.SharePoint.Types.miveRenFolder;
using rallavik.office.utilities;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Threading;
using System.Xml;
using Binding = System.Windows.Data.Binding;
using KeyEventArgs = System.Windows.Input.KeyEventArgs;
using RallaVik.DMF.SharePointArtifacts;
using System.Windows.Automation.Peers;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Interaction logic for FileList.xaml
    /// </summary>
    public sealed partial class FileList : UserControl, IRetriable
    {
        /// <summary>
        /// Returns `true` if file is being dropped into the Teams Shared Library root and
        /// DMF is configured to block saving to the Teams Shared Library root.
        /// </summary>
        private async Task<bool> BlockTeamsSharedLibraryRootSave(SPFileItem droppedOnItem)
        {
            // The folder check runs first, so a drop onto a folder is never blocked and never
            // reaches the settings check or the service call.
            if (droppedOnItem != null && droppedOnItem.IsFolder) return false; // dragged into a folder so don't block
            // If we reach this point the file is being dragged into the current location, so this is the target
            if (!(ItemData?.CurrentItemFilter is SPListFilter filter)) //Do nothing if not SharePoint list (NOTE: stale cache item eg. from pin folder re-org may not be SPListFilter)
            {
                // A current filter that is not an SPListFilter blocks the save (returns true)
                // rather than letting it through, because there is no list location to check.
                DMFUtilities.Trace.WriteInformation("ItemData.CurrentItemFilter is not of type SPListFilter. Cannot save to location.");
                return true;
            }

            // With the setting off the method returns false without contacting the local service.
            if (!DMFUtilities.DMFSettings.Current.PreventSavingToTeamsSharedLibraryRoot.Value)
            {
                DMFUtilities.Trace.WriteInformation($"PreventSavingToTeamsSharedLibraryRoot=False");
                return false; // Configuration setting false = don't block
            }

            // The flag starts false and is set only inside the channel callback. The local service
            // decides from the filter's web URL, list URL, list ID and location.
            bool isTeamsSharedLibraryRoot = false;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy =>
            {
                isTeamsSharedLibraryRoot = await proxy.IsLocationTeamsSharedLibraryRoot(filter.WebUrl, filter.ListUrl, filter.ListId, filter.LocationUriString);
            });
            return isTeamsSharedLibraryRoot; // Targeting the Teams Shared Library root - block!
        }

        private async Task HandleFileDropFromDmfAsync(UIBackgroundWorker backgroundWorker, IDataObject droppedDataObject, SPFileItem dropLocation)
        {
            try
            {
                // The remaining steps read ItemData and keyboard state, so they run on the main
                // thread.
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();

                // Without a SharePoint list as the current location the drop is ignored silently;
                // nothing is copied or moved.
                if (!(ItemData?.CurrentItemFilter is SPListFilter destinationFilter)) return;

                // A paste follows the drop effect Copy or Cut put on the clipboard; otherwise the Ctrl
                // state is read when the drop is handled: Ctrl held means copy, otherwise move.
                var moveMode = FileCopyMover.GetMoveMode(droppedDataObject.GetData("Preferred DropEffect")) ?? GetMoveMode();
                // An empty drag payload returns without a message. The emptiness check is repeated
                // after filtering so the two cases can be told apart in the trace.
                var sourceFileItems = DragDropUtilities.GetListViewItemsFromDataObject(droppedDataObject);
                if (!sourceFileItems.Any())
                {
                    return;
                }

                // Items with an empty FullFilePath are dropped because each path becomes a
                // dictionary key sent to the service. For example, three dragged items with one
                // empty path leave two to process.
                sourceFileItems = sourceFileItems.Where(i => !string.IsNullOrEmpty(i.FullFilePath)).ToList();
                if (!sourceFileItems.Any())
                {
                    DMFUtilities.Trace.WriteWarning(
                        $"HandleFileDropFromDmfAsync: all dragged items have empty FullFilePath — " +
                        $"ActualItem may not have resolved before drag started.");
                    return;
                }

                // The whole batch is treated as coming from the first item's container, site, list
                // and web application.
                var firstItem = sourceFileItems[0];
                var sourceFolder = firstItem.ContainerPath;
                var sourceSitePath = firstItem.SitePath;
                var sourceListId = firstItem.ListID;

                // The server is looked up by web application URL in the shared server collection.
                // Source and destination may resolve to different servers.
                var sourceServer = DMFUtilities.ServerCollection.Current[firstItem.WebAppURL];

                var source = new DMFServiceClient(sourceFolder, sourceServer);

                // List details are resolved from the folder path and wrapped with the site path
                // into the container FileCopyMover expects.
                var sourceListDetails = source.GetListDetailsFromFileName(sourceFolder);

                var sourceContainer = new miveRenFolder(sourceListDetails, sourceFolder, sourceSitePath);

                // A drop onto an item with a path targets that path; otherwise the current
                // filter's location is the target.
                var destinationFolder = !string.IsNullOrEmpty(dropLocation?.FullFilePath) ? dropLocation?.FullFilePath : destinationFilter.LocationUriString;

                var destinationServer = DMFUtilities.ServerCollection.Current[destinationFilter.WebAppUrl];

                var destination = new DMFServiceClient(destinationFolder, destinationServer);

                var destinationDetails = destination.GetListDetailsFromFileName(destinationFolder);
                // ListUrl is taken from the current filter and set on the destination container in
                // addition to the resolved list details.
                var destinationContainer = new miveRenFolder(destinationDetails, destinationFolder, destinationFilter.WebUrl) { ListUrl = destinationFilter.ListUrl };

                var mover = new FileCopyMover(sourceContainer, destinationContainer, backgroundWorker, sourceServer, destinationServer);
                // Completion is reported through this event, so the handler is subscribed before
                // any move starts.
                mover.CopyMoveCompleted += FileCopyMover_CopyMoveCompleted;

                // If this assignment throws, the outer catch traces the exception and shows the
                // generic error box, and nothing is moved.
                mover.MoveMode = moveMode; // Setting this could throw an Invalid operation if you are dragging a folder as you can't move those up and outside the list

                // Keys are full paths and values are unique IDs. Dictionary.Add throws on a
                // repeated path, which also ends in the outer catch.
                var sourceFilenames = new Dictionary<string, string>();

                foreach (var item in sourceFileItems)
                {
                    sourceFilenames.Add(item.FullFilePath, item.UniqueID);
                }

                // The service returns an XML node whose children describe the requested list
                // items. Only the children that parse are moved.
                var xmlNode = source.GetListItemsFromPath(sourceSitePath, sourceFilenames, sourceListId);
                var mvlistItems = GetMvListItems(xmlNode);

                // MoveAsync is skipped when nothing parsed, but the count check below still runs
                // and reports every file.
                if (mvlistItems.Any())
                {
                    await mover.MoveAsync(mvlistItems);
                }

                // Only the counts are compared here; ShowCopyMoveWarning works out which names are
                // missing. For example, three paths sent and two items parsed shows the warning.
                if (mvlistItems.Count != sourceFilenames.Count)
                {
                    ShowCopyMoveWarning(sourceFilenames.Keys.ToList(), mvlistItems);
                }
            }
            catch (Exception exception)
            {
                // Any failure, from lookup to move, is traced and reported with the parameterless
                // error box.
                DMFUtilities.Trace.WriteError(exception);
                DMFUtilities.DMFMessageBox.ShowError();
            }
        }

        /// <summary>
        /// Used when the data object carries no preferred drop effect. Either Ctrl key held at the
        /// moment of the call selects copy; otherwise the mode is move.
        /// </summary>
        private static FileCopyMover.MoveModeEnum GetMoveMode()
        {
            var move = FileCopyMover.MoveModeEnum.move;
            if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
            {
                move = FileCopyMover.MoveModeEnum.copy;
            }

            return move;
        }

        /// <summary>
        /// A null node, null children or no children give an empty list. Children that fail to
        /// parse come back as null and are skipped, so the result can be shorter than the request,
        /// which triggers the copy/move warning.
        /// </summary>
        private List<miveRenListItem> GetMvListItems(XmlNode node)
        {
            var items = new List<miveRenListItem>();

            if (node?.ChildNodes == null) { return items; }
            if (node.ChildNodes.Count <= 0) { return items; }

            foreach (XmlNode childNode in node)
            {
                var listItem = CreateMiveRenListItemFromXml(childNode);

                if (listItem != null)
                {
                    items.Add(listItem);
                }
            }

            return items;
        }
        /// <summary>
        /// Parse errors are traced and turned into null so that one bad child does not stop the
        /// rest of the batch.
        /// </summary>
        private miveRenListItem CreateMiveRenListItemFromXml(XmlNode node)
        {
            try
            {
                // Children whose root element is SPFileItem go through DataContractSerializer. Any
                // other shape is handed to miveRenListItem.CreateFromXML.
                if (node.OuterXml.StartsWith("<SPFileItem"))
                {
                    return CreateMiveRenListItemFromSPFileItemXml(node.OuterXml);
                }
                else
                {
                    return miveRenListItem.CreateFromXML(node);
                }
            }
            catch (Exception exception)
            {
                DMFUtilities.Trace.WriteError(exception);
                return null;
            }
        }
        private miveRenListItem CreateMiveRenListItemFromSPFileItemXml(string xml)
        {
            // miveRenLiteList is registered as a known type so payloads that carry it can be read. A
            // new serializer is built for every item.
            var _serializer = new DataContractSerializer(typeof(SPFileItem), new List<Type> { typeof(miveRenLiteList) });

            // The XML string is read back into an SPFileItem and converted with ToMiveRenListItem.
            // Exceptions propagate to CreateMiveRenListItemFromXml, which traces them.
            using (var xmlReader = XmlReader.Create(new StringReader(xml)))
            {
                var item = (SPFileItem)_serializer.ReadObject(xmlReader);
                return item.ToMiveRenListItem();
            }
        }

        /// <summary>
        /// For each source URL the leaf name is compared, ignoring case, with FileLeafRef of the
        /// discovered items. Items with a blank FileName never count as a match. For example,
        /// sources ending in a.docx and b.docx against one item with FileLeafRef "A.DOCX" list only
        /// b.docx.
        /// </summary>
        private void ShowCopyMoveWarning(IList<string> sourceFileUrls, IList<miveRenListItem> discoveredItems)
        {
            IList<string> notCopiedFileNames = new List<string>();

            foreach (var sourceFileUrl in sourceFileUrls)
            {
                var fileName = DMFUtilities.UrlUtility.GetLeafName(sourceFileUrl);

                var fileWasCopied = discoveredItems.Any(i =>
                {
                    return !string.IsNullOrWhiteSpace(i?.FileName) && i.FileLeafRef.Equals(fileName, StringComparison.OrdinalIgnoreCase);
                });

                if (!fileWasCopied)
                {
                    notCopiedFileNames.Add(fileName);
                }
            }

            // The missing names, each on its own line after a leading newline, fill the
            // placeholder of the localized resource string.
            DMFUtilities.DMFMessageBox.ShowError(
                string.Format(Application.Current.Resources["_DMF_CouldNotMoveOrCopyFiles"].ToString(),
                Environment.NewLine + string.Join(Environment.NewLine, notCopiedFileNames)));
        }

        // this was refactored so that we don't always wait on the connection to sharepoint
        private async Task<ListFileUploader> GetAndInitializeListFileUploaderAsync(SPFileItem currentDropLocation, bool initialize)
        {
            // When no list is loaded there is nothing to upload into, and callers receive null.
            if (ItemData.Items.List == null) return null;
            // Local-file cleanup and the completion handler are attached before any
            // initialization, so both apply to the uninitialized and the initialized uploader
            // alike.
            var listUploader = GetListFileUploader(currentDropLocation);
            // so we don't have a copy of the file in the temp folder in case this task crashes        
            listUploader.DeleteLocalFilesOnComplete();
            listUploader.uploadCompleted += ListUploader_UploadCompleted;

            // An uploader returned here has not been through InitializeAsync and its List has not
            // been checked; that is left to the caller.
            if (!initialize) { return listUploader; }

            await listUploader.InitializeAsync();

            if (listUploader.List == null)
            { // Can occur when file is dropped into a recycle bin (NOTE: not generally used these days)
                // The uploader is disposed before null is returned, since the caller never
                // receives it.
                listUploader.Dispose();
                return null;
            }
            return listUploader;
        }


        /// <summary>
        /// A folder drop target supplies its own path, parent list name and server. Otherwise an
        /// SPListFilter supplies its location, the loaded list's name, the server by web
        /// application URL and its web URL. Any other filter falls back to the loaded list object.
        /// </summary>
        private ListFileUploader GetListFileUploader(SPFileItem currentDropLocation)
        {
            Server server;
            if (currentDropLocation != null && currentDropLocation.IsFolder)
            {
                var dropLocation = currentDropLocation;
                return new ListFileUploader(dropLocation.FullFilePath, dropLocation.ParentListName, dropLocation.Server);
            }
            else if (ItemData?.CurrentItemFilter is SPListFilter filter)
            {
                server = DMFUtilities.ServerCollection.Current[ItemData.CurrentItemFilter.WebAppUrl];
                return new ListFileUploader(filter.LocationUriString, ItemData.Items?.List.Name, server)
                {
                    WebUrl = filter.WebUrl,
                };
            }
            else
            {
                // This branch looks up the server from CurrentItemFilter without a null check.
                server = DMFUtilities.ServerCollection.Current[ItemData.CurrentItemFilter.WebAppUrl];
                return new ListFileUploader(ItemData.Items.List, server);
            }
        }

        /// <summary>
        /// Saved expanded states are cleared only when the current group-by is collapsed. Failures
        /// are traced and not rethrown, so sorting continues.
        /// </summary>
        internal void ClearExpandedStateStore()
        {
            try
            {
                if (GroupBy.IsGroupByCollapsed(ItemData?.Items?.GroupBy))
                {
                    PersistGroupExpandedStateBehavior.ClearExpandedStateStore(FilesListView);
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError("Unable to clear expanded group by headers - " + ex.ToString());
            }
        }

        private void HandleSelectedItemChange(object sender, EventArgs e)
        {

            // The timer is stopped first so that each burst of selection changes is handled once.
            selectedItemTimer.Stop();

            // The existing list instance is cleared and refilled rather than replaced, so anything
            // holding a reference to it sees the new selection.
            if (SelectedItems == null)
            {
                SelectedItems = new List<FileListItem>();
            }
            else
            {
                SelectedItems.Clear();
            }

            foreach (FileListItem selectedItem in FilesListView.SelectedItems)
            {
                SelectedItems.Add(selectedItem);
            }

            // The context menu is rebuilt from the new selection before the version submenu is
            // handled.
            LoadContextMenuItems();

            // The version submenu is emptied on every change, so it stays empty for multiple
            // selections, folders and recycled items.
            OpenFileVersion.Items.Clear();

            try
            {
                // Show version history
                if (FilesListView.SelectedItems.Count == 1)
                {
                    // Version history is loaded only for a single selection.
                    var item = FilesListView.SelectedItems[0] as FileListItem;

                    if (!(item is RecycledFileItem) && !(item is SPFolderItem))
                    {
                        try
                        {
                            // An invalid slim item returns from the whole method, which also skips
                            // raising SelectedItemChanged below.
                            if (item is SlimListItem && !IsSlimListItemValid(item)) return;
                            // Slim list items never get their versions loaded here, even when
                            // valid.
                            if (item.ShowOpenVersionsOnMenu && !(item is SlimListItem))
                            {
                                // GetVersions runs synchronously on the dispatcher thread that the
                                // timer ticks on, and fills the item's version descriptions before
                                // they are copied into the submenu.
                                GetVersions(item, DMFUtilities.ServerCollection.Current[item.WebAppURL]);
                                foreach (var ver in item.DetailedVersionDescriptions)
                                {
                                    OpenFileVersion.Items.Add(ver);
                                }
                            }
                        }
                        catch (Exception eee)
                        {
                            DMFUtilities.Trace.WriteError("Failed to get version details for item " + item.FullFilePath + eee.ToString());
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex.ToString());
            }

            //If we have any services that might want to know about this we need to raise an event.
            RoutedEventArgs args = new RoutedEventArgs(SelectedItemChanged, this);
            // Raised after the menus are rebuilt, so listeners see the updated SelectedItems.
            RaiseEvent(args);
        }

        // Method to ensure only valid slim list items are returned
        private bool IsSlimListItemValid(FileListItem item)
        {
            try
            {
                if (item is SlimListItem && (item as SlimListItem).ActualItem != null && !item.NoLongerExists)
                {
                    ((item as SlimListItem).ActualItem as SPFileItem).EnsureItem();
                    if ((item as SlimListItem).ActualItem.NoLongerExists)
                    {
                        item.NoLongerExists = true;
                        Task.Run(() => UpdateRecentFiles(item));
                    }
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning("Unable to verify slim list item validity -" + ex.ToString());
            }

            return !item.NoLongerExists;
        }

        /// <summary>
        /// If item is determined to not exist any more we inform the service to delete it from our cache
        /// </summary>
        private async Task UpdateRecentFiles(FileListItem item)
        {
            await Task.Run(() =>
            {
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel((proxy) =>
                {
                    proxy.UpdateRecentFiles(new List<FileListItem>() { item });
                });
            });
        }

        /// <summary>
        /// An item with no FullFilePath is left unchanged. Otherwise both version collections are
        /// replaced before filling, so earlier results never mix with new ones. Errors are traced;
        /// the collections may then be only partly filled.
        /// </summary>
        private static void GetVersions(FileListItem item, Server currentserver)
        {
            try
            {
                if (!string.IsNullOrEmpty(item.FullFilePath))
                {
                    item.DetailedVersionDescriptions = new List<string>();
                    item.VersionHistoryURL = new SerializableDictionary<string, miveRenFileVersion>();
                    DMFUtilities.DMFFileInfoRetriever dmfutil = null;
                    var webUrl = item.SitePath;
                    dmfutil = new DMFUtilities.DMFFileInfoRetriever(currentserver, webUrl);

                    var versions = dmfutil.getFileVersions(DMFUtilities.UrlUtility.CreateUri(item.FullFilePath),
                        DMFUtilities.UrlUtility.CreateUri(item.ContainerPath), item.ListID, item.UniqueID);

                    // Versions are visited in the order ToOrderedList gives, which is also the
                    // order of the submenu entries.
                    foreach (var version in versions.ToOrderedList())
                    {
                        string descr = string.Empty;

                        // Text after the first backslash is kept, so "domain\name" becomes "name".
                        // A name containing '|' is then cut to its last segment, so "a|b|c"
                        // becomes "c".
                        var createdBy = version.CreatedBy.Contains('\\') ? version.CreatedBy.Split('\\')[1] : version.CreatedBy;
                        if (createdBy.Contains('|'))
                        {
                            var parts = createdBy.Split('|');
                            if (parts.Length != 0)
                            {
                                createdBy = parts[parts.Length - 1];
                            }
                        }

                        descr = CreateVersionDescription(currentserver, version, webUrl, dmfutil.CultureInfo, createdBy);
                        item.DetailedVersionDescriptions.Add(descr);
                        // The description list and the URL map are filled in step, keyed by
                        // version number.
                        item.VersionHistoryURL.Add(version.Number, version);
                    }
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError("Error getting versions. " + ex.ToString());
            }
        }

        /// <summary>
        /// A version created on today's UTC date shows only its local time; otherwise it shows the
        /// short date and short time of the retriever's culture. The local time comes from the
        /// service converting the UTC value for that server and web. For example, version "2.0" by
        /// "user" created today gives "2.0 user 14:05" in a 24-hour culture, and the latest version
        /// also gets the localized current text in parentheses.
        /// </summary>
        private static string CreateVersionDescription(Server currentserver, miveRenFileVersion version,
            string webUrl, CultureInfo cultureInfo, string createdBy)
        {
            var created = version.Created.Date == DateTime.UtcNow.Date;

            DateTime localCreatedDateTime = new DateTime();
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel((proxy) =>
            {
                localCreatedDateTime = proxy.UtcToLocalTime(currentserver, webUrl, version.Created);
            });

            var createdFormattedDateTime = created
                ? string.Format("{0:" + cultureInfo.DateTimeFormat.ShortTimePattern + "}", localCreatedDateTime)
                : localCreatedDateTime.ToString(cultureInfo.DateTimeFormat.ShortDatePattern + " " + cultureInfo.DateTimeFormat.ShortTimePattern, cultureInfo);

            if (!version.IsLatestVersion)
                return version.Number + " " + createdBy + " " + createdFormattedDateTime;
            else
                return (version.Number + " " + createdBy + " " + createdFormattedDateTime + " (" +
                    DMFUtilities.DMFLanguageCentre._Current() + ")");
        }

        /// <summary>
        /// MouseAction is raised at once on every change, while the heavier selection work waits
        /// for the timer.
        /// </summary>
        private void FilesListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            RoutedEventArgs args = new RoutedEventArgs(MouseAction, this);
            RaiseEvent(args);

            // The timer is created once, on first use. Stop followed by Start restarts the 50 ms
            // interval, so HandleSelectedItemChange runs once, 50 ms after the last change in a
            // rapid series.
            if (selectedItemTimer == null)
            {
                selectedItemTimer = new DispatcherTimer(DispatcherPriority.Normal);
                selectedItemTimer.Interval = new TimeSpan(0, 0, 0, 0, 50);
                selectedItemTimer.Tick += HandleSelectedItemChange;
            }
            selectedItemTimer.Stop();
            selectedItemTimer.Start();
        }

        private void CustomRecentFilesColumnSortClick(object sender, RoutedEventArgs e)
        {
            // Clicks while file data is loading are ignored.
            if (FileDataIsBusy) { return; }

            lock (sortLock)
            {
                // CanSort is cleared under sortLock; this method does not set it back.
                CanSort = false;

                try
                {
                    var column = sender as GridViewColumnHeader;
                    var currentFilter = ItemData.CurrentItemFilter as RecentFilesItemFilter;

                    // A click that comes from a Button inside the header leaves direction and
                    // OrderBy unchanged and only refreshes.
                    if (!(e.OriginalSource is System.Windows.Controls.Button))
                    {
                        currentFilter.SortAscending = !currentFilter.SortAscending;
                        // The setting holds ';'-separated entries of the form header|orderBy. For
                        // example, "Name|FileLeafRef;Modified|Modified" and a click on "Name" give
                        // OrderBy "FileLeafRef". With no match, OrderBy keeps its old value but
                        // the direction still flips.
                        var result = DMFUtilities.DMFSettings.Current.RecentFilesColumns.Value.Split(';').ToList().FirstOrDefault(a => a.Split('|').ToList()[0] == column.Content.ToString());

                        if (!string.IsNullOrEmpty(result) && result.Split('|').Count() >= 2)
                        {
                            currentFilter.OrderBy = result.Split('|')[1];
                        }
                    }

                    ShowProgressSpinner();
                    ItemData.RefreshFiles(currentFilter);
                    e.Handled = true;
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError(ex.ToString());
                }
            }
        }

        /// <summary>
        /// The header content is expected to be a ColumnHeaderValue, which supplies both the
        /// display name and the internal name.
        /// </summary>
        private void SortClick(object sender, RoutedEventArgs e)
        {
            if (FileDataIsBusy) { return; }

            if (sender is GridViewColumnHeader column)
            {
                var columnValue = column.Content as ColumnHeaderValue;
                var columnDisplayName = columnValue.ToString();
                var columnInternalName = columnValue.InternalName;
                SortColumn(columnDisplayName, columnInternalName);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Dispatches on the current filter type. An explicit sortAscending is passed on only to
        /// SortFileList; the other sorts always toggle. A filter that matches no case leaves
        /// everything unchanged except CanSort. Errors are traced with both column names.
        /// </summary>
        private void SortColumn(string columnDisplayName, string columnInternalName, bool? sortAscending = null)
        {
            lock (sortLock)
            {
                CanSort = false;
                try
                {
                    switch (ItemData.CurrentItemFilter)
                    {
                        case SearchFilter _:
                            SortSearchResults(columnDisplayName);
                            break;
                        case RecentFilesItemFilter _:
                            SortRecentFiles(columnDisplayName);
                            break;
                        case RecycledItemFilter _:
                            SortRecycledItems(columnDisplayName);
                            break;
                        case SharedItemFilter _:
                            SortSharedFiles(columnInternalName);
                            break;
                        case SPListFilter _:
                            SortFileList(columnDisplayName, columnInternalName, sortAscending);
                            break;
                    }
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError($"Error occurred while trying to sort column with display name '{columnDisplayName}' and internal name '{columnInternalName}': {ex}");
                }
            }
        }

        private void SortFileList(string columnDisplayName, string columnInternalName, bool? sortAscending)
        {
            var fileListFilter = ItemData.CurrentItemFilter as SPListFilter;
            // An explicit direction wins; otherwise the current direction is flipped.
            fileListFilter.SortAscending = sortAscending.HasValue ? sortAscending.Value : !fileListFilter.SortAscending;

            // Get internal name
            // make sure the user is not on recent files or search
            if (ItemData is SharePointFileListData)
            {
                try
                {
                    // A blank internal name is looked up in FieldNameMappings by display name. If
                    // the lookup throws, the display name becomes OrderBy instead.
                    if (string.IsNullOrWhiteSpace(columnInternalName))
                    {
                        var item = ItemData.Items.FieldNameMappings.FirstOrDefault(f => f.Value.Name == columnDisplayName);
                        if (!string.IsNullOrWhiteSpace(item.Value.InternalName))
                        {
                            columnInternalName = item.Value.InternalName;
                        }
                    }
                    fileListFilter.OrderBy = columnInternalName;
                }
                catch
                {
                    fileListFilter.OrderBy = columnDisplayName;
                }
            }
            else if (ItemData is RecentFilesData)
            {
                // For recent files the display name is used only when the first loaded item's
                // Fields contain it; otherwise OrderBy keeps its previous value.
                if (ItemData != null && ItemData.Items != null && ItemData.Items.ItemsCollection != null && ItemData.Items.ItemsCollection.Count > 0 && (ItemData.Items.ItemsCollection[0] as RecentFileItem).Fields != null && (ItemData.Items.ItemsCollection[0] as RecentFileItem).Fields.ContainsKey(columnDisplayName))
                {
                    fileListFilter.OrderBy = columnDisplayName;
                }
            }
            else // if it is any thing except SharePointFileListData then don't use the internal name
            {
                fileListFilter.OrderBy = columnDisplayName;
            }

            fileListFilter.PageInfo = string.Empty;     // if we want to accommodate prefetch we would need to keep this, for the moment we are clearing the cookie when we sort
            // A fresh ID of the form process id, '|', new GUID is stored both on the control and
            // on the filter for this request.
            CorrelationId = Process.GetCurrentProcess().Id + "|" + Guid.NewGuid().ToString();
            fileListFilter.CorrelationId = CorrelationId;             // Used if we support pre-fetch
            ShowProgressSpinner();
            // Saved group expansion states are cleared before the refresh, and the list is
            // reloaded without using the cache.
            ClearExpandedStateStore();
            ItemData.RefreshFilesWithoutCache();
        }

        /// <summary>
        /// Localized header texts are mapped to recycle-bin field names. An unrecognised header
        /// gives an empty OrderBy while the direction is still toggled.
        /// </summary>
        private void SortRecycledItems(string columnDisplayName)
        {
            var currentRecycledFilter = ItemData.CurrentItemFilter as RecycledItemFilter;
            currentRecycledFilter.SortAscending = !currentRecycledFilter.SortAscending;
            string orderBy = columnDisplayName;
            if (orderBy == DMFUtilities.DMFLanguageCentre._CreatedBy())
                orderBy = "Author";
            else if (orderBy == DMFUtilities.DMFLanguageCentre._Deleted())
                orderBy = "DeletedByDate";
            else if (orderBy == DMFUtilities.DMFLanguageCentre._DeletedBy())
                orderBy = "DeletedBy";
            else if (orderBy == DMFUtilities.DMFLanguageCentre._OriginalLocation())
                orderBy = "DirName";
            else if (orderBy == DMFUtilities.DMFLanguageCentre._Size())
                orderBy = "Size";
            else if (orderBy == DMFUtilities.DMFLanguageCentre._Name())
                orderBy = "Title";
            else
                orderBy = string.Empty;

            currentRecycledFilter.OrderBy = orderBy;
            currentRecycledFilter.PageInfo = string.Empty;     // if we want to accommodate prefetch we would need to keep this, for the moment we are clearing the cookie when we sort
            CorrelationId = Process.GetCurrentProcess().Id + "|" + Guid.NewGuid().ToString();
            currentRecycledFilter.CorrelationId = CorrelationId;
            ShowProgressSpinner();
            ItemData.RefreshFiles(currentRecycledFilter);
        }

        /// <summary>
        /// The display name is used directly as OrderBy, and the filter is refreshed.
        /// </summary>
        private void SortRecentFiles(string columnDisplayName)
        {
            var currentRecentFilter = ItemData.CurrentItemFilter as RecentFilesItemFilter;
            currentRecentFilter.SortAscending = !currentRecentFilter.SortAscending;
            currentRecentFilter.OrderBy = columnDisplayName;
            ShowProgressSpinner();
            ItemData.RefreshFiles(currentRecentFilter);
        }

        /// <summary>
        /// Uses the internal name. FileName and DocIcon become Name and Type; other internal names
        /// pass through unchanged.
        /// </summary>
        private void SortSharedFiles(string columnInternalName)
        {
            if (!(ItemData.CurrentItemFilter is SharedItemFilter currentSharedFilter))
            {
                return;
            }

            currentSharedFilter.SortAscending = !currentSharedFilter.SortAscending;

            switch (columnInternalName)
            {
                case "FileName":
                    currentSharedFilter.OrderBy = "Name";
                    break;
                case "DocIcon":
                    currentSharedFilter.OrderBy = "Type";
                    break;
                default:
                    currentSharedFilter.OrderBy = columnInternalName;
                    break;
            }

            ShowProgressSpinner();
            ItemData.RefreshFiles(currentSharedFilter);
        }

        /// <summary>
        /// The sort key is the mapping key whose display name matches, with "Type" falling back to
        /// "DocIcon". Direction and OrderBy are updated even when no key is found, but then no
        /// refresh happens.
        /// </summary>
        private void SortSearchResults(string columnDisplayName)
        {
            string keyToSortOn = "";

            var currentFilter = ItemData.CurrentItemFilter as SearchFilter;
            currentFilter.SortAscending = !currentFilter.SortAscending;
            currentFilter.OrderBy = columnDisplayName;

            var keyToSortOnEnumerable = ItemData.Items.FieldNameMappings.Where(p => p.Value.Name == currentFilter.OrderBy).Select(p => p.Key);
            if (!string.IsNullOrEmpty(keyToSortOnEnumerable.FirstOrDefault()))
            {
                keyToSortOn = keyToSortOnEnumerable.FirstOrDefault();
            }
            else if (columnDisplayName == "Type")
            {
                keyToSortOn = "DocIcon";
            }

            if (!string.IsNullOrEmpty(keyToSortOn))
            {
                // Items whose field value for the key is empty are collected lazily and passed to
                // the direction-specific helper, whose list then replaces the displayed items.
                var itemsWithEmptyKey = ItemData.Items.ItemsCollection.Where(p => string.IsNullOrEmpty(p.Fields[keyToSortOn]?.Value));
                List<FileListItem> sortedResults = null;

                if (currentFilter.SortAscending)
                {
                    sortedResults = SortSearchResultsAscending(currentFilter, keyToSortOn, itemsWithEmptyKey);
                }
                else
                {
                    sortedResults = SortSearchResultsDescending(currentFilter, keyToSortOn, itemsWithEmptyKey);
                }

                ShowProgressSpinner();
                ItemData.RefreshFiles(sortedResults);
            }
        }

        private static bool IsKeyToSortOnNumberOrSize(SearchFilter currentFilter, string keyToSortOn)
        {
            return IsKeyToSortOnOfGivenType(currentFilter, keyToSortOn, "Number") ||
                   IsKeyToSortOnOfGivenType(currentFilter, keyToSortOn, "Size");
        }

        /// <summary>
        /// The ContainsKey check comes first so the indexer is reached only for a selected field;
        /// the field's Type string must match exactly.
        /// </summary>
        private static bool IsKeyToSortOnOfGivenType(SearchFilter currentFilter, string keyToSortOn, string type)
        {
            return currentFilter.Mask.SelectedFields.ContainsKey(keyToSortOn) &&
                   currentFilter.Mask.SelectedFields[keyToSortOn].Type == type;
        }
    }
}
