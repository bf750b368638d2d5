/*
 * Drives the toolbar and pointer interaction of a SharePoint-backed file list. View buttons (save,
 * save as, rename, delete) call the local service channel; on success they reload without cache
 * and then update the shown view name and page info. Sort, filter, refresh and preview buttons run
 * a command first and then raise a routed event so parent controls can react. Most handlers read
 * the shared ItemData, SelectedView and FilesListView and send exceptions to the trace. Dispose
 * removes handlers and then nulls those members, so no handler here may run after it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.Interfaces;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
using SaveFileDialog = System.Windows.Forms.SaveFileDialog;

namespace RallaVik.DMF.WPFExtensions
{
    public sealed partial class FileList : UserControl, IRetriable, IDisposable, IDMFFileList, INotifyPropertyChanged
    {
        /// <summary>
        /// Switches to the UI thread before reading control state for the licence check. Any
        /// exception is only traced, because an exception escaping an async void handler would not
        /// reach the code that raised the event.
        /// </summary>
        private async void OnLicenceChanged(object sender, RallaVikLicence licence)
        {
            try
            {
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                string url = GetUrlForLicenseCheck();
                await LicenseUtility.IsLicenseForLocationAsync(this, url);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        /// <summary>
        /// Retrying reloads the files with the filter that ItemData already holds, so the same
        /// location and query are requested again.
        /// </summary>
        public void Retry()
        {
            this.RefreshFiles(ItemData.CurrentItemFilter);
        }

        /// <summary>
        /// Returns false only when grouping is collapsed and the selected items fall into two or
        /// more distinct groups. Every other case returns true, including an exception. Example:
        /// collapsed groups by author with two items from different authors yield two group items,
        /// so the result is false.
        /// </summary>
        public bool CanSupportMultipleGroupSelection(IList<FileListItem> selectedItems)
        {
            bool result = true;

            try
            {
                // Unless the current grouping reports itself as collapsed, selection across groups
                // is always allowed and no group lookup is done.
                if (!GroupBy.IsGroupByCollapsed(ItemData?.Items?.GroupBy))
                    return true;

                // Holds distinct matching groups only, so its count is the number of groups
                // touched by the selection.
                List<GroupByItem> selectedGroupBys = new List<GroupByItem>();
                foreach (FileListItem selectedItem in selectedItems)
                {
                    AddGroupByItem(selectedGroupBys, selectedItem);
                }

                if (selectedGroupBys.Count > 1)
                    result = false;

            }
            catch
            {
                result = true;
            }

            return result;
        }

        /// <summary>
        /// Adds the first group whose Matches accepts the item, skipping groups already present.
        /// Nothing is added when no grouping is set, its group list is null, or it is not valid.
        /// </summary>
        private void AddGroupByItem(IList<GroupByItem> groupByItems, FileListItem item)
        {
            if (ItemData?.Items?.GroupBy == null)
                return;

            if (ItemData.Items.GroupBy.GroupByItems == null || !ItemData.Items.GroupBy.IsValid)
                return;

            var groupByItem = ItemData.Items.GroupBy.GroupByItems.FirstOrDefault(i => i.Matches(item));
            if (groupByItem != null && !groupByItems.Contains(groupByItem))
                groupByItems.Add(groupByItem);
        }

        /// <summary>
        /// MouseAction is raised for every mouse down, before any selection handling and whatever
        /// was clicked. After that, a Ctrl-click on an already selected row deselects it, and a
        /// click that finds no row clears the selection.
        /// </summary>
        private void RallaVikUserControl_MouseDown(object sender, MouseButtonEventArgs e)
        {
            RoutedEventArgs a = new RoutedEventArgs(MouseAction, this);
            this.RaiseEvent(a);

            try
            {
                var controlOrigin = e.OriginalSource as DependencyObject;
                if (controlOrigin == null)
                    return;

                // If no ListViewItem can be found from the clicked element, the handler stops and
                // the selection is left unchanged.
                if (!VisualHelper.TryGetSelfOrChild<ListViewItem>(controlOrigin, out ListViewItem lvi))
                    return;

                // If user has clicked on a ListViewItem with Ctrl held, remove it from the selected items when already selected.
                SPFileItem item = null;
                if (lvi != null)
                {
                    // A row's content is either the file item itself or a SlimListItem wrapper
                    // whose ActualItem holds it. Any other content leaves item null and nothing is
                    // removed.
                    if (lvi.Content != null && lvi.Content is SPFileItem)
                        item = lvi.Content as SPFileItem;
                    else if (lvi.Content != null && lvi.Content is SlimListItem)
                        item = (lvi.Content as SlimListItem).ActualItem as SPFileItem;

                    FileListItem existingItem = null;

                    if (item != null)
                    {
                        if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
                        {
                            SPFileItem fileItem = null;

                            foreach (FileListItem listItem in FilesListView.SelectedItems)
                            {
                                if (listItem is SPFileItem fileListItem)
                                    fileItem = fileListItem as SPFileItem;
                                else if (listItem is SlimListItem slimListItem)
                                    fileItem = (listItem as SlimListItem).ActualItem as SPFileItem;

                                // Items are matched by EncodedAbsUrl lower-cased with leading and
                                // trailing slashes trimmed. For example, "/Sites/A/Doc.docx/" and
                                // "/sites/a/doc.docx" are treated as the same file.
                                if (fileItem?.EncodedAbsUrl.ToLowerInvariant().Trim('/') == item.EncodedAbsUrl.ToLowerInvariant().Trim('/'))
                                {
                                    existingItem = listItem;
                                    break;
                                }
                            }
                        }
                    }

                    // existingItem is only set when Ctrl was held and a matching selected row was
                    // found, so a plain click leaves the selection to the ListView.
                    if (existingItem != null)
                    {
                        FilesListView.SelectedItems.Remove(existingItem);
                    }
                }

                // No item selected - clear selected items.
                else if (FilesListView.SelectedItems != null && FilesListView.SelectedItems.Count > 0)
                {
                    FilesListView.SelectedItems.Clear();
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        /// <summary>
        /// Depth-first search that returns the first visual whose runtime type is exactly the given
        /// type. Subclasses do not match. It returns null when nothing matches or element is null.
        /// </summary>
        public static Visual GetDescendantByType(Visual element, Type type)
        {
            Visual desiredElement = null;
            if (element == null)
            {
                return null;
            }

            if (element.GetType() == type)
            {
                return element;
            }

            if (element is FrameworkElement frameworkElement)
            {
                // Applies the template first so that templated children exist before they are
                // counted; otherwise an unrendered control would report no children.
                frameworkElement.ApplyTemplate();
            }

            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(element); i++)
            {
                desiredElement = GetDescendantByType(VisualTreeHelper.GetChild(element, i) as Visual, type);
                if (desiredElement != null)
                    break;
            }
            return desiredElement;
        }

        #region IDisposable

        /// <summary>
        /// Tears the control down: timers, event handlers, routed handlers and service
        /// subscriptions are removed first, then data is cleared and named elements are set to
        /// null. Any exception is traced and ends the teardown at that step.
        /// </summary>
        public void Dispose()
        {
            try
            {
                // The Tick handler is removed before stopping and disposing, so the timer cannot
                // call back into the control once disposal has started.
                if (progressTimer != null)
                {
                    progressTimer.Tick -= progressTimer_Tick;
                    progressTimer.Stop();
                    progressTimer.Dispose();
                    progressTimer = null;
                }

                if (selectedItemTimer != null)
                {
                    selectedItemTimer.Tick -= HandleSelectedItemChange;
                    selectedItemTimer.Stop();
                    selectedItemTimer = null;
                }

                DataContextChanged -= FileList_DataContextChanged;
                FilesListView.SelectionChanged -= FilesListView_SelectionChanged;
                FilesListView.PreviewMouseLeftButtonDown -= FilesListView_PreviewMouseLeftButtonDown;
                FilesListView.MouseMove -= FilesListView_MouseMove;
                FilesListView.Drop -= FilesListView_Drop;
                FilesListView.DragOver -= FilesListView_DragOver;
                FilesListView.QueryContinueDrag -= FilesListView_QueryContinueDrag;
                FilesListView.PreviewMouseRightButtonDown -= FilesListView_PreviewMouseRightButtonDown;
                FilesListView.MouseUp -= FilesListView_MouseUp;
                FilesListView.PreviewMouseLeftButtonUp -= FilesListView_MouseUp;

                // The column-change handler exists only on a GridView, so it is removed only when
                // the view is one.
                GridView objGridView = FilesListView.View as GridView;
                if (objGridView != null)
                {
                    objGridView.Columns.CollectionChanged -= FilesListView_CollectionChanged;
                }
                FileListUserControl.MouseDown -= RallaVikUserControl_MouseDown;
                FileListUserControl.Loaded -= UserControl_Loaded;
                OpenFileVersion.Click -= OpenFileVersion_Clicked;

                FilesListView.Template = null;

                FilesListView.DetachAndClearItems();
                this.RemoveHandler(TreeAndFiles.RefreshFiles, new RoutedEventHandler(HandleRefreshFiles));
                this.RemoveHandler(FilterCleared, new RoutedEventHandler(HandleFilterCleared));
                this.RemoveHandler(FilterChanged, new RoutedEventHandler(HandleFilterChanged));

                // ItemData's events are removed before it is disposed and nulled, so its loads and
                // status changes no longer call back into this control.
                if (ItemData != null)
                {
                    ItemData.DataLoadedEvent -= ItemData_DataLoadedEvent;
                    ItemData.Status.StatusChangedEvent -= Status_StatusChangedEvent;
                    ItemData.Status.LoadErrorEvent -= Status_LoadErrorEvent;
                    ItemData.LocationHasChangesEvent -= ItemData_LocationHasChangesEvent;
                    ItemData.Items?.FieldNameMappings?.Clear();
                    ItemData.Items?.FileTypes?.Clear();
                    ItemData.Items = null;
                    ItemData.Dispose();
                    ItemData = null;
                }

                if (ExternalCommands != null)
                {
                    ExternalCommands.ToList().Clear();
                    ExternalCommands = null;
                }

                SupportedExternalCommands?.ToList()?.Clear();

                FileItemMenu?.Dispose();
                this.CommandBindings?.Clear();
                if (DataContext != null)
                    DataContext = null;

                slimlistUrls?.Clear();
                slimlistUrls = null;

                BindingOperations.ClearAllBindings(this);

                KeyDown -= FileList_KeyDown;

                InformationBar = null;
                this.ClearValue(PersistGroupExpandedStateBehavior.GroupByHeaderProperty);
                this.ClearValue(PersistGroupExpandedStateBehavior.ExpandedStateStoreProperty);
                PersistGroupExpandedStateBehavior.ClearExpandedStateStore(FilesListView);
                // The ListView items are cleared while FilesListView is still set; from here on
                // the named elements are nulled, and later steps must not touch them.
                FilesListView.Items.Clear();
                this.ClearValue(HideViewSelectProperty);
                this.ClearValue(SelectedItemsProperty);
                this.ClearValue(FileDataIsBusyProperty);
                this.ClearValue(ItemDataProperty);
                FilesListView = null;
                ItemCountGrid.Children.Clear();
                ItemCountGrid = null;
                FileListGrid.Children.Clear();
                FileListGrid = null;
                FileListUserControl = null;

                SelectedItems?.Clear();
                SelectedItems = null;

                OpenFileVersion = null;

                if (Filter != null)
                {
                    Filter.FileTypes?.Clear();
                    Filter.FileTypes = null;
                    Filter.NavigationTerm = null;

                    Filter.KeyFilters?.Clear();
                    Filter.KeyFilters = null;
                }

                // Removing these service event handlers stops progress, command and licence
                // callbacks from reaching a control whose elements are now null.
                ServiceEvents.DMFService.ProgressPercentUpdated -= OnProgressPercentUpdated;
                ServiceEvents.LocalService.CommandExecuted -= OnCommandExecuted;
                ServiceEvents.LocalService.LicenceChanged -= OnLicenceChanged;
                LocationViews?.Clear();
                CircularProgress?.Dispose();
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Error in Dispose. {ex}");
            }
        }

        #endregion IDisposable

        /// <summary>
        /// Runs the open command's handler directly with null event arguments, so it acts on the
        /// current selection as if the command were invoked.
        /// </summary>
        public void OpenSelectedItem()
        {
            OpenBinding_Executed(this, null);
        }

        #region ProgressPercentUpdatedHandling
        /// <summary>
        /// Returns the given percent unchanged.
        /// </summary>
        public int UpdateProgressPercent(int percent)
        {
            return percent;
        }

        /// <summary>
        /// Shows download progress only for a notification whose id, as a string, equals
        /// DownloadId, ignoring case. At 40 the bar reads "40% complete". At exactly 100 the bar is
        /// shown once more and then hidden.
        /// </summary>
        private async void OnProgressPercentUpdated(object sender, ProgressPercentUpdatedEventArgs e)
        {
            try
            {
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                // Is the notification for an operation we are tracking?
                if (e.ProgressNotification != null && string.Equals(this.DownloadId, e.ProgressNotification.id.ToString(), StringComparison.OrdinalIgnoreCase))
                {
                    this.InformationBar.Show(new InformationPanelModel("Downloading", e.ProgressNotification.Percent.ToString() + "% complete"));

                    // Is operation complete?
                    if (e.ProgressNotification.Percent == 100)
                    {
                        this.InformationBar.Hide();
                    }
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }
        #endregion

        private void ViewComboBox_OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Marks the event handled so that the selection change does not bubble to parent
            // selectors.
            e.Handled = true;
            //Only executed when the user interacts with the drop-down, i.e. will not get fired when view is automatically updated

            // Fluent combobox inherits from System.Windows.Controls.ComboBox
            if (!(sender is Fluent.ComboBox comboBox) || !comboBox.IsDropDownOpen)
                return;

            if (string.IsNullOrEmpty(SelectedView?.Title))
                return;

            // To maintain this view when user switches list, the selected view must be saved in the UI model.
            (ItemData as SharePointFileListData)?.UpdateStickyView(SelectedView);

            // Switches to the chosen view. When the list is grouped, the stored expanded states
            // are then cleared so that group states from the old view are not applied to the new
            // one.
            ViewSelectExecuted(this, SelectedView.Title);

            if (ItemData?.Items?.GroupBy != null)
                PersistGroupExpandedStateBehavior.ClearExpandedStateStore(FilesListView);
        }

        private void OrderComboBox_OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Empty or non-string selections are ignored. Otherwise the sort command runs with the
            // selected text, and SelectSortOrderExecuted is raised with the combo box as its
            // source.
            e.Handled = true;

            // Order combobox inherits from System.Windows.Controls.ComboBox (No fluent support here)
            if (!(sender is ComboBox comboBox) || string.IsNullOrEmpty(comboBox.SelectedItem as string))
                return;

            RibbonCommands.SelectSort.Execute(comboBox.SelectedItem, this);
            RoutedEventArgs routedEventArgs = new RoutedEventArgs(SelectSortOrderExecuted, sender);
            this.RaiseEvent(routedEventArgs);
        }

        private void TogglePreviewButton_OnClick(object sender, RoutedEventArgs e)
        {
            // The command runs before the event is raised, so listeners see the preview state
            // after the toggle.
            RibbonCommands.TogglePreviewCommand.Execute(null);
            RoutedEventArgs args = new RoutedEventArgs(TogglePreviewPane, this);
            RaiseEvent(args);
        }

        private void FilterButton_OnClick(object sender, RoutedEventArgs e)
        {
            // The filter command runs first; FilterExecuted then tells parent controls that
            // filtering was requested.
            ListDataCommands.Filter.Execute(null, null);
            RoutedEventArgs routedEventArgs = new RoutedEventArgs(FilterExecuted, this);
            this.RaiseEvent(routedEventArgs);
        }

        /// <summary>
        /// Saves the current columns and filter as a new view named in a dialog, based on the
        /// selected view. It needs a selected view with a title, views with titles, a GridView and
        /// an SPListFilter, and silently stops otherwise.
        /// </summary>
        private async void SaveViewAs_OnClick(object sender, RoutedEventArgs e)
        {
            try
            {
                var availableViews = GetAvailableViews(SelectedView?.Title);
                if (!availableViews.Any())
                    return;

                // The dialog title comes from the application resources under this key.
                var title = Application.Current.Resources["_DMF_SaveViewAsNewPersonalView"].ToString();
                var viewPrompt = new UpdateViewWindow(availableViews, title, string.Empty);
                this.SetDialogOwner(viewPrompt);
                viewPrompt.ShowDialog();

                // Proceeds only when the dialog was confirmed, the list is shown as a GridView and
                // the current filter is an SPListFilter.
                if (viewPrompt.DialogResult == true && FilesListView.View is GridView gridView && ItemData.CurrentItemFilter is SPListFilter filter)
                {
                    await SaveViewAsync(viewPrompt.ViewName, SelectedView.Title, gridView.Columns, filter);
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        /// <summary>
        /// Overwrites the selected view with the current column layout and filter by passing its
        /// title as both the new and the current name.
        /// </summary>
        private async void SaveView_OnClick(object sender, RoutedEventArgs e)
        {
            try
            {
                if (!(FilesListView.View is GridView gridView) || !(ItemData.CurrentItemFilter is SPListFilter filter))
                    return;

                if (!string.IsNullOrEmpty(SelectedView?.Title))
                    await SaveViewAsync(SelectedView.Title, SelectedView.Title, gridView.Columns, filter);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        /// <summary>
        /// Renames the selected view through the local service. A name equal to the current title
        /// (exact, case-sensitive) is skipped. On success the list is reloaded without cache and
        /// the shown view name is updated.
        /// </summary>
        private async void RenameView_OnClick(object sender, RoutedEventArgs e)
        {
            try
            {
                var availableViews = GetAvailableViews(SelectedView?.Title);
                if (!availableViews.Any())
                    return;

                var renameViewWindow = new UpdateViewWindow(availableViews, Application.Current.Resources["_DMF_RenameView"].ToString(), SelectedView.Title);
                this.SetDialogOwner(renameViewWindow);
                renameViewWindow.ShowDialog();
                var newViewName = renameViewWindow.ViewName;

                if (renameViewWindow.DialogResult == true && !newViewName.Equals(SelectedView.Title))
                {
                    if (ItemData.CurrentItemFilter is SPListFilter filter)
                    {
                        var hasRenamedView = false;
                        // The service result is carried out of the channel lambda in a local flag
                        // and checked after the call completes.
                        await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy =>
                        {
                            hasRenamedView = await proxy.RenameViewAsync(newViewName, SelectedView.Title,
                                filter.WebUrl, ItemData.Items.List.Id);
                        });

                        if (hasRenamedView)
                        {
                            ItemData.RefreshFilesWithoutCache();
                            SetViewNameAndPageInfoStack(this, newViewName, filter);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        /// <summary>
        /// Returns the views with a non-empty title. When there are no views or no current view
        /// name it returns an empty list, which makes the callers stop early.
        /// </summary>
        private List<ViewInfo> GetAvailableViews(string currentViewName)
        {
            var availableViews = ItemData?.AvailableViews;
            if (availableViews == null)
            {
                DMFUtilities.Trace.WriteWarning("No available views.");
                return new List<ViewInfo>();
            }

            if (string.IsNullOrEmpty(currentViewName))
            {
                DMFUtilities.Trace.WriteWarning("No selected view.");
                return new List<ViewInfo>();
            }

            return availableViews.Where(v => !string.IsNullOrEmpty(v.Title)).ToList();
        }

        /// <summary>
        /// Opens the SharePoint view editor page for the selected view. The view and list GUIDs are
        /// upper-cased and wrapped in URL-encoded braces (%7B…%7D), and the URL is started as a
        /// process file name. Nothing happens when ItemData or its list is null.
        /// </summary>
        private void EditView_OnClick(object sender, RoutedEventArgs e)
        {
            var data = ItemData;
            var list = data?.Items.List;
            if (list != null)
            {
                var url = $"{list.WebUrl.TrimEnd('/')}/_layouts/15/ViewEdit.aspx?View=%7B{this._selectedView.Id.ToString().ToUpperInvariant()}%7D&List=%7B{list.Id.ToString().ToUpperInvariant()}%7D";
                Process p = new Process();
                p.StartInfo.FileName = url;
                p.Start();
            }
        }

        /// <summary>
        /// Deletes the view named by the selected title in the current list. Only a successful
        /// delete triggers a reload without cache.
        /// </summary>
        private async void DeleteView_OnClick(object sender, RoutedEventArgs e)
        {
            try
            {
                if (ItemData.CurrentItemFilter is SPListFilter filter)
                {
                    var hasDeletedView = false;
                    await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy =>
                    {
                        hasDeletedView = await proxy.DeleteViewAsync(SelectedView?.Title, filter.WebUrl, ItemData.Items.List.Id);
                    });

                    if (hasDeletedView)
                    {
                        ItemData.RefreshFilesWithoutCache();
                    }
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        /// <summary>
        /// Sends the view definition to the local service. Column names are the header texts in
        /// current display order, so each header must be a GridViewColumnHeader or the cast throws
        /// and the error is traced. On success the list reloads and the shown view name and page
        /// info are updated.
        /// </summary>
        private async Task SaveViewAsync(string viewName, string currentViewName, GridViewColumnCollection gridViewColumns, SPListFilter filter)
        {
            try
            {
                var columns = gridViewColumns.Select(x => ((GridViewColumnHeader)x.Header).Content.ToString()).ToArray();
                var hasSavedView = false;
                // Only the presence of a navigation term is sent, not the term itself, together
                // with the sort field, sort direction and flat-view flag.
                var filterInfo = new FilterInfo
                {
                    WebUrl = filter.WebUrl,
                    OrderBy = filter.OrderBy,
                    SortAscending = filter.SortAscending,
                    IsFlatView = filter.IsFlatView,
                    HasNavigationTerm = filter.NavigationTerm != null,
                };

                await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy =>
                {
                    hasSavedView = await proxy.SaveViewAsync(viewName, currentViewName, filterInfo, columns, ItemData.Items.List.Id);
                });

                if (hasSavedView)
                {
                    ItemData.RefreshFilesWithoutCache();
                    SetViewNameAndPageInfoStack(this, viewName, filter);
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Failed to create new view with name '{viewName}' from selected view '{currentViewName}': {ex}");
            }
        }

        /// <summary>
        /// Shows the library filter dialog for a TreeItemVM location and an SPListFilter. When the
        /// dialog is confirmed it applies the chosen key filters and reloads without cache.
        /// Cancelling or closing leaves the filter unchanged.
        /// </summary>
        public void ShowFilterDialog(IDMFTreeViewItem selectedLocation)
        {
            if (!(selectedLocation is TreeItemVM selectedTreeItem))
            {
                DMFUtilities.Trace.WriteError("SelectedLocation was not of type TreeItemVM. Cannot show filter");
                DMFUtilities.Trace.WriteError(DMFUtilities.DMFLanguageCentre._GenericError());
                return;
            }

            LibraryFilterWindow filterWindow = null;
            try
            {
                if (!(ItemData.CurrentItemFilter is SPListFilter filter))
                {
                    DMFUtilities.Trace.WriteWarning($"Could not initiate filter. {nameof(ItemData.CurrentItemFilter)} is not of type {nameof(SPListFilter)}");
                    return;
                }

                filterWindow = new LibraryFilterWindow(filter, selectedTreeItem);
                filterWindow.ShowDialog();
                if (!filterWindow.DialogResult.HasValue || !filterWindow.DialogResult.Value)
                    return;

                // A null result from the dialog becomes an empty list, so the filter never holds
                // null key filters after confirmation.
                filter.KeyFilters = filterWindow.Controls ?? new List<KeyFilterControlDefinition>();
                // Clears the stored paging position so that the reload does not reuse the page
                // from before the filter change.
                filter.PageInfo = String.Empty;
                this.ItemData.RefreshFilesWithoutCache();
                ClearFilterCanExecute(this);
            }
            finally
            {
                // Closes the window on every exit after it was created, including exceptions,
                // which still propagate to the caller.
                filterWindow?.Close();
            }
        }

        private void ClearFilterButton_OnClick(object sender, RoutedEventArgs e)
        {
            // Clears the filter through the command, then raises FilterCleared so that listeners
            // can reset their state.
            ListDataCommands.ClearFilter.Execute(null, null);
            RoutedEventArgs routedEventArgs = new RoutedEventArgs(FilterCleared, this);
            this.RaiseEvent(routedEventArgs);
        }

        private void RefreshFileListButton_OnClick(object sender, RoutedEventArgs e)
        {
            // Refreshes through the command, then raises the tree view's RefreshFilelist event
            // from this control.
            ListItemCommands.RefreshCommand.Execute(null);
            RoutedEventArgs routedEventArgs = new RoutedEventArgs(TreeView.TreeView.RefreshFilelist, this);
            this.RaiseEvent(routedEventArgs);
        }

        /// <summary>
        /// Asks for a target .xlsx path and exports search results to it, logging how long the
        /// export took. A cancelled dialog gives an empty path and returns. Data that is not
        /// SearchResultsData is not exported.
        /// </summary>
        private async void ExportToExcelButton_OnClick(object sender, RoutedEventArgs e)
        {
            try
            {
                SaveFileDialog saveFileDialog = new SaveFileDialog();
                saveFileDialog.Filter = Application.Current.Resources["_DMF_ExcelFile"].ToString() + "|*.xlsx";
                saveFileDialog.Title = Application.Current.Resources["_DMF_ExportToExcel"].ToString();
                saveFileDialog.ShowDialog();
                string filePath = saveFileDialog.FileName;
                if (string.IsNullOrWhiteSpace(filePath))
                    return;
                if (!(ItemData is SearchResultsData searchResultsData))
                    return;
                var watch = Stopwatch.StartNew();
                await searchResultsData.ExportSearchResultsToExcelFileAsync(filePath);
                watch.Stop();
                DMFUtilities.Trace.WriteInformation($"Export of search results to {filePath} completed in {watch.Elapsed.TotalSeconds} seconds.");
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        private void ResetColumnsButton_OnClick(object sender, RoutedEventArgs e)
        {
            ResetColumns();
        }

        /// <summary>
        /// Rebuilds the New button menu. It is always cleared first and stays empty for
        /// non-SharePoint data or for recent and recycled file views. SPListFilter locations get
        /// their list entries. The Office template entry is appended for any other SharePoint view
        /// when the setting is on.
        /// </summary>
        private void PopulateNewButtonDropdownMenu(FileData currentItemData)
        {
            NewButton.Items.Clear();

            if (!(currentItemData is SharePointFileListData currentSPData))
                return;

            if (currentSPData.CurrentItemFilter is RecentFilesItemFilter || currentSPData.CurrentItemFilter is RecycledItemFilter)
                return;

            if (currentSPData.CurrentItemFilter is SPListFilter currentSPListFilter)
                PopulateNewButtonDropdownMenu(currentSPData, currentSPListFilter);

            // Populate the Office Template item if featured as a feature flag
            if (DMFUtilities.DMFSettings.Current.ShowOfficeTemplateOption.Value)
            {
                mvMenuItem item = DocumentCreator.CreateMenuItems();
                this.NewButton.Items.Add(item);
            }
        }
    }
}
