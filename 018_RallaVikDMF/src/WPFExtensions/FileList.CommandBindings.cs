using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.Types;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.Types.DocumentGeneration;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Controls.InPlaceSearch;
using RallaVik.DMF.WPFExtensions.Events;
using RallaVik.DMF.WPFExtensions.FileOperations;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Search;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.DMF.WPFExtensions.Workers;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Animation;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// The FileList members the other parts call: dependency properties, routed events, loading a
    /// filter into the matching FileData, the command bindings of the file context commands,
    /// the progress spinner, copy / cut / paste and the in-place find.
    /// </summary>
    public sealed partial class FileList
    {
        private readonly object ItemLoadLock = new object();
        private readonly object sortLock = new object();
        private readonly Dictionary<string, bool> _licensedLocations = new Dictionary<string, bool>();

        /// <summary>
        /// False makes the next load of a location skip the view cache.
        /// </summary>
        public bool UseViewCache { get; set; } = true;

        #region Dependency properties

        public static readonly DependencyProperty HideViewSelectProperty =
            DependencyProperty.Register(nameof(HideViewSelect), typeof(bool), typeof(FileList), new PropertyMetadata(false));

        public static readonly DependencyProperty EnableExpandersProperty =
            DependencyProperty.Register(nameof(EnableExpanders), typeof(bool), typeof(FileList), new PropertyMetadata(true));

        public static readonly DependencyProperty SelectedItemsProperty =
            DependencyProperty.Register(nameof(SelectedItems), typeof(List<FileListItem>), typeof(FileList), new PropertyMetadata(null));

        public static readonly DependencyProperty FileDataIsBusyProperty =
            DependencyProperty.Register(nameof(FileDataIsBusy), typeof(bool), typeof(FileList), new PropertyMetadata(false));

        public static readonly DependencyProperty ItemDataProperty =
            DependencyProperty.Register(nameof(ItemData), typeof(FileData), typeof(FileList),
                new PropertyMetadata(null, (d, e) => ((FileList)d).OnItemDataChanged(e.OldValue as FileData, e.NewValue as FileData)));

        #endregion

        #region Routed events

        public static readonly RoutedEvent LoadingComplete = Register("LoadingComplete");
        public static readonly RoutedEvent LoadingDelayed = Register("LoadingDelayed");
        public static readonly RoutedEvent SelectedItemChanged = Register("SelectedItemChanged");
        public static readonly RoutedEvent MouseAction = Register("MouseAction");
        public static readonly RoutedEvent ItemDoubleClick = Register("ItemDoubleClick");
        public static readonly RoutedEvent FolderNavigation = Register("FolderNavigation");
        public static readonly RoutedEvent FilesOpen = Register("FilesOpen");
        public static readonly RoutedEvent FilesOpenReadOnly = Register("FilesOpenReadOnly");
        public static readonly RoutedEvent OpenLocationEvent = Register("OpenLocation");
        public static readonly RoutedEvent FilterExecuted = Register("FilterExecuted");
        public static readonly RoutedEvent FilterChanged = Register("FilterChanged");
        public static readonly RoutedEvent FilterCleared = Register("FilterCleared");
        public static readonly RoutedEvent SelectSortOrderExecuted = Register("SelectSortOrderExecuted");
        public static readonly RoutedEvent TogglePreviewPane = Register("TogglePreviewPane");
        public static readonly RoutedEvent DataLoadedHandlerComplete = Register("DataLoadedHandlerComplete");
        public static readonly RoutedEvent RecycleBinItemsLoaded = Register("RecycleBinItemsLoaded");
        public static readonly RoutedEvent TakeItemsOffline = Register("TakeItemsOffline");
        public static readonly RoutedEvent SendLink = Register("SendLink");
        public static readonly RoutedEvent SendFile = Register("SendFile");
        public static readonly RoutedEvent FolderRename = Register("FolderRename");
        public static readonly RoutedEvent FolderUpdated = Register("FolderUpdated");
        public static readonly RoutedEvent RemoveRecentFileItems = Register("RemoveRecentFileItems");
        public static readonly RoutedEvent MoveToExecuted = Register("MoveToExecuted");
        public static readonly RoutedEvent NavigateToUrlAsync = Register("NavigateToUrlAsync");
        public static readonly RoutedEvent InvalidLocation = Register("InvalidLocation");

        public static readonly RoutedEvent SearchComplete = EventManager.RegisterRoutedEvent("SearchComplete",
            RoutingStrategy.Bubble, typeof(SearchResultsRoutedEventHandler), typeof(FileList));

        public static readonly RoutedEvent ClientOnlySearchComplete = EventManager.RegisterRoutedEvent("ClientOnlySearchComplete",
            RoutingStrategy.Bubble, typeof(ClientOnlySearchResultsRoutedEventHandler), typeof(FileList));

        private static RoutedEvent Register(string name)
        {
            return EventManager.RegisterRoutedEvent(name, RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(FileList));
        }

        #endregion

        #region Loading

        private void OnItemDataChanged(FileData oldData, FileData newData)
        {
            if (oldData != null)
            {
                oldData.DataLoadedEvent -= ItemData_DataLoadedEvent;
                oldData.Status.StatusChangedEvent -= Status_StatusChangedEvent;
                oldData.Status.LoadErrorEvent -= Status_LoadErrorEvent;
                oldData.LocationHasChangesEvent -= ItemData_LocationHasChangesEvent;
            }

            if (newData != null)
            {
                newData.DataLoadedEvent += ItemData_DataLoadedEvent;
                newData.Status.StatusChangedEvent += Status_StatusChangedEvent;
                newData.Status.LoadErrorEvent += Status_LoadErrorEvent;
                newData.LocationHasChangesEvent += ItemData_LocationHasChangesEvent;
            }

            _licensedLocations.Clear();
        }

        /// <summary>
        /// Reloads the current location (IDMFFileList; plug-in commands call it after a change).
        /// </summary>
        public void RefreshFiles()
        {
            if (ItemData?.CurrentItemFilter == null)
            {
                return;
            }

            ShowProgressSpinner();
            ItemData.RefreshFiles();
        }

        public void RefreshFiles(ItemFilter filter)
        {
            RefreshFiles(filter, null);
        }

        /// <summary>
        /// Shows the location the filter names. The data object follows the filter kind; the
        /// items in itemsToSelect are selected again once the load is complete.
        /// </summary>
        public void RefreshFiles(ItemFilter filter, List<FileListItem> itemsToSelect)
        {
            if (filter == null)
            {
                return;
            }

            Clear();
            ShowProgressSpinner();
            FileData data = CreateItemData(filter);
            if (data == null)
            {
                HideProgressSpinner();
                return;
            }

            ItemData = data;
            filter.CorrelationId = CorrelationId;
            if (itemsToSelect != null && data.Items != null)
            {
                data.Items.SelectedUIItems = itemsToSelect;
            }

            if (UseViewCache)
            {
                data.RefreshFiles(filter);
            }
            else
            {
                UseViewCache = true;
                data.CurrentItemFilter = filter;
                data.RefreshFilesWithoutCache();
            }
        }

        /// <summary>
        /// Reloads the items already shown: all of them when clearItems is set, else only these
        /// items, keeping the rest.
        /// </summary>
        public void RefreshFiles(bool clearItems, bool updateMoreCount)
        {
            if (ItemData?.Items?.ItemsCollection == null)
            {
                return;
            }

            if (clearItems)
            {
                ItemData.RefreshFilesWithoutCache();
                return;
            }

            ItemData.RefreshFilesWithoutCache(ItemData.Items.ItemsCollection.ToList(), updateMoreCount: updateMoreCount);
        }

        /// <summary>
        /// Reloads the shown items with these unique ids (e.g. after their properties were edited).
        /// </summary>
        public void RefreshFiles(List<Guid> itemIds, bool addTrailingSlashForChildrenItems, bool clearItems, bool updateMoreCount)
        {
            List<FileListItem> items = ItemData?.Items?.ItemsCollection?
                .Where(i => Guid.TryParse(i.UniqueID, out Guid id) && itemIds.Contains(id)).ToList();
            if (items == null || !items.Any())
            {
                return;
            }

            if (addTrailingSlashForChildrenItems)
            {
                items.Where(i => (i as SPFileItem)?.IsFolder == true && !i.FullFilePath.EndsWith("/")).ToList()
                    .ForEach(i => i.FullFilePath += "/");
            }

            if (clearItems)
            {
                items.ForEach(i => ItemData.Items.ItemsCollection.Remove(i));
            }

            ItemData.RefreshFilesWithoutCache(items, updateMoreCount: updateMoreCount);
        }

        private static FileData CreateItemData(ItemFilter filter)
        {
            switch (filter)
            {
                case SearchFilter _:
                    return new SearchResultsData(filter);
                case RecentFilesItemFilter recentFilter:
                    return new RecentFilesData(recentFilter);
                case RecycledItemFilter recycledFilter:
                    return new RecycledFilesData(recycledFilter);
                case SharedItemFilter sharedFilter:
                    return new SharedFilesData(sharedFilter);
                default:
                    return new SharePointFileListData(filter);
            }
        }

        public void Retry(Action VoidExecutioner)
        {
            VoidExecutioner?.Invoke();
            Retry();
        }

        private void Status_StatusChangedEvent(bool isBusy)
        {
            DispatcherUtility.Invoke(() =>
            {
                FileDataIsBusy = isBusy;
                if (isBusy)
                {
                    // A load that is still running after the delay shows the spinner.
                    progressTimer.Tick -= progressTimer_Tick;
                    progressTimer.Tick += progressTimer_Tick;
                    progressTimer.Interval = 500;
                    progressTimer.Start();
                    return;
                }

                progressTimer.Stop();
                RaiseEvent(new RoutedEventArgs(LoadingComplete, this));
            });
        }

        private void progressTimer_Tick(object sender, EventArgs e)
        {
            progressTimer.Stop();
            if (FileDataIsBusy)
            {
                RaiseEvent(new RoutedEventArgs(LoadingDelayed, this));
            }
        }

        private void Status_LoadErrorEvent(Exception exception)
        {
            DispatcherUtility.Invoke(() =>
            {
                progressTimer.Stop();
                HideProgressSpinner();
                DMFUtilities.Trace.WriteError(exception);
                RaiseEvent(new RoutedEventArgs(InvalidLocation, this));
            });
        }

        private void ItemData_LocationHasChangesEvent()
        {
            DispatcherUtility.Invoke(() => ItemData?.RefreshFilesWithoutCache());
        }

        public string GetUrlForLicenseCheck()
        {
            return ItemData?.CurrentItemFilter?.WebAppUrl;
        }

        /// <summary>
        /// Whether the location shown has a licence; asked once per location (an unlicensed one
        /// shows the licence bar).
        /// </summary>
        public bool IsLocationLicensed()
        {
            string url = GetUrlForLicenseCheck();
            if (string.IsNullOrWhiteSpace(url))
            {
                return false;
            }

            if (!_licensedLocations.TryGetValue(url, out bool licensed))
            {
                licensed = AsyncUtility.RunSync(() => LicenseUtility.IsLicenseForLocationAsync(this, url));
                _licensedLocations[url] = licensed;
            }

            return licensed;
        }

        /// <summary>
        /// Slim items stand for items whose details have not been fetched; they are loaded before a
        /// command may run on them.
        /// </summary>
        private bool EnsureSelectedItemsAreLoaded()
        {
            return FilesListView.SelectedItems.OfType<SlimListItem>().All(i => i.ActualItem != null);
        }

        /// <summary>
        /// Item commands contributed by the item model itself (commands of the selected item kinds).
        /// </summary>
        private List<IExternalItemCommandDefinition> GetObsoleteExternalCommands()
        {
            return new List<IExternalItemCommandDefinition>();
        }

        #endregion

        #region Views and filters

        public static bool ClearFilterCanExecute(FileList fileList)
        {
            bool canClear = fileList?.ItemData?.CurrentItemFilter is SPListFilter filter &&
                            (filter.ColumnFilters.Any() || filter.KeyFilters?.Any() == true);
            if (fileList != null)
            {
                fileList.CanClearFilter = canClear;
            }

            return canClear;
        }

        /// <summary>
        /// Clears the column and key filters. When the tree selection is itself a key filter (a
        /// choice node), only the column filters are cleared.
        /// </summary>
        public static void ClearFilterExecuted(FileList fileList, bool keepKeyFilters)
        {
            if (fileList == null)
            {
                return;
            }

            if (keepKeyFilters && fileList.ItemData?.CurrentItemFilter is SPListFilter filter)
            {
                filter.ColumnFilters.Clear();
                ClearFilterCanExecute(fileList);
                fileList.ShowProgressSpinner();
                fileList.ItemData.RefreshFiles();
                return;
            }

            fileList.RaiseEvent(new RoutedEventArgs(FilterCleared, fileList));
        }

        /// <summary>
        /// Shows the list in the view with this title.
        /// </summary>
        public static void ViewSelectExecuted(FileList fileList, string viewTitle)
        {
            if (string.IsNullOrEmpty(viewTitle) || !(fileList?.ItemData?.CurrentItemFilter is SPListFilter filter))
            {
                return;
            }

            SetViewNameAndPageInfoStack(fileList, viewTitle, filter);
            fileList.SetSelectedView(viewTitle);
            fileList.ShowProgressSpinner();
            fileList.ItemData.RefreshFiles(filter);
        }

        private static void SetViewNameAndPageInfoStack(FileList fileList, string viewName, SPListFilter filter)
        {
            filter.ViewName = viewName;
            // A new view starts again at its first page.
            filter.PageInfo = string.Empty;
        }

        /// <summary>
        /// Drops the saved widths of the shown columns and builds the columns again.
        /// </summary>
        public void ResetColumns()
        {
            if (FilesListView.View is GridView gridView)
            {
                foreach (GridViewColumn column in gridView.Columns)
                {
                    string key = (column.Header as GridViewColumnHeader)?.Content?.ToString();
                    if (key != null)
                    {
                        DMFUtilities.DMFSettings.Current.ColumnWidths.Value.Remove(key);
                    }
                }

                gridView.Columns.Clear();
                ServiceClient.RegistryServiceNoCallBack.RunOnChannel(proxy => proxy.SaveUserOptions(DMFUtilities.DMFSettings.Current));
            }

            DataLoadedHandler();
        }

        private void FilesListView_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            IsResetColumnsButtonEnabled = ItemData?.Items?.ItemsCollection?.Any() == true;
        }

        private void SetFlatViewButton_OnClick(object sender, RoutedEventArgs e)
        {
            SetFlatView(true);
        }

        private void SetFolderViewButton_OnClick(object sender, RoutedEventArgs e)
        {
            SetFlatView(false);
        }

        private void SetFlatView(bool isFlatView)
        {
            if (!(ItemData?.CurrentItemFilter is SPListFilter filter) || FileDataIsBusy)
            {
                return;
            }

            filter.IsFlatView = isFlatView;
            filter.PageInfo = string.Empty;
            ShowProgressSpinner();
            ItemData.RefreshFilesWithoutCache();
        }

        /// <summary>
        /// Keeps the search shown as a favourite (Outlook: Add to favourites in search mode).
        /// </summary>
        public async void AddFavorite_Executed()
        {
            try
            {
                if (!(ItemData?.CurrentItemFilter is SearchFilter searchFilter) || searchFilter.Mask == null)
                {
                    return;
                }

                var search = new SearchVM(searchFilter.Mask.SerializeClone(), searchFilter.Mask.Name);
                FavouriteRootVM favourites = null;
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => favourites = proxy.GetFavorites());
                await LocalServiceClient.LocalServiceNoCallback.RunOnChannelAsync(proxy =>
                    proxy.AddFavoriteItemOrGroupAsync(favourites, search));
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        #endregion

        #region Command bindings

        private void WireUpCommandBindings()
        {
            Bind(ListItemCommands.OpenCommand, OpenBinding_Executed);
            Bind(ListItemCommands.OpenWithCommand, OpenWithBinding_Executed);
            Bind(ListItemCommands.OpenReadOnlyCommand, (s, e) => RaiseForSelection(FilesOpenReadOnly));
            Bind(ListItemCommands.OpenLocationCommand, openLocationBinding_Executed);
            Bind(ListItemCommands.OpenVersionCommand, openVersionBinding_Executed);
            Bind(ListItemCommands.ViewPropertiesCommand, PropertiesBinding_Executed);
            Bind(ListItemCommands.ViewHistoryCommand, HistoryBinding_Executed);
            Bind(ListItemCommands.AuditCommand, AuditBinding_Executed);
            Bind(ListItemCommands.ManagePermissionsCommand, ManagePermBinding_Executed);
            Bind(ListItemCommands.DownloadCommand, downloadBinding_Executed);
            Bind(ListItemCommands.PrintCommand, printBinding_Executed);
            Bind(ListItemCommands.RefreshCommand, RefreshBinding_Executed);
            Bind(ListItemCommands.SendAsLinkCommand, (s, e) => RaiseForSelection(SendLink));
            Bind(ListItemCommands.SendAsFileCommand, (s, e) => RaiseForSelection(SendFile));
            Bind(ListItemCommands.TakeOfflineCommand, (s, e) => RaiseForSelection(TakeItemsOffline));
            Bind(ListItemCommands.RemoveInRecentFilesCommand, (s, e) => RaiseForSelection(RemoveRecentFileItems));
            Bind(ListItemCommands.PasteCommand, (s, e) => Paste());
            Bind(ListItemCommands.StandardizeCommand, (s, e) => ButtonStandardize_Click(this));
            Bind(ListItemCommands.CheckOutCommand, (s, e) => RunOnSelectedFiles(item => item.CheckOut()));
            Bind(ListItemCommands.CheckInCommand, (s, e) => RunOnSelectedFiles(CheckIn));
            Bind(ListItemCommands.DiscardCheckOutCommand, (s, e) => RunOnSelectedFiles(item => OfficeDiscardCheckOutPrompt.DiscardCheckOut(item.FullFilePath)));
            Bind(ListItemCommands.DeleteFileCommand, (s, e) => RunOnSelectedFiles(Delete));
            Bind(ListItemCommands.ComplianceDetailsCommand, ComplianceDetailsBinding_Executed);
            Bind(ListDataCommands.MoveNext, moveNextBinding_Executed);
            Bind(ListDataCommands.MovePrevious, movePrevious_Executed);
        }

        private void Bind(ICommand command, ExecutedRoutedEventHandler executed)
        {
            CommandBindings.Add(new CommandBinding(command, executed));
        }

        /// <summary>
        /// Runs a file operation (check out / in, discard check-out, delete) on each selected SharePoint file, one
        /// after the other on the UI thread as its prompts need, then reloads the list.
        /// </summary>
        private async void RunOnSelectedFiles(Action<SPFileItem> operation)
        {
            try
            {
                await Controls.OperationContextMenu.WaitForMenusToCloseAsync();
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                var items = (SelectedItems ?? new List<FileListItem>()).Select(i => i.GetActualItem()).OfType<SPFileItem>().ToList();
                if (!items.Any())
                {
                    return;
                }

                PersistSelectedItems();
                items.ForEach(operation);
                ItemData?.RefreshFilesWithoutCache();
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                DMFUtilities.DMFMessageBox.ShowError();
            }
        }

        /// <summary>Checks the file in with the version type and comment the check-in prompt gives (none when cancelled).</summary>
        private void CheckIn(SPFileItem item)
        {
            var window = Window.GetWindow(this);
            var result = RallaVik.DMF.FileOperations.FileCheckInHelper.CheckInWithVersionPrompt(item, window == null ? IntPtr.Zero : new System.Windows.Interop.WindowInteropHelper(window).Handle);
            if ((int)result.checkInType >= 0)
            {
                new DMFServiceClient(item.SitePath, item.Server).CheckInWithTypeAndWebUrl(item.FullFilePath, item.UniqueID, result.Comment, (int)result.checkInType, item.SitePath);
            }
        }

        private static void Delete(SPFileItem item)
        {
            if (DMFUtilities.DMFMessageBox.ShowYesNo(DMFUtilities.DMFLanguageCentre._AreYouSureDelete(item.FileName)) == System.Windows.Forms.DialogResult.Yes)
            {
                new DMFServiceClient(item.SitePath, item.Server).DeleteFileOrFolder(item.SitePath, item.FullFilePath, item.IsFolder || item.IsDocSet);
            }
        }

        /// <summary>The compliance details (retention, hold, record) of the first selected file; the list reloads after a change.</summary>
        private async void ComplianceDetailsBinding_Executed(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                await Controls.OperationContextMenu.WaitForMenusToCloseAsync();
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                if (!(SelectedItems?.FirstOrDefault()?.GetActualItem() is SPFileItem item))
                {
                    return;
                }

                var window = new Compliance.ComplianceDetailsWindow(item) { Owner = Window.GetWindow(this) };
                window.ShowDialog();
                if (window.HasChanges)
                {
                    ItemData?.RefreshFilesWithoutCache();
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        private void RaiseForSelection(RoutedEvent routedEvent)
        {
            if (SelectedItems == null || SelectedItems.Count == 0)
            {
                return;
            }

            RaiseEvent(new RoutedEventArgs(routedEvent, SelectedItems.ToList()));
        }

        /// <summary>
        /// Gives the selected e-mails (.msg / .eml) the list's e-mail content type and the
        /// configured file name (Standardizer, through the local service).
        /// </summary>
        private async Task StandardizeEmailsAsync(ImvSpList list, List<FileListItem> items, FileList fileList)
        {
            var standardizer = new Standardizer(list.WebUrl, list.Id);
            if (!await standardizer.TryGetEmailContentTypeAsync())
            {
                DMFUtilities.DMFMessageBox.ShowError();
                return;
            }

            bool standardized = false;
            foreach (FileListItem item in items.Where(i => IsEmailFile(i.FileName)))
            {
                standardized |= await standardizer.TryStandardizeEmailAsync(item.FullFilePath);
            }

            if (standardized)
            {
                fileList.ItemData?.RefreshFilesWithoutCache();
            }
        }

        private static bool IsEmailFile(string fileName)
        {
            string extension = Path.GetExtension(fileName ?? string.Empty);
            return extension.Equals(".msg", StringComparison.OrdinalIgnoreCase) || extension.Equals(".eml", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// The New menu of a library: one entry per content type the library offers (folder,
        /// document set, document from the content type's template).
        /// </summary>
        private void PopulateNewButtonDropdownMenu(SharePointFileListData data, SPListFilter filter)
        {
            var templates = (data.Items as DMFLiteItemsCollection)?.ContentTypeTemplates;
            if (templates != null)
            {
                foreach (ContentTypeTemplate template in templates)
                {
                    var item = new Controls.mvMenuItem { Header = template.DisplayName };
                    item.Click += (s, e) => CreateNewItem(template, filter);
                    NewButton.Items.Add(item);
                }
            }

            OnPropertyChanged(nameof(NewItemMenuVisibility));
        }

        /// <summary>
        /// Folders and document sets are created by the explorer's commands (with the content
        /// type id); documents open their template in the Office application ("new from
        /// template", saving into the location shown).
        /// </summary>
        private void CreateNewItem(ContentTypeTemplate template, SPListFilter filter)
        {
            try
            {
                if (template.IsDocumentSet)
                {
                    TreeCommands.CreateNewDocumentSetCommand.Execute(template.ContentTypeId, this);
                    return;
                }

                if (template.IsFolder)
                {
                    TreeCommands.CreateNewFolderCommand.Execute(template.ContentTypeId, this);
                    return;
                }

                string templateUrl = template.TemplateUrl.StartsWith("/")
                    ? new Uri(new Uri(filter.WebAppUrl), template.TemplateUrl).AbsoluteUri
                    : template.TemplateUrl;
                string scheme = OfficeUriScheme(Path.GetExtension(templateUrl));
                System.Diagnostics.Process.Start(scheme == null
                    ? templateUrl
                    : $"{scheme}:nft|u|{templateUrl}|s|{filter.LocationUriString}");
                DocumentCreatorItem_OnClick(this, null);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                DMFUtilities.DMFMessageBox.ShowError();
            }
        }

        private static string OfficeUriScheme(string extension)
        {
            switch (extension?.ToLowerInvariant())
            {
                case ".dotx": case ".dotm": case ".dot": case ".docx": case ".docm": case ".doc":
                    return "ms-word";
                case ".xltx": case ".xltm": case ".xlt": case ".xlsx": case ".xlsm": case ".xls":
                    return "ms-excel";
                case ".potx": case ".potm": case ".pot": case ".pptx": case ".pptm": case ".ppt":
                    return "ms-powerpoint";
                default:
                    return null;
            }
        }

        private List<T> GetSelectedItemsOfType<T>()
        {
            return SelectedItems?.OfType<T>().ToList() ?? new List<T>();
        }

        /// <summary>
        /// A folder got a new URL (renamed in its properties): the tree follows it.
        /// </summary>
        private void InvokeFolderUrlChangeEvent(string fromUrl, string toUrl)
        {
            RaiseEvent(new UrlChangedEventArgs(FolderRename, this) { FromUrl = fromUrl, ToUrl = toUrl });
        }

        /// <summary>
        /// In an Office file dialog the list hosts, opening a file ends the dialog.
        /// </summary>
        private void CloseOfficeDialog()
        {
            if (Window.GetWindow(this) is rallavik.office.utilities.OfficeDialog dialog)
            {
                dialog.Close();
            }
        }

        private void openLocationBinding_Executed(object sender, ExecutedRoutedEventArgs args)
        {
            FileListItem item = SelectedItems?.FirstOrDefault();
            if (item == null)
            {
                return;
            }

            RaiseEvent(new RoutedEventArgs(OpenLocationEvent, item));
        }

        private void DocumentCreatorItem_OnClick(object sender, RoutedEventArgs e)
        {
            // A document created from a template appears in the list on the next load.
            ItemData?.RefreshFilesWithoutCache();
        }

        private void FileCopyMover_CopyMoveCompleted(object sender, EventArgs e)
        {
            DispatcherUtility.Invoke(() =>
            {
                ShowProgressSpinner();
                ItemData?.RefreshFilesWithoutCache();
            });
        }

        private void ListUploader_UploadCompleted(object sender, EventArgs e)
        {
            DispatcherUtility.Invoke(() =>
            {
                ShowProgressSpinner();
                ItemData?.RefreshFilesWithoutCache();
            });
        }

        #endregion

        #region Copy, cut and paste

        private void Copy_OnClick(object sender, RoutedEventArgs e)
        {
            PutSelectionOnClipboard(DragDropEffects.Copy);
        }

        private void Cut_OnClick(object sender, RoutedEventArgs e)
        {
            PutSelectionOnClipboard(DragDropEffects.Move);
        }

        /// <summary>
        /// The selection goes on the clipboard in the drag-and-drop format, with the shell's
        /// "Preferred DropEffect" telling a paste target whether to copy or move.
        /// </summary>
        private void PutSelectionOnClipboard(DragDropEffects effect)
        {
            var selection = DragDropUtilities.GetDragDropCompatibleSelectedItems(SelectedItems ?? new List<FileListItem>());
            if (selection == null || !selection.Any())
            {
                return;
            }

            var data = DragDropUtilities.CreateDragDropData(selection);
            data.SetData("Preferred DropEffect", new MemoryStream(BitConverter.GetBytes((int)effect)));
            Clipboard.SetDataObject(data, true);
        }

        /// <summary>
        /// Pastes the items of the InternalClipboard (the Outlook add-in's copy or cut) into the
        /// location shown, through the clipboard as Paste does.
        /// </summary>
        public Task PasteAsync()
        {
            var items = DragDropUtilities.GetDragDropCompatibleSelectedItems(InternalClipboard.CopyItems ?? new List<FileListItem>());
            if (items?.Any() == true)
            {
                var data = DragDropUtilities.CreateDragDropData(items);
                var effect = InternalClipboard.CopyMode == InternalClipboard.copyModeEnum.Move ? DragDropEffects.Move : DragDropEffects.Copy;
                data.SetData("Preferred DropEffect", new MemoryStream(BitConverter.GetBytes((int)effect)));
                Clipboard.SetDataObject(data, true);
            }

            Paste();
            return Task.CompletedTask;
        }

        /// <summary>
        /// Copies DMF items from the clipboard into the location shown.
        /// </summary>
        private void Paste()
        {
            lock (PasteLock)
            {
                if (isPasteOperationBusy)
                {
                    return;
                }

                isPasteOperationBusy = true;
            }

            try
            {
                IDataObject data = Clipboard.GetDataObject();
                if (data == null || !DragDropUtilities.DataFormats.IsSupportedDmsItemFormat(data))
                {
                    return;
                }

                UIBackgroundWorker.ExecuteAsync(string.Empty, string.Empty, true, async (worker, e) =>
                {
                    try
                    {
                        await HandleFileDropFromDmfAsync(worker, data, null);
                    }
                    finally
                    {
                        isPasteOperationBusy = false;
                    }
                });
                return;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }

            isPasteOperationBusy = false;
        }

        private void FileList_KeyDown(object sender, KeyEventArgs e)
        {
            if (Keyboard.Modifiers != ModifierKeys.Control)
            {
                return;
            }

            switch (e.Key)
            {
                case Key.C:
                    PutSelectionOnClipboard(DragDropEffects.Copy);
                    e.Handled = true;
                    break;
                case Key.X:
                    PutSelectionOnClipboard(DragDropEffects.Move);
                    e.Handled = true;
                    break;
                case Key.V:
                    Paste();
                    e.Handled = true;
                    break;
            }
        }

        #endregion

        #region Progress spinner

        internal void ShowProgressSpinner()
        {
            _fadeInOutstoryboard?.Stop(DockPanelProgressSpinner);
            DockPanelProgressSpinner.Opacity = 1;
            DockPanelProgressSpinner.Visibility = Visibility.Visible;
            FileDataIsBusy = true;
        }

        internal void HideProgressSpinner()
        {
            _fadeInOutstoryboard?.Stop(DockPanelProgressSpinner);
            DockPanelProgressSpinner.Visibility = Visibility.Collapsed;
            FileDataIsBusy = false;
        }

        /// <summary>
        /// Shows the spinner with a short fade for loads that take longer than expected.
        /// </summary>
        private void FadeInProgressSpinner()
        {
            var fadeIn = new DoubleAnimation(0, 1, TimeSpan.FromMilliseconds(400));
            Storyboard.SetTargetProperty(fadeIn, new PropertyPath(OpacityProperty));
            _fadeInOutstoryboard = new Storyboard();
            _fadeInOutstoryboard.Children.Add(fadeIn);
            DockPanelProgressSpinner.Visibility = Visibility.Visible;
            _fadeInOutstoryboard.Begin(DockPanelProgressSpinner, true);
        }

        #endregion

        #region In-place search

        public void EnableInPlaceSearch()
        {
            InPlaceSearchControl.IsEnabled = true;
            ShowInplaceSearch = true;
        }

        private void DisableInPlaceSearch()
        {
            InPlaceSearchControl.IsEnabled = false;
            ShowInplaceSearch = false;
        }

        /// <summary>
        /// Empties the search box; the next load of the location is unfiltered.
        /// </summary>
        private void ClearInplaceSearch()
        {
            InPlaceSearchControl.InputTextBox.Text = string.Empty;
            if (ItemData?.CurrentItemFilter is SPListFilter filter)
            {
                filter.InplaceSearchText = null;
            }
        }

        private void SetInPlaceSearchAsFocus()
        {
            if (ShowInplaceSearch)
            {
                InPlaceSearchControl.InputTextBox.Focus();
            }
        }

        /// <summary>
        /// Searches in the library shown: the local service loads the items matching the text
        /// (SPListFilter.InplaceSearchText), from the first page.
        /// </summary>
        private void InPlaceSearch_OnSearch(object sender, InPlaceSearchEventArgs args)
        {
            if (!(ItemData?.CurrentItemFilter is SPListFilter filter) || FileDataIsBusy)
            {
                return;
            }

            string text = string.IsNullOrWhiteSpace(args?.SearchText) ? null : args.SearchText.Trim();
            if (text == filter.InplaceSearchText)
            {
                return;
            }

            filter.InplaceSearchText = text;
            filter.PageInfo = string.Empty;
            ShowProgressSpinner();
            ClearExpandedStateStore();
            ItemData.RefreshFilesWithoutCache();
        }

        #endregion
    }
}
