/*
 * Part of a WPF user control that shows list items in a GridView and reacts to how the user works
 * with that view. It builds cell templates and fixed columns in code, restoring each column's
 * width from user settings and saving it again when the header is resized. It sets up one- or
 * two-level grouping on a collection view and loads a collapsed group's items on demand when its
 * expander is clicked while placeholder items remain. It applies and clears column filters on an
 * SPListFilter, converting typed filter text into server formats, then refreshes the data. State
 * is shared through ItemData (current filter, items and group-by state) and through the persisted
 * DMFSettings.
 */
#region Imported Types

using RallaVik.DMF.Cache;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Types;
using RallaVik.SharePoint.Types;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions.CellControls;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Events;
using RallaVik.DMF.WPFExtensions.Interfaces;
using RallaVik.DMF.WPFExtensions.Utilities;
using Microsoft.SharePoint.Client.Taxonomy;
using Microsoft.VisualStudio.Threading;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Markup;
using System.Windows.Media;
using System.Xml.Linq;
using Button = System.Windows.Controls.Button;
using Clipboard = System.Windows.Clipboard;
using HorizontalAlignment = System.Windows.HorizontalAlignment;
using Image = System.Windows.Controls.Image;

#endregion

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    ///     Interaction logic for FileList.xaml
    /// </summary>
    public sealed partial class FileList : IRetriable, IDMFFileList
    {
        #region Methods

        /// <summary>
        /// Picks the cell template for a field: the summary field HITHIGHLIGHTEDSUMMARY (any letter
        /// case) gets its own control bound to the raw field value, and every other field gets a
        /// text cell whose value passes through SearchResultConverter with the filter as its
        /// parameter. Both use an indexer path, so for fieldMapName "Title" the cell reads
        /// item.Fields["Title"].
        /// </summary>
        private static DataTemplate CreateCellDataTemplate(string fieldMapName, ItemFilter filter,
            HorizontalAlignment alignment)
        {
            // fieldMapName must not be null, since ToUpperInvariant is called on it directly.
            if (fieldMapName.ToUpperInvariant() == "HITHIGHLIGHTEDSUMMARY")
            {
                return CreateCustomControlDataTemplate<HitHighlightedSummaryControl>(
                    new Binding
                    {
                        Path = new PropertyPath("Fields[" + fieldMapName + "]"),
                        Mode = BindingMode.OneWay
                    }
                );
            }

            return CreateGridCellTextBlockDataTemplate(
                new Binding
                {
                    Path = new PropertyPath("Fields[" + fieldMapName + "]"),
                    Converter = new SearchResultConverter(),
                    Mode = BindingMode.OneWay,
                    ConverterParameter = filter
                },
                alignment
            );
        }

        /// <summary>
        /// The template is assembled at runtime with FrameworkElementFactory: a Grid holding one
        /// TextBlock that is vertically centred, aligned as requested, and has its Text bound for
        /// each FileListItem row.
        /// </summary>
        private static DataTemplate CreateGridCellTextBlockDataTemplate(Binding binding, HorizontalAlignment alignment = HorizontalAlignment.Left)
        {
            DataTemplate template = new()
            {
                DataType = typeof(FileListItem)
            };

            FrameworkElementFactory factory = new(typeof(Grid));
            FrameworkElementFactory tb = new(typeof(TextBlock));
            tb.SetValue(HorizontalAlignmentProperty, alignment);
            tb.SetValue(VerticalAlignmentProperty, VerticalAlignment.Center);
            tb.SetBinding(TextBlock.TextProperty, binding);
            factory.AppendChild(tb);

            template.VisualTree = factory;

            return template;
        }

        /// <summary>
        /// For a UserControl type T, each cell creates a T and binds its DataContext, so the
        /// control sees the bound field value rather than the whole row item.
        /// </summary>
        private static DataTemplate CreateCustomControlDataTemplate<T>(Binding binding) where T : UserControl
        {
            DataTemplate template = new()
            {
                DataType = typeof(FileListItem)
            };

            FrameworkElementFactory factory = new(typeof(T));
            factory.SetBinding(DataContextProperty, binding);

            template.VisualTree = factory;

            return template;
        }

        #region View by Location

        /// <summary>
        ///     After the selected library is changed, update the views
        ///     The name of the current view should be exposed as a bindable property
        /// </summary>
        private void UpdateViewsCollection()
        {
            // Any failure is traced and shown through the generic error box instead of being
            // propagated to the caller.
            try
            {
                ClearFilterCanExecute(this);

                // These notifications make bindings re-read the view list and flat-view state
                // before a view is picked from that list below.
                OnPropertyChanged("LocationViews");
                OnPropertyChanged("IsShowingFlatView");
                OnPropertyChanged("FlatViewToggleVisibility");

                // With no items the title is empty, and SetSelectedView then returns early,
                // leaving the current selection as it is.
                string viewTitle = ItemData.Items?.ViewName ?? string.Empty;
                SetSelectedView(viewTitle);
            }
            catch (Exception exc)
            {
                DMFUtilities.Trace.WriteError(exc);
                DMFUtilities.DMFMessageBox.ShowError();
            }
        }

        /// <summary>
        ///     Update the list filter's view name and SelectedView based on viewTitle
        /// </summary>
        /// <param name="viewTitle">View title</param>
        public void SetSelectedView(string viewTitle)
        {
            // A null or empty title changes nothing.
            if (string.IsNullOrEmpty(viewTitle))
            {
                return;
            }

            // Titles are compared with case-sensitive equality, and the first match wins. An
            // unknown title leaves both the filter and SelectedView unchanged.
            ViewInfo? selectedView = LocationViews.FirstOrDefault(v => v.Title == viewTitle);
            if (selectedView == null)
            {
                return;
            }

            // Only an SPListFilter carries a view name, and it is written only when it differs
            // from the requested title.
            if (ItemData.CurrentItemFilter is SPListFilter filter && filter.ViewName != viewTitle)
            {
                filter.ViewName = viewTitle;
            }

            SelectedView = selectedView;
        }

        #endregion

        private void UpdateInfoPanelState()
        {
            // The license check runs on a thread-pool task that is not awaited, so the caller
            // returns at once.
            Task.Run(async () =>
            {
                // A blank URL skips the check entirely.
                string urlForLicenseCheck = GetUrlForLicenseCheck()!;
                if (string.IsNullOrWhiteSpace(urlForLicenseCheck))
                {
                    return;
                }

                // When this call returns true the method stops; the info panel is updated only
                // when it returns false.
                bool isLicensed = await LicenseUtility.IsExpiringOrUnLicensedAsync(this, urlForLicenseCheck);
                if (isLicensed)
                {
                    return;
                }

                // Updating the info panel touches UI state, so the task first resumes on the main
                // thread through the application's JoinableTaskFactory.
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                ItemData?.UpdateInfoPanelState(this);
            });
        }

        /// <summary>
        /// Called when loading ends: shows the control, re-enables the toolbar and puts focus on
        /// the in-place search.
        /// </summary>
        internal void LoadingCompleted()
        {
            Visibility = Visibility.Visible;
            FileListToolbarGrid.IsEnabled = true;
            SetInPlaceSearchAsFocus();
        }

        internal void LoadingDelay()
        {
            // The fade-in is started only when the spinner is not already visible, so repeated
            // calls do not start it again.
            if (DockPanelProgressSpinner.Visibility != Visibility.Visible)
            {
                FadeInProgressSpinner();
            }
        }

        /// <summary>
        /// Rebuilds the view's group descriptions from the current GroupBy settings. Both levels
        /// group on the "Fields" property and share the server found by the filter's web
        /// application URL. Single-level grouping adds one description whose converter gets level 1
        /// of 1. Two-level grouping adds a parent description at level 1 of 2, then a child at
        /// level 2 of 2.
        /// </summary>
        private void HandleGroupBy(ICollectionView view, int webCultureLcid)
        {
            // If the items, the list fields or the group-by settings are missing, the existing
            // group descriptions are left untouched.
            if (ItemData?.Items is null || ItemData.Items.List?.Fields is null || ItemData.Items.GroupBy is null)
            {
                return;
            }

            Server? server = DMFUtilities.ServerCollection.Current[ItemData.CurrentItemFilter.WebAppUrl];
            bool isSingleLevelGroupBy = ItemData.Items.GroupBy.IsSingleLevel;
            bool expanded = ItemData.Items.GroupBy.GroupByExpanded;
            int fieldLevels = isSingleLevelGroupBy ? 1 : 2;
            ICollection<miveRenField> fields = ItemData.Items.List.Fields;
            // Old descriptions are removed first so that grouping levels do not pile up across
            // calls.
            view.GroupDescriptions.Clear();
            if (!isSingleLevelGroupBy)
            {
                // Fields are matched by InternalName with case-sensitive Equals. If the parent
                // field is not found, no parent level is added, but the child level below is still
                // attempted.
                miveRenField? fieldParent =
                    fields.FirstOrDefault(f => f.InternalName.Equals(ItemData.Items.GroupBy.GroupByParentFieldName));
                if (fieldParent != null)
                {
                    GroupNameConverter converter = new(fieldParent, webCultureLcid, 1, fieldLevels);
                    GroupedPropertyGroupDescription groupDescription = new("Fields", converter, expanded, server);
                    view.GroupDescriptions.Add(groupDescription);
                }
            }

            miveRenField? field =
                fields.FirstOrDefault(f => f.InternalName.Equals(ItemData.Items.GroupBy.GroupByFieldName));
            if (field != null)
            {
                GroupNameConverter converter = new(field, webCultureLcid, fieldLevels, fieldLevels);
                GroupedPropertyGroupDescription groupDescription = new("Fields", converter, expanded, server);
                view.GroupDescriptions.Add(groupDescription);
            }

            // When groups start expanded, none of the collapsed-mode bookkeeping below applies.
            if (expanded)
            {
                return;
            }

            // In collapsed mode, saved expander states are wiped only when a refresh was flagged.
            // The selected group is then reset and the flag cleared, so the wipe happens once per
            // flag.
            if (ItemData.Items.GroupBy.NeedsRefresh)
            {
                PersistGroupExpandedStateBehavior.ClearExpandedStateStore(FilesListView);
            }

            ItemData.Items.GroupBy.SelectedGroupByItem = null;
            ItemData.Items.GroupBy.SelectedGroupByNameBefore = null;
            ItemData.Items.GroupBy.NeedsRefresh = false;
        }

        /// <summary>
        /// Produces six columns in a fixed order: type, name, date shared, shared by, modified,
        /// modified by. Existing columns are removed first so that repeated calls do not duplicate
        /// them.
        /// </summary>
        private void CreateColumnsForSharedFilesData(GridView gridViewFields, ItemFilter filter)
        {
            if (gridViewFields.Columns.Any())
            {
                gridViewFields.Columns.Clear();
            }

            // Create GridViewColumn with headers and item bindings
            CreateTypeColumn(gridViewFields, filter);
            CreateNameColumn(gridViewFields, filter);
            CreateDateSharedColumn(gridViewFields, filter);
            CreateSharedByColumn(gridViewFields, filter);
            CreateLastModifiedDateTimeColumn(gridViewFields, filter);
            CreateLastModifiedByColumn(gridViewFields, filter);
        }

        private void CreateTypeColumn(GridView gridViewFields, ItemFilter filter)
        {
            // The cell here comes from the GridViewFileIconDataTemplate resource rather than a
            // display binding. The title resource key must exist, because ToString is called on
            // the looked-up value.
            Binding binding = CreateBinding("DocIcon");
            string title = Application.Current.Resources["_DMF_P194_Type"].ToString();
            GridViewColumnHeader gridViewColumnHeader = CreateGridViewColumnHeader(title, "DocIcon", filter);
            GridViewColumn currentColumn = new()
            {
                Header = gridViewColumnHeader,
                CellTemplate = (DataTemplate)FindResource("GridViewFileIconDataTemplate")
            };
            AddColumnToGridView(gridViewFields, currentColumn);
        }

        private void CreateNameColumn(GridView gridViewFields, ItemFilter filter)
        {
            // CreateBinding sets no Path, so the converter receives the whole row item, and the
            // parameter names the property to read from it.
            Binding binding = CreateBinding("FileName");
            string title = Application.Current.Resources["_DMF__Name"].ToString();
            GridViewColumnHeader gridViewColumnHeader = CreateGridViewColumnHeader(title, "FileName", filter);
            GridViewColumn currentColumn = new()
            {
                Header = gridViewColumnHeader,
                DisplayMemberBinding = binding
            };
            AddColumnToGridView(gridViewFields, currentColumn);
        }

        private void CreateDateSharedColumn(GridView gridViewFields, ItemFilter filter)
        {
            Binding binding = CreateBinding("DateShared");
            string title = Application.Current.Resources["_DMF_DateShared"].ToString();
            GridViewColumnHeader gridViewColumnHeader = CreateGridViewColumnHeader(title, "DateShared", filter);
            GridViewColumn currentColumn = new()
            {
                Header = gridViewColumnHeader,
                DisplayMemberBinding = binding
            };
            AddColumnToGridView(gridViewFields, currentColumn);
        }

        private void CreateSharedByColumn(GridView gridViewFields, ItemFilter filter)
        {
            Binding binding = CreateBinding("SharedBy");
            string title = Application.Current.Resources["_DMF_SharedBy"].ToString();
            GridViewColumnHeader gridViewColumnHeader = CreateGridViewColumnHeader(title, "SharedBy", filter);
            GridViewColumn currentColumn = new()
            {
                Header = gridViewColumnHeader,
                DisplayMemberBinding = binding
            };
            AddColumnToGridView(gridViewFields, currentColumn);
        }

        private void CreateLastModifiedByColumn(GridView gridViewFields, ItemFilter filter)
        {
            Binding binding = CreateBinding("LastModifiedBy");
            string title = Application.Current.Resources["_DMF_ModifiedBy"].ToString();
            GridViewColumnHeader gridViewColumnHeader = CreateGridViewColumnHeader(title, "LastModifiedBy", filter);
            GridViewColumn currentColumn = new()
            {
                Header = gridViewColumnHeader,
                DisplayMemberBinding = binding
            };
            AddColumnToGridView(gridViewFields, currentColumn);
        }

        private void CreateLastModifiedDateTimeColumn(GridView gridViewFields, ItemFilter filter)
        {
            Binding binding = CreateBinding("LastModifiedDateTime");
            string title = Application.Current.Resources["_DMF__Modified"].ToString();
            GridViewColumnHeader gridViewColumnHeader = CreateGridViewColumnHeader(title, "LastModifiedDateTime", filter);
            GridViewColumn currentColumn = new()
            {
                Header = gridViewColumnHeader,
                DisplayMemberBinding = binding
            };
            AddColumnToGridView(gridViewFields, currentColumn);
        }

        /// <summary>
        /// The header content is a ColumnHeaderValue that carries the title, field name and filter,
        /// and clicks are routed to SortClick. AddColumnToGridView keys saved widths by this
        /// content's ToString result, so that string must stay stable for widths to be restored.
        /// </summary>
        private GridViewColumnHeader CreateGridViewColumnHeader(string title, string internalFieldName,
            ItemFilter filter)
        {
            GridViewColumnHeader gridViewColumnHeader = new()
            {
                Content = new ColumnHeaderValue(title, internalFieldName, filter),
            };
            gridViewColumnHeader.Click += SortClick;

            return gridViewColumnHeader;
        }

        /// <summary>
        /// Every column binding shares this shape and differs only in the property name passed as
        /// the converter parameter.
        /// </summary>
        private Binding CreateBinding(string converterParameter)
        {
            return new Binding
            {
                Converter = new SlimListItemPropertyObjectConverter(),
                Mode = BindingMode.OneWay,
                ConverterParameter = converterParameter
            };
        }

        private void AddColumnToGridView(GridView gridViewFields, GridViewColumn currentColumn)
        {
            // The header template comes from this control's own Resources; the as cast yields null
            // if the key is absent.
            currentColumn.HeaderTemplate = Resources["SimpleColumnHeaderTemplate"] as DataTemplate;
            // Set width
            if (DMFUtilities.DMFSettings.Current.ColumnWidths.Value.ContainsKey(
                    ((GridViewColumnHeader)currentColumn.Header).Content.ToString()!))
            {
                // A saved width is applied only when one exists for this header's key; otherwise
                // the column keeps its default width.
                currentColumn.Width = DMFUtilities.DMFSettings.Current.ColumnWidths.Value[
                    ((GridViewColumnHeader)currentColumn.Header).Content.ToString()!];
            }

            // Add 'SizeChanged' event handler
            ((GridViewColumnHeader)currentColumn.Header).SizeChanged += hdr_SizeChanged;
            // Lastly, add the column to the collection
            gridViewFields.Columns.Add(currentColumn);
        }

        /// <summary>
        /// Loads a collapsed group's items on demand. The click must come from the ToggleButton
        /// inside an Expander whose Tag is a GroupByHeaderInfo. A parent header in a two-level
        /// grouping needs no request. A group with one field level is matched on its own, while a
        /// deeper group also needs its parent Expander's header info. Every early exit is traced.
        /// </summary>
        private void Expander_OnClick(object sender, RoutedEventArgs e)
        {
            try
            {
                DMFUtilities.Trace.WriteInformation("Group Expanded");
                // Without loaded items or group-by entries there is nothing to match the clicked
                // group against.
                if (ItemData?.Items?.ItemsCollection == null ||
                    ItemData.Items.GroupBy?.GroupByItems == null ||
                    !ItemData.Items.GroupBy.GroupByItems.Any())
                {
                    DMFUtilities.Trace.WriteWarning(
                        "Could not determine ItemData?.Items?.ItemsCollection? or temData?.Items?.GroupBy?.GroupByItems?. Cannot expand group.");
                    return;
                }

                // Loading on demand applies only while grouping is in collapsed mode.
                if (!GroupBy.IsGroupByCollapsed(ItemData.Items.GroupBy))
                {
                    DMFUtilities.Trace.WriteInformation("GroupByExpanded is false. Not expanding group");
                    return;
                }

                // TryGetParent walks up from the toggle button to the nearest enclosing Expander,
                // which holds the header info in its Tag.
                if (!(sender is ToggleButton toggleButton) ||
                    !toggleButton.TryGetParent(out Expander topLevelExpander))
                {
                    DMFUtilities.Trace.WriteWarning(
                        $"Could not determin sender object type to expand group. sender type:{sender.GetType()}. Cannot exand group.");
                    return;
                }

                if (!(topLevelExpander.Tag is GroupByHeaderInfo groupByHeaderInfo))
                {
                    DMFUtilities.Trace.WriteWarning(
                        $"Expander.Tag was not of type GroupByHeaderInfo. Tag type:{topLevelExpander.Tag?.GetType()}. Cannot exand group.");
                    return;
                }

                if (groupByHeaderInfo.IsParent)
                {
                    DMFUtilities.Trace.WriteInformation("Expanding first level on a two level group. No web requests needed.");
                    return;
                }

                if (groupByHeaderInfo.NumberOfFieldLevels <= 1)
                {
                    ExpandSingleLevelGroup(groupByHeaderInfo);
                    return;
                }

                // Two-level matching needs the header info of the next Expander further up, so a
                // missing or mistyped parent ends with only a warning.
                if (topLevelExpander.TryGetParent(out Expander parentExpander) &&
                    parentExpander.Tag is GroupByHeaderInfo parentGroupByHeaderInfo)
                {
                    ExpandTwoLevelGroup(groupByHeaderInfo, parentGroupByHeaderInfo);
                    return;
                }

                DMFUtilities.Trace.WriteWarning("Could not find Expander parent, or parent Tag was not of type GroupByHeaderInfo");
            }
            catch (Exception ex)
            {
                // Restores the expanders and clears the wait cursor, since ExpandGroup sets both
                // before making its request and an exception may leave them set.
                DMFUtilities.Trace.WriteError("Error retrieving items for the expanded item - " + ex);
                EnableExpanders = true;
                Mouse.OverrideCursor = null;
            }
        }

        /// <summary>
        /// Finds the GroupByItem for the clicked header and requests its items only if placeholders
        /// remain.
        /// </summary>
        private void ExpandSingleLevelGroup(GroupByHeaderInfo groupByHeaderInfo)
        {
            if (!GroupByConverterUtils.TryMatchGroupByItem(ItemData?.Items?.GroupBy?.GroupByItems, groupByHeaderInfo,
                    out GroupByItem? groupByItem))
            {
                DMFUtilities.Trace.WriteWarning($"Could not find GroupByItem for group {groupByHeaderInfo}");
                return;
            }

            // DummyFileListItem entries that match the group mark items not yet loaded. If none
            // are found the group was already filled, and no request is sent.
            if (
                !ItemData.Items.ItemsCollection
                    .Where(i => i is DummyFileListItem && groupByItem.Matches(i))
                    .ToList()
                    .Any()
            )
            {
                DMFUtilities.Trace.WriteInformation("No DummyFileListItems found, groupBy has already been expanded.");
                return;
            }

            ExpandGroup(groupByItem);
        }

        /// <summary>
        /// Same as the single-level case, except the item is matched against both the child header
        /// and its parent header.
        /// </summary>
        private void ExpandTwoLevelGroup(GroupByHeaderInfo groupByHeaderInfo,
            GroupByHeaderInfo parentGroupByHeaderInfo)
        {
            if (!GroupByConverterUtils.TryMatchGroupByItem(
                    ItemData?.Items?.GroupBy?.GroupByItems,
                    groupByHeaderInfo,
                    parentGroupByHeaderInfo,
                    out GroupByItem? groupByItem
                ))
            {
                DMFUtilities.Trace.WriteWarning(
                    "Could not find GroupByItem for two level group. " +
                    $"\tgroupByHeaderInfo:{groupByHeaderInfo} " +
                    $"\tparentGroupByHeaderInfo:{parentGroupByHeaderInfo}"
                );
                return;
            }

            if (
                !ItemData.Items.ItemsCollection
                    .Where(i => i is DummyFileListItem && groupByItem.Matches(i))
                    .ToList()
                    .Any()
            )
            {
                DMFUtilities.Trace.WriteInformation("No DummyFileListItems found, groupBy has already been expanded.");
                return;
            }

            ExpandGroup(groupByItem);
        }

        /// <summary>
        /// Blocks further expander clicks and shows a wait cursor while the request runs. The
        /// selected item is stored on the GroupBy object that is passed to
        /// RefreshFilesByGroupByName with the RefreshByGroupBy operation.
        /// </summary>
        private void ExpandGroup(GroupByItem groupByItem)
        {
            DMFUtilities.Trace.WriteInformation(
                "Expanding group for GroupByItem " +
                $"\tName:{groupByItem.Name} " +
                $"\tLevel:{groupByItem.Level} " +
                $"\tParentName:{groupByItem.Parent}"
            );
            EnableExpanders = false;
            Mouse.OverrideCursor = Cursors.Wait;
            ItemData.Items.GroupBy.NeedsRefresh = false;
            ItemData.Items.GroupBy.SelectedGroupByItem = groupByItem;
            ItemData.RefreshFilesByGroupByName(ItemData.Items.GroupBy, FileOperation.RefreshByGroupBy);
        }

        /// <summary>
        /// Persists a user's column resize, keyed by the header content string.
        /// </summary>
        private void hdr_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            try
            {
                // Changes from a previous width of about zero, such as a header's first layout,
                // are ignored so that initial sizing does not overwrite saved widths. For example,
                // 0 to 120 is skipped, while 120 to 150 stores 150.
                if (e.OriginalSource is GridViewColumnHeader && Math.Abs(e.PreviousSize.Width) >= 0.001)
                {
                    // The width is updated if the key is already present and added if not, so the
                    // dictionary never receives a duplicate key.
                    if (DMFUtilities.DMFSettings.Current.ColumnWidths.Value.ContainsKey(
                            (e.OriginalSource as GridViewColumnHeader)?.Content.ToString()!))
                    {
                        DMFUtilities.DMFSettings.Current.ColumnWidths.Value[
                            (e.OriginalSource as GridViewColumnHeader)?.Content.ToString()!] = e.NewSize.Width;
                    }
                    else
                    {
                        DMFUtilities.DMFSettings.Current.ColumnWidths.Value.Add(
                            (e.OriginalSource as GridViewColumnHeader)?.Content.ToString()!, e.NewSize.Width);
                    }

                    // Each qualifying size change sends the whole current settings object through
                    // the registry service.
                    ServiceClient.RegistryServiceNoCallBack.RunOnChannel(
                        (IRegistryServicesNoCallBack proxy) =>
                            proxy.SaveUserOptions(DMFUtilities.DMFSettings.Current));
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError("Error in size changed. " + ex);
            }
        }

        /// <summary>
        /// An async void handler, so every exception is caught here rather than escaping. It moves
        /// to the main thread before touching UI, and any message other than the two handled is
        /// ignored.
        /// </summary>
        private async void ItemData_DataLoadedEvent(string message, object? data)
        {
            try
            {
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();

                switch (message)
                {
                    case "Complete":
                        DataLoadedHandler();
                        OnPropertyChanged("CurrentLocation");
                        OnPropertyChanged("IsBreadcrumbVisible");
                        OnPropertyChanged("IsFilterButtonVisible");
                        break;
                    case "SearchRefinersLoaded":
                        SearchRefinersLoaded(data);
                        break;
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError("Error in data loaded event handler. " + ex);
            }
        }

        /// <summary>
        /// Re-raises loaded search refiners as routed events, but only while a SearchFilter is
        /// active.
        /// </summary>
        private void SearchRefinersLoaded(object? data)
        {
            if (!(ItemData?.CurrentItemFilter is SearchFilter))
            {
                return;
            }

            RoutedEventArgs args;

            // A List of ClientOnlyRefiner raises ClientOnlySearchComplete and an XDocument raises
            // SearchComplete; null or any other payload raises nothing.
            if (data is List<ClientOnlyRefiner> refiners)
            {
                args = new ClientOnlySearchResultEventArgs(ClientOnlySearchComplete, this, refiners);
            }
            else if (data is XDocument resultTable)
            {
                args = new SearchResultEventArgs(SearchComplete, this, resultTable);
            }
            else
            {
                return;
            }

            RaiseEvent(args);
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // When software rendering is forced, the composition target of the hosting window is
            // switched to software only. This runs on Loaded, when the control already has a
            // presentation source.
            if (ForceSoftwareRendering)
            {
                ((PresentationSource.FromVisual(this) as HwndSource)!).CompositionTarget.RenderMode =
                    RenderMode.SoftwareOnly;
            }
        }

        /// <summary>
        /// Without an SPListFilter, only the clear command's state is refreshed. Otherwise,
        /// clearing from one ColumnFilter removes only that column's filter, and any other source
        /// clears all column and key filters. The data is then reloaded with saved group expander
        /// states wiped.
        /// </summary>
        private void HandleFilterCleared(object sender, RoutedEventArgs e)
        {
            if (ItemData?.CurrentItemFilter is not SPListFilter filter)
            {
                ClearFilterCanExecute(this);
                return;
            }

            if (e.OriginalSource is ColumnFilter columnFilter)
            {
                filter.RemoveColumnFilter(columnFilter.FieldName);
            }
            else
            {
                filter.ColumnFilters.Clear();
                filter.KeyFilters?.Clear();
            }

            ShowProgressSpinner();
            ClearExpandedStateStore();
            ClearFilterCanExecute(this);
            ItemData.RefreshFiles();
        }

        private void HandleFilterChanged(object sender, RoutedEventArgs e)
        {
            if (ItemData?.CurrentItemFilter is not SPListFilter filter ||
                e.OriginalSource is not ColumnFilter columnFilter)
            {
                return;
            }

            // The column's previous filter is removed before the new one is added, so each column
            // keeps at most one filter.
            string columnName = columnFilter.FieldName;
            filter.RemoveColumnFilter(columnName);
            List<ColumnFilterCondition> convertedConditions =
                columnFilter.Conditions.Select(c => new ColumnFilterCondition(
                        ConvertColumnFilterValue(filter, columnName, c.Value ?? string.Empty), c.MatchType))
                    .ToList();
            filter.ColumnFilters.Add(new ColumnFilter(columnName, convertedConditions));
            ClearFilterCanExecute(this);
            // The page position is cleared and the refresh bypasses the cache, so the request is
            // built from the new filter.
            filter.PageInfo = string.Empty;
            ShowProgressSpinner();
            ClearExpandedStateStore();
            ItemData.RefreshFilesWithoutCache();
        }

        /// <summary>
        /// Converts a typed filter value into the form sent to the server, based on the field's
        /// type. The field is matched by Name here, not InternalName. Blank input, an unknown
        /// field, an unlisted type or any exception returns the input unchanged.
        /// </summary>
        private string ConvertColumnFilterValue(SPListFilter filter, string columnName, string val)
        {
            string realFilterVal = string.Empty;
            try
            {
                IDMFItemsCollection items = ItemData.Items;
                if (!string.IsNullOrWhiteSpace(val))
                {
                    miveRenField? field = items.List?.Fields?.FirstOrDefault(f => f.Name.Equals(columnName));
                    if (field is not null)
                    {
                        int webCultureLcid = Convert.ToInt32(items.CultureID);
                        switch (field.Type.ToUpperInvariant())
                        {
                            // Dates are formatted for the server using the filter's web URL, or
                            // the first item's SitePath when the filter has none.
                            case "DATETIME":
                                string? urlForDateConversion = filter.WebUrl;
                                if (string.IsNullOrWhiteSpace(urlForDateConversion))
                                {
                                    FileListItem? firstItem = items.ItemsCollection?.FirstOrDefault();
                                    if (firstItem != null)
                                    {
                                        urlForDateConversion = firstItem.SitePath;
                                    }
                                }

                                realFilterVal = CultureInfoUtils.GetServerFormattedDate(urlForDateConversion, val,
                                    webCultureLcid);
                                break;
                            case "BOOLEAN":
                                // Only "1" and "0" pass through; any other value, such as "yes",
                                // yields an empty string.
                                if (val == "1" || val == "0")
                                {
                                    realFilterVal = val;
                                }

                                // else is 'clear'

                                break;
                            case "NUMBER":
                            case "CALCULATED":
                                realFilterVal = PropertyObjectConverter.ConvertBack(val, field, webCultureLcid);
                                break;
                            // The field culture's currency symbol is stripped, and the rest is
                            // parsed with the web culture and written invariantly. For example,
                            // with web LCID 1033 and symbol "$", "$1,234.50" becomes "1234.50". A
                            // failed parse yields an empty string.
                            case "CURRENCY":
                                CultureInfo currencyFieldCultureInfo = new(field.LCID, false);
                                CultureInfo currentWebCultureInfo = new(webCultureLcid, false);

                                if (decimal.TryParse(
                                        val.Replace(currencyFieldCultureInfo.NumberFormat.CurrencySymbol, string.Empty)
                                            .Trim(),
                                        NumberStyles.Currency,
                                        currentWebCultureInfo,
                                        out decimal result))
                                {
                                    realFilterVal = result.ToString(CultureInfo.InvariantCulture);
                                }

                                break;
                            default:
                                realFilterVal = val;
                                break;
                        }
                    }
                    else
                    {
                        realFilterVal = val;
                    }
                }
                else
                {
                    realFilterVal = val;
                }
            }
            catch
            {
                realFilterVal = val;
            }

            return realFilterVal;
        }

        /// <summary>
        /// Exposes list metadata to custom commands as strings. When no list is loaded the
        /// dictionary is empty; otherwise it holds ten fixed keys, from WebId to ListTitle.
        /// </summary>
        public Dictionary<string, string> GetCustomCommandProperties()
        {
            Dictionary<string, string> fileProp = new();

            if (ItemData?.Items?.List is not null)
            {
                fileProp.Add("WebId", ItemData.Items.List.webID.ToString());
                fileProp.Add("ParentWebUrl", ItemData.Items.List.ParentWebURL.ToString());
                fileProp.Add("ListId", ItemData.Items.List.Id.ToString());
                fileProp.Add("ListUrl", ItemData.Items.List.ListUrl.ToString());
                fileProp.Add("ListName", ItemData.Items.List.Name.ToString());
                fileProp.Add("RequireCheckout", ItemData.Items.List.RequireCheckout.ToString());
                fileProp.Add("EnableFolderCreation", ItemData.Items.List.EnableFolderCreation.ToString());
                fileProp.Add("EnableMinorVersion", ItemData.Items.List.EnableMinorVersion.ToString());
                fileProp.Add("EnableVersioning", ItemData.Items.List.EnableVersioning.ToString());
                fileProp.Add("ListTitle", ItemData.Items.List.Title.ToString());
            }

            return fileProp;
        }

        /// <summary>
        /// Runs the remote command through DispatcherUtility, and only when the command accepts
        /// this list as a valid Item-category context.
        /// </summary>
        public void OnCommandExecuted(object sender, RemoteCommand command)
        {
            DispatcherUtility.Invoke(new Action(() =>
            {
                if (command.IsContextValid(this, CommandCategory.Item))
                {
                    command.Execute(this);
                }
            }));
        }

        #endregion
    }
}
