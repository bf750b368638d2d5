/*
 * Finishes a file-list load for FileList. While holding ItemLoadLock, it binds the default view of
 * the loaded item collection to FilesListView and reselects the items the user had selected
 * before. It then either switches picture libraries to a tile view or builds grid columns for the
 * kind of data that was loaded. Recent, shared, search, recycle bin and SharePoint list data each
 * get their own column set, and SharePoint cells bind through Fields[key].DisplayValue with a
 * culture taken from the items or fetched from the local service. Columns get their stored widths
 * from DMFSettings and report resizes through hdr_SizeChanged, and a finally block clears the
 * loading flags and raises DataLoadedHandlerComplete.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Fluent;
using RallaVik.DMF.Types;
using System.ComponentModel;
using System.Web;
using System.Xml.Linq;
using System.Windows.Media.Animation;
using Microsoft.SharePoint.Client.Taxonomy;
using RallaVik.DMF.WPFExtensions.Search;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Input;
using System.IO;
using RallaVik.SharePoint.Types;
using RallaVik.DMF.WPFExtensions.CellControls;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.WPFExtensions.Converters;
using Newtonsoft.Json;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Utilities;
using System.Reactive.Subjects;
using RallaVik.DMF.WPFExtensions.Interfaces;
using Microsoft.VisualStudio.Threading;
using RallaVik.DMF.Cache;
using Microsoft.Web.WebView2.Core;

namespace RallaVik.DMF.WPFExtensions
{
    public sealed partial class FileList : UserControl, IRetriable, IDisposable, IDMFFileList, INotifyPropertyChanged
    {
        /// <summary>
        /// Runs after a load has produced ItemData and wires the result into the UI. There are two
        /// early returns: one when there are no items, and one when the result carries another
        /// CorrelationId. Both still pass through the finally block, so DataLoading, CanSort and
        /// EnableExpanders are reset and DataLoadedHandlerComplete is raised. An early return skips
        /// only the grid building, the paging panel, the info panel and the RecycleBinItemsLoaded
        /// steps.
        /// </summary>
        private void DataLoadedHandler()
        {
            // Other code that locks ItemLoadLock waits until this whole method has finished,
            // including the local service calls made while the SharePoint columns are built.
            lock (ItemLoadLock)
            {
                // These two calls sit outside the try, so an exception from them leaves the method
                // before the finally block resets the loading flags. PopulateNewButtonDropdownMenu
                // receives ItemData before ItemData is checked for null.
                PopulateNewButtonDropdownMenu(ItemData);
                HideProgressSpinner();

                try
                {
                    // Refresh is re-enabled on every path that reaches the try, including the
                    // early returns below.
                    IsRefreshButtonEnabled = true;

                    // With nothing to show there are no columns to reset. Returning here skips
                    // binding and column building, but the finally block still runs.
                    if (ItemData == null || (ItemData != null && ItemData.Items == null))
                    {
                        IsResetColumnsButtonEnabled = false;
                        return;
                    }

                    // Reset Columns is offered only when at least one item arrived; for example,
                    // an empty library leaves it disabled.
                    IsResetColumnsButtonEnabled = ItemData.Items.ItemsCollection.Any();

                    // A result tagged with a CorrelationId other than this control's current one
                    // is discarded without touching the list. A result whose CorrelationId is null
                    // is accepted.
                    if (ItemData.Items.CorrelationId != null && ItemData.Items.CorrelationId != CorrelationId)
                    {
                        return;
                    }

                    //set to true to allow the grid view's column headers to be disabled during the data load
                    //this prevents the grid being sorted while items are loading
                    DataLoading = true;

                    var view = CollectionViewSource.GetDefaultView(ItemData.Items.ItemsCollection);
                    // Grouping is applied only when the view has no group descriptions yet, so
                    // reloading the same collection does not stack duplicate groupings.
                    // Convert.ToInt32 turns a null CultureID into 0, while a non-numeric CultureID
                    // throws and lands in the outer catch.
                    if (view.GroupDescriptions.Count == 0 &&
                        ItemData.Items.GroupBy != null &&
                        ItemData.Items.GroupBy.IsValid)
                    {
                        HandleGroupBy(view, Convert.ToInt32(ItemData.Items.CultureID));
                    }

                    // The default view is fetched again after grouping and handed to
                    // FilesListView, so the list shows the view that HandleGroupBy configured.
                    view = CollectionViewSource.GetDefaultView(ItemData.Items.ItemsCollection);
                    FilesListView.ItemsSource = view;

                    // Restores the selection the user had before the reload. Any failure here is
                    // only traced as a warning, so column building still goes ahead.
                    if (ItemData?.Items?.SelectedUIItems != null)
                    {
                        try
                        {
                            // Both collections must be non-empty, because the container comparison
                            // reads their first elements.
                            if (ItemData.Items.ItemsCollection.Count > 0 && ItemData.Items.SelectedUIItems.Count > 0 )
                            {
                              // The current selection is cleared only when the first loaded item
                              // and the first remembered item have the same URL-decoded
                              // ContainerPath. Otherwise the new matches are added to whatever is
                              // already selected. Decoding makes "Doc%20Lib" and "Doc Lib" compare
                              // equal.
                              if (HttpUtility.UrlDecode(ItemData.Items.ItemsCollection[0].ContainerPath) ==
                                  HttpUtility.UrlDecode(ItemData.Items.SelectedUIItems[0].ContainerPath))
                              {
                                FilesListView.SelectedItems.Clear();
                              }

                              // An item is reselected when its URL-decoded FullFilePath equals
                              // that of any remembered item. This match is exact and
                              // case-sensitive, unlike the scroll lookup below.
                              var selectedItems =
                                FilesListView.Items.Cast<FileListItem>()
                                              .Where(p => ItemData.Items.SelectedUIItems
                                              .FirstOrDefault(i =>HttpUtility.UrlDecode(i.FullFilePath) == HttpUtility.UrlDecode(p.FullFilePath)) != null).ToList();
                              if (selectedItems != null && selectedItems.Count > 0)
                                {
                                    selectedItems.ForEach(i => FilesListView.SelectedItems.Add(i));
                                    if (FilesListView.SelectedItems.Count > 0)
                                    {
                                        // Scrolls the first selected item into view. Paths are
                                        // URL-decoded, trimmed of slashes and lowercased, so
                                        // "/Sites/A/Doc%20Lib/x.docx/" matches "sites/a/doc
                                        // lib/x.docx". ContainerFromItem returns null for items
                                        // whose row has not been generated, such as rows
                                        // virtualized off screen, and those items are passed over.
                                        foreach (var item in FilesListView.ItemContainerGenerator.Items)
                                        {
                                            if (HttpUtility.UrlDecode(((FileListItem)item).FullFilePath).Trim('/').ToLowerInvariant() == HttpUtility.UrlDecode((FilesListView.SelectedItems[0] as FileListItem).FullFilePath).Trim('/').ToLowerInvariant() &&
                                                FilesListView.ItemContainerGenerator.ContainerFromItem(item) != null)
                                            {
                                                ((FilesListView.ItemContainerGenerator.ContainerFromItem(item)) as ListViewItem).BringIntoView();
                                                break;
                                            }
                                        }
                                    }
                                    
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            DMFUtilities.Trace.WriteWarning($"Unable to reselect selected items in the filelist - {e.ToString()}");
                        }                        
                    }

                    // Set when the existing grid columns no longer match the field mappings and
                    // must be rebuilt.
                    bool addColumns = false;

                    //set the item template grid view columns
                    SharePointFileListData sharepointData = ItemData as SharePointFileListData;

                    // itemFilter is handed to every ColumnHeaderValue below. spItemFilter is
                    // non-null only for SharePoint list filters, and it feeds the rebuild test
                    // further down.
                    ItemFilter itemFilter = ItemData.CurrentItemFilter;
                    SPListFilter spItemFilter = itemFilter as SPListFilter;

                    // This cast yields the same object as sharepointData. For any data that is not
                    // SharePoint list data, currentItems, currentList and availableView end up
                    // null.
                    SharePointFileListData sharepointFileListData = ItemData as SharePointFileListData;
                    IDMFItemsCollection currentItems = sharepointFileListData?.Items;
                    ImvSpList currentList = currentItems?.List;
                    var currentViewName = currentItems?.ViewName ?? string.Empty;
                    // The current view is matched to an available view by exact, case-sensitive
                    // title. When no title matches, BaseViewId falls back to -1, which counts as
                    // generic, as do base ids 6 and 2.
                    var availableView = sharepointFileListData?.AvailableViews.FirstOrDefault(v => !string.IsNullOrWhiteSpace(v.Title) && currentViewName.Equals(v.Title));
                    var currentViewBaseViewId = availableView?.BaseViewId ?? -1;
                    bool isGenericList = currentViewBaseViewId < 0 || currentViewBaseViewId == 6 || currentViewBaseViewId == 2;

                    // A picture library shown in a generic view switches to the tile view with
                    // every item flagged as a thumbnail, and no grid columns are built in that
                    // case. The flags are set while iterating a snapshot list of the items.
                    if (currentList != null && currentList.IsPictureLibrary && isGenericList)
                    {
                        currentItems?.ItemsCollection.ToList().ForEach(i => i.IsThumbnailItem = true);
                        FilesListView.View = FindResource("FileListView_TileView") as ViewBase;
                    }
                    else
                    {
                        // Any other data clears the thumbnail flag, so items that were tiles in a
                        // previous load render as rows.
                        currentItems?.ItemsCollection.ToList().ForEach(i => i.IsThumbnailItem = false);
                        DefaultGridView defaultGridView = FilesListView.View as DefaultGridView;

                        // The grid view resource is installed only when the list is not already
                        // showing a DefaultGridView. CollectionChanged is subscribed at that
                        // moment, so a grid that is already in place is not subscribed again on
                        // each load.
                        if (defaultGridView == null)
                        {
                            defaultGridView = FindResource("FileListView_DefaultGridView") as DefaultGridView;
                            defaultGridView.Columns.CollectionChanged += FilesListView_CollectionChanged;

                            FilesListView.View = defaultGridView;
                        }

                        // When columns already exist, a rebuild is needed if some mapping name has
                        // no header with that text, or if some header other than Type has no
                        // mapping. For example, mappings Name and Modified against columns Type,
                        // Name and Modified need no rebuild; adding a Size mapping sets
                        // addColumns.
                        if (defaultGridView.Columns.Count > 0)
                        {
                            foreach (var col in ItemData.Items.FieldNameMappings.Values)
                            {
                                if (!defaultGridView.Columns.Where(p => p.Header.ToString() == col.Name.ToString()).Any())
                                {
                                    addColumns = true;
                                    break;
                                }
                            }

                            if (!addColumns)
                            {
                                foreach (var col in defaultGridView.Columns)
                                {
                                    if (col.Header.ToString() != "Type" && !ItemData.Items.FieldNameMappings.Values.Where(p => p.Name.ToString() == col.Header.ToString()).Any())
                                    {
                                        addColumns = true;
                                        break;
                                    }
                                }
                            }
                        }

                        // && binds tighter than ||. So this line also forces a rebuild when a
                        // SharePoint load returned zero items while column filters are active and
                        // columns exist. When the grid has no columns at all, the build below runs
                        // regardless.
                        addColumns = addColumns || sharepointData?.Items?.ItemsCollection?.Count == 0 && spItemFilter != null && spItemFilter.ColumnFilters.Any() && defaultGridView.Columns.Count > 0;
                        // Otherwise the existing columns, widths and header hooks are kept, and
                        // only a warning is traced.
                        if (!addColumns && defaultGridView.Columns.Count > 0)
                        {
                            DMFUtilities.Trace.WriteWarning($"DataLoadedHandler - Columns are already added");
                        }
                        else
                        {
                            // Data that is not SharePoint list data gets a column set chosen by
                            // its concrete type. A type that matches none of the branches below
                            // leaves the grid unchanged.
                            if (sharepointData == null)
                            {
                                // create columns for recent files
                                if (ItemData is RecentFilesData)
                                {
                                    // Recent files columns are rebuilt from scratch: an icon
                                    // column, four fixed columns, then one column per field
                                    // mapping.
                                    if (defaultGridView.Columns.Count > 0)
                                    {
                                        defaultGridView.Columns.Clear();
                                    }

                                    GridViewColumnHeader columnHeader = null;
                                    GridViewColumn gvColumn = null;
                                    //Icon
                                    Binding docIconFieldBinding = new Binding();
                                    docIconFieldBinding.Converter = new SlimListItemPropertyObjectConverter();
                                    docIconFieldBinding.ConverterParameter = "DocIcon"; //FieldName
                                    columnHeader = new GridViewColumnHeader();
                                    columnHeader.Content = new ColumnHeaderValue("Type", "DocIcon", itemFilter);
                                    columnHeader.Click += SortClick;
                                    gvColumn = new GridViewColumn
                                    {
                                        Header = columnHeader,
                                        CellTemplate = (DataTemplate)FindResource("GridViewFileIconDataTemplate"),
                                    };
                                    //End Icon
                                    AddColumnToGridView(defaultGridView, gvColumn);

                                    // create static columns
                                    var columnControls = new Dictionary<string, string>()
                                             {
                                                 {"FileName", "Name"},
                                                 {"LastAccessed", "Last Used"},
                                                 {"SitePath", "Site"},
                                                 {"ContainerPath", "Library"}
                                             };

                                    // Each key names the field that
                                    // SlimListItemPropertyObjectConverter reads and that the
                                    // header sorts on. Each value is the header text; for example,
                                    // key LastAccessed is shown as Last Used.
                                    foreach (var columnControl in columnControls)
                                    {
                                        Binding fieldBinding = new Binding();
                                        fieldBinding.Converter = new SlimListItemPropertyObjectConverter();
                                        fieldBinding.ConverterParameter = columnControl.Key; //FieldName
                                        fieldBinding.Mode = BindingMode.OneWay;

                                        columnHeader = new GridViewColumnHeader();
                                        columnHeader.Content = new ColumnHeaderValue(columnControl.Value, columnControl.Key, itemFilter);
                                        columnHeader.Click += SortClick;

                                        gvColumn = new GridViewColumn
                                        {
                                            Header = columnHeader,
                                            CellTemplate = CreateGridCellTextBlockDataTemplate(fieldBinding, System.Windows.HorizontalAlignment.Left)
                                        };

                                        AddColumnToGridView(defaultGridView, gvColumn);
                                    }

                                    // create dynamic columns
                                    foreach (var mapping in ItemData.Items.FieldNameMappings)
                                    {
                                        // Dynamic columns pass the mapping key to the converter.
                                        // With ConverterCulture left null, WPF hands the converter
                                        // the culture from the target element's Language.
                                        Binding fieldBinding = new Binding();
                                        fieldBinding.Converter = new SlimListItemPropertyObjectConverter();
                                        fieldBinding.ConverterParameter = mapping.Key; //FieldName
                                        fieldBinding.Mode = BindingMode.OneWay;
                                        fieldBinding.ConverterCulture = null;

                                        columnHeader = new GridViewColumnHeader();
                                        columnHeader.Content = new ColumnHeaderValue(mapping.Value.Name, mapping.Value.InternalName, itemFilter);
                                        // Note fields get no sort handler. Other recent-files
                                        // fields sort through CustomRecentFilesColumnSortClick,
                                        // while the fixed columns above use SortClick.
                                        if (mapping.Value.SourceType.ToLowerInvariant() != "note")
                                        {
                                            columnHeader.Click += CustomRecentFilesColumnSortClick;
                                        }

                                        // Only the FileSizeDisplay field, compared ignoring case,
                                        // is right-aligned.
                                        var alignment = mapping.Value.InternalName.Equals("FileSizeDisplay", StringComparison.OrdinalIgnoreCase) ? HorizontalAlignment.Right : HorizontalAlignment.Left;

                                        gvColumn = new GridViewColumn
                                        {
                                            Header = columnHeader,
                                            CellTemplate = CreateGridCellTextBlockDataTemplate(fieldBinding, alignment),
                                            HeaderTemplate = Resources["SimpleColumnHeaderTemplate"] as DataTemplate
                                        };

                                        AddColumnToGridView(defaultGridView, gvColumn);
                                    }
                                }
                                else if (ItemData is SharedFilesData)
                                {
                                    // Shared files build their columns in
                                    // CreateColumnsForSharedFilesData.
                                    CreateColumnsForSharedFilesData(defaultGridView, itemFilter);
                                }
                                else if (ItemData is SearchResultsData)
                                {
                                    // Search columns are always cleared first. A search with no
                                    // hits therefore ends up with an empty grid, and its item
                                    // count text is replaced by the no-results message.
                                    defaultGridView.Columns.Clear();


                                    SearchResultsData data = ItemData as SearchResultsData;
                                    if (data.SearchTotalCount <= 0)
                                    {
                                        ItemData.ItemCount = DMFUtilities.DMFLanguageCentre.noSearchResults();
                                    }
                                    else
                                    {
                                        GridViewColumnHeader columnHeader = null;
                                        GridViewColumn gvColumn = null;
                                        //Icon
                                        columnHeader = new GridViewColumnHeader();
                                        columnHeader.Content = new ColumnHeaderValue("Type", "DocIcon", itemFilter);
                                        columnHeader.Click += SortClick;
                                        gvColumn = new GridViewColumn
                                        {
                                            Header = columnHeader,
                                            CellTemplate = (DataTemplate)FindResource("GridViewFileIconDataTemplate")
                                        };
                                        // The icon column is added directly rather than through
                                        // AddColumnToGridView. It then gets the simple header
                                        // template, its stored width and its SizeChanged hook.
                                        defaultGridView.Columns.Add(gvColumn);

                                        gvColumn.HeaderTemplate = Resources["SimpleColumnHeaderTemplate"] as DataTemplate;

                                        // Stored widths are keyed by the string form of the
                                        // header's Content, which is a ColumnHeaderValue here. The
                                        // lookup therefore depends on what
                                        // ColumnHeaderValue.ToString returns.
                                        if (DMFUtilities.DMFSettings.Current.ColumnWidths.Value
                                            .ContainsKey(
                                                ((GridViewColumnHeader)gvColumn.Header).Content.ToString()))
                                        {
                                            gvColumn.Width =
                                                DMFUtilities.DMFSettings.Current.ColumnWidths.Value[
                                                    ((GridViewColumnHeader)gvColumn.Header).Content.ToString()];
                                        }

                                        ((GridViewColumnHeader)gvColumn.Header).SizeChanged += hdr_SizeChanged;
                                        //End Icon
                                        foreach (KeyValuePair<string, RallaVik.DMF.Types.FileItemField> mapping in data.Items.FieldNameMappings)
                                        {
                                            var mapKey = mapping.Key;
                                            // The cast expects the current filter to be a
                                            // SearchFilter. The SelectedFields of its mask decide
                                            // hiding and alignment for each mapped field.
                                            var searchScope = ((ItemData.CurrentItemFilter as SearchFilter).Mask.SelectedFields);

                                            // Mappings marked hidden in the search mask are
                                            // skipped, as is the docicon mapping in any casing.
                                            if (!searchScope.Any(i => i.Key.Equals(mapKey, StringComparison.OrdinalIgnoreCase) && i.Value.Hidden) && !mapping.Key.Equals("docicon", StringComparison.OrdinalIgnoreCase))
                                            {
                                                // At this point gvColumn still refers to the column
                                                // added before this iteration (the icon column on
                                                // the first pass). The stored width and SizeChanged
                                                // hook are therefore applied to that earlier column.
                                                if (DMFUtilities.DMFSettings.Current.ColumnWidths.Value.ContainsKey(((GridViewColumnHeader)gvColumn.Header).Content.ToString()))
                                                {
                                                    gvColumn.Width = DMFUtilities.DMFSettings.Current.ColumnWidths.Value[((GridViewColumnHeader)gvColumn.Header).Content.ToString()];
                                                }

                                                ((GridViewColumnHeader)gvColumn.Header).SizeChanged += hdr_SizeChanged;

                                                if (mapping.Key != "DocIcon")
                                                {
                                                    columnHeader = new GridViewColumnHeader();
                                                    // A non-empty Name becomes the header text as it is.
                                                    // When both Name and InternalName are empty, the
                                                    // mapping produces no column and the header created
                                                    // above is dropped.
                                                    if (!string.IsNullOrEmpty(mapping.Value.Name))
                                                    {
                                                        columnHeader.Content = new ColumnHeaderValue(mapping.Value.Name, mapping.Value.InternalName, itemFilter);
                                                    }
                                                    else if (string.IsNullOrEmpty(mapping.Value.InternalName))
                                                    {
                                                        continue;
                                                    }
                                                    else
                                                    {
                                                        // When only an InternalName exists, every occurrence
                                                        // of ows_ is removed from it; for example, ows_Title
                                                        // becomes Title for the header's internal name.
                                                        var internalName = mapping.Value.InternalName.StartsWith("ows_") ? mapping.Value.InternalName.Replace("ows_", "") : mapping.Value.InternalName;
                                                        columnHeader.Content = new ColumnHeaderValue(mapping.Value.Name, internalName, itemFilter);
                                                    }

                                                    // Note fields are not sortable; every other search
                                                    // column sorts through SortClick.
                                                    if (!mapping.Value.SourceType.Equals("note", StringComparison.OrdinalIgnoreCase))
                                                    {
                                                        columnHeader.Click += SortClick;

                                                    }

                                                    // A column is right-aligned when its search mask
                                                    // entry has the type Size, compared ignoring case.
                                                    var alignment = searchScope.Any(i => i.Key.Equals(mapKey, StringComparison.OrdinalIgnoreCase) && i.Value.Type.Equals("Size", StringComparison.OrdinalIgnoreCase)) ? HorizontalAlignment.Right
                                                          : HorizontalAlignment.Left;

                                                    gvColumn = new GridViewColumn
                                                    {
                                                        Header = columnHeader,
                                                        CellTemplate = CreateCellDataTemplate(mapKey, itemFilter, alignment),
                                                        HeaderTemplate =
                                                        Resources["SimpleColumnHeaderTemplate"] as DataTemplate
                                                    };
                                                    defaultGridView.Columns.Add(gvColumn);
                                                }
                                            }
                                        }
                                    }
                                }
                                else if (ItemData is RecycledFilesData)
                                {
                                    // Recycle bin columns are rebuilt from scratch: a disabled
                                    // icon column, five fixed columns, then one column per
                                    // mapping.
                                    if (defaultGridView.Columns.Count > 0)
                                    {
                                        defaultGridView.Columns.Clear();
                                    }

                                    GridViewColumnHeader columnHeader = null;
                                    //Icon
                                    Binding docIconFieldBinding = new Binding();
                                    docIconFieldBinding.Converter = new SlimListItemPropertyObjectConverter();
                                    docIconFieldBinding.ConverterParameter = "DocIcon"; //FieldName
                                    columnHeader = new GridViewColumnHeader();
                                    columnHeader.Content = new ColumnHeaderValue("Type", "DocIcon", itemFilter);
                                    columnHeader.IsEnabled = false;      //to disable the columns on Recycle Bin
                                    GridViewColumn gvColumn = new GridViewColumn
                                    {
                                        Header = columnHeader,
                                        CellTemplate = (DataTemplate)FindResource("GridViewFileIconDataTemplate")
                                    };
                                    //End Icon
                                    AddColumnToGridView(defaultGridView, gvColumn);

                                    // create static columns
                                    var recycleBincolumnControls = new Dictionary<string, string>()
                                    {
                                        {"Title", "Name"},
                                        {"DirName", "Original Location"},
                                        {"AuthorName", "Created By"},
                                        {"DeletedDate", "Deleted"},
                                        {"Size", "Size"}
                                    };

                                    foreach (var columnControl in recycleBincolumnControls)
                                    {
                                        Binding fieldBinding = new Binding();
                                        fieldBinding.Converter = new SlimListItemPropertyObjectConverter();
                                        fieldBinding.ConverterParameter = columnControl.Key; //FieldName
                                        fieldBinding.Mode = BindingMode.OneWay;

                                        columnHeader = new GridViewColumnHeader();
                                        columnHeader.Content = new ColumnHeaderValue(columnControl.Value, columnControl.Key, itemFilter);
                                        columnHeader.Click += SortClick;

                                        // Among the fixed columns only Size is right-aligned, and
                                        // that key is compared case-sensitively.
                                        var alignment = columnControl.Key.Equals("Size") ? HorizontalAlignment.Right : HorizontalAlignment.Left;
                                        gvColumn = new GridViewColumn
                                        {
                                            Header = columnHeader,
                                            CellTemplate = CreateGridCellTextBlockDataTemplate(fieldBinding, alignment)
                                        };

                                        AddColumnToGridView(defaultGridView, gvColumn);
                                    }

                                    // create dynamic columns
                                    foreach (var mapping in ItemData.Items.FieldNameMappings.Select(m => m.Value))
                                    {
                                        // Unlike the recent files columns, these pass the
                                        // mapping's display Name to the converter rather than its
                                        // key.
                                        Binding fieldBinding = new Binding();
                                        fieldBinding.Converter = new SlimListItemPropertyObjectConverter();
                                        fieldBinding.ConverterParameter = mapping.Name; //FieldName
                                        fieldBinding.Mode = BindingMode.OneWay;

                                        columnHeader = new GridViewColumnHeader();
                                        columnHeader.Content = new ColumnHeaderValue(mapping.Name, mapping.InternalName, itemFilter);
                                        // The note check here has no lasting effect, because the
                                        // loop below gives every header SortClick.
                                        if (mapping.SourceType.ToLowerInvariant() != "note")
                                        {
                                            columnHeader.Click += SortClick;
                                        }

                                        var alignment = mapping.InternalName.Equals("FileSizeDisplay", StringComparison.OrdinalIgnoreCase) ? HorizontalAlignment.Right : HorizontalAlignment.Left;
                                        gvColumn = new GridViewColumn
                                        {
                                            Header = columnHeader,
                                            CellTemplate = CreateGridCellTextBlockDataTemplate(fieldBinding, alignment)
                                        };

                                        AddColumnToGridView(defaultGridView, gvColumn);
                                    }

                                    // Every header ends up with SortClick exactly once, including
                                    // headers that were given it above.
                                    foreach (GridViewColumn item in defaultGridView.Columns)
                                    {
                                        // Removing the handler first does nothing for headers that
                                        // never had it, such as the icon header, and those headers
                                        // then receive it.
                                        var header = item.Header as GridViewColumnHeader;
                                        if (header != null)
                                        {
                                            header.Click -= SortClick;
                                            header.Click += SortClick;
                                        }

                                        //Apply the header template to the sorted column.
                                        RecycledItemFilter currentItemFilter = ItemData.CurrentItemFilter as RecycledItemFilter;
                                        // The sorted column is found by comparing the filter's
                                        // OrderBy with the string form of the header's Content.
                                        // Only a matching column is given
                                        // SimpleColumnHeaderTemplate.
                                        if (ItemData.CurrentItemFilter != null && !string.IsNullOrEmpty(currentItemFilter.OrderBy) && currentItemFilter.OrderBy == header.Content.ToString())
                                        {
                                            item.HeaderTemplate = Resources["SimpleColumnHeaderTemplate"] as DataTemplate;
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // For SharePoint list data the columns are always rebuilt, and
                                // cell values are formatted with the web's culture.
                                int lcid;

                                defaultGridView.Columns.Clear();
                                CultureInfo webCultureInfo = System.Globalization.CultureInfo.CurrentCulture;

                                // A positive numeric CultureID already on the items is used
                                // directly. Passing false to CultureInfo ignores the user's
                                // regional overrides, so dates and numbers follow the site locale
                                // settings as defined.
                                if (!string.IsNullOrWhiteSpace(currentItems.CultureID) &&
                                    int.TryParse(ItemData.Items.CultureID, NumberStyles.Integer, CultureInfo.InvariantCulture, out lcid) && lcid > 0)
                                {
                                    webCultureInfo = new System.Globalization.CultureInfo(lcid, false);
                                }
                                else
                                {
                                    // Otherwise the local service is asked for the culture of the
                                    // list's web. A parsable lcid attribute is written back to
                                    // Items.CultureID, which lets the next load of this data take
                                    // the branch above. If the service returns nothing usable, the
                                    // current culture stays in place.
                                    LocalServiceClient.LocalServiceNoCallback.RunOnChannel<ILocalDMFServiceNoCallBack>(proxy =>
                                    {
                                        XElement xelement = proxy.GetServerCultureInfo(ItemData.Items.List.WebUrl);
                                        if (xelement != null)
                                        {
                                            var lcidAttribute = xelement.Attribute("lcid");

                                            if (lcidAttribute != null &&
                                            !string.IsNullOrWhiteSpace(lcidAttribute.Value) && int.TryParse(lcidAttribute.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, out lcid))
                                            {
                                                ItemData.Items.CultureID = lcidAttribute.Value;
                                                webCultureInfo = new System.Globalization.CultureInfo(lcid, false);
                                            }
                                        }
                                    });
                                }

                                foreach (var mapping in currentItems.FieldNameMappings)
                                {
                                    // A missing list stops column building and leaves the grid
                                    // empty.
                                    if (currentItems == null || currentList == null)
                                    {
                                        break;
                                    }
                                    // Hidden fields get no column.
                                    if (!mapping.Value.Hidden)
                                    {
                                        // if it's a thumbnail view, ignore any non-user fields (create, model, etc)
                                        if (!currentList.IsPictureLibrary || !mapping.Value.IsSharePointInternalField)
                                        {
                                            // Cells read the field's display text; for example,
                                            // mapping key Modified binds to
                                            // Fields[Modified].DisplayValue.
                                            Binding fieldBinding = new Binding();
                                            fieldBinding.Path = new PropertyPath("Fields[" + mapping.Key + "].DisplayValue");
                                            fieldBinding.Converter = new PropertyObjectConverter();
                                            // Each column is built in its own try. A field that
                                            // fails is traced as a warning and skipped, while the
                                            // remaining columns are still added.
                                            try
                                            {
                                                // The field definition is found by comparing its Id
                                                // with the mapping ID as lowercase strings. Items
                                                // must be a DMFLiteItemsCollection; any other
                                                // collection makes the cast throw, and the catch
                                                // below turns that into a skipped column.
                                                var field = ((DMFLiteItemsCollection)sharepointData.Items).Fields
                                                  .Select(p => new { p, idAttribute = p.Id })
                                                  .Where(a => a.idAttribute.ToString().ToLowerInvariant() == mapping.Value.ID.ToString().ToLowerInvariant())
                                                  .Select(a => a.p);

                                                // For datetime fields the server culture is fetched
                                                // once per datetime column, using the SitePath of
                                                // the first item that is not a DummyFileListItem.
                                                // When every item is a dummy, or the service returns
                                                // nothing, the field's LCID falls back to the
                                                // current culture. A failure here is traced as an
                                                // error, but the column is still built.
                                                if (field.FirstOrDefault() != null && field.FirstOrDefault().Type.ToLowerInvariant() == "datetime")
                                                {
                                                    try
                                                    {
                                                        XElement cultureXelement = null;

                                                        if (currentItems.ItemsCollection.Any(i => !(i is DummyFileListItem)))
                                                        {
                                                            LocalServiceClient.LocalServiceNoCallback.RunOnChannel<ILocalDMFServiceNoCallBack>(proxy =>
                                                            {
                                                                cultureXelement = proxy.GetServerCultureInfo(
                                                                                    currentItems.ItemsCollection
                                                                                    .FirstOrDefault(i => !(i is DummyFileListItem)).SitePath
                                                                                    .Trim('/').ToLowerInvariant());
                                                            });
                                                        }

                                                        field.FirstOrDefault().LCID = cultureXelement != null ? Convert.ToInt32(cultureXelement.Attribute("lcid").Value) : CultureInfo.CurrentCulture.LCID;
                                                    }
                                                    catch (Exception e)
                                                    {
                                                        DMFUtilities.Trace.WriteError(e.ToString());
                                                    }
                                                }

                                                // The resolved web culture and the field definition
                                                // reach PropertyObjectConverter through the binding.
                                                // The field is null when no definition matched.
                                                fieldBinding.ConverterCulture = webCultureInfo;
                                                fieldBinding.ConverterParameter = field.FirstOrDefault();
                                                fieldBinding.Mode = BindingMode.OneWay;

                                                GridViewColumnHeader columnHeader = new GridViewColumnHeader();
                                                columnHeader.Content = new ColumnHeaderValue(mapping.Value.Name, mapping.Value.InternalName, itemFilter);

                                                // Note fields are not sortable; all other SharePoint
                                                // columns sort through SortClick.
                                                if (mapping.Value.SourceType.ToLowerInvariant() != "note")
                                                {
                                                    columnHeader.Click += SortClick;
                                                }

                                                GridViewColumn gvColumn;
                                                // A few field keys get dedicated templates; every
                                                // other field is handled according to its field
                                                // type.
                                                switch (mapping.Key)
                                                {
                                                    case "DocIcon":
                                                        gvColumn = new GridViewColumn
                                                        {
                                                            Header = columnHeader,
                                                            CellTemplate = (DataTemplate)FindResource("GridViewFileIconDataTemplate")
                                                        };
                                                        break;
                                                    // AverageRating uses its own binding with
                                                    // DecimalFormatterConverter, so it carries neither
                                                    // the web culture nor the field definition.
                                                    case "AverageRating":
                                                        Binding decimalRating = new Binding
                                                        {
                                                            Path = new PropertyPath("Fields[" + mapping.Key + "].DisplayValue"),
                                                            Converter = new DecimalFormatterConverter(),
                                                            Mode = BindingMode.OneWay
                                                        };

                                                        gvColumn = new GridViewColumn
                                                        {
                                                            Header = columnHeader,
                                                            CellTemplate = CreateGridCellTextBlockDataTemplate(decimalRating)
                                                        };
                                                        break;
                                                    // The document id URL also uses a separate binding,
                                                    // formatted by DocIdUrlFormatterConverter without
                                                    // the web culture or the field definition.
                                                    case "_dlc_DocIdUrl":
                                                        Binding docIdUrl = new Binding
                                                        {
                                                            Path = new PropertyPath("Fields[" + mapping.Key + "].DisplayValue"),
                                                            Converter = new DocIdUrlFormatterConverter(),
                                                            Mode = BindingMode.OneWay
                                                        };

                                                        gvColumn = new GridViewColumn
                                                        {
                                                            Header = columnHeader,
                                                            CellTemplate = CreateGridCellTextBlockDataTemplate(docIdUrl)
                                                        };
                                                        break;
                                                    // File size keeps the culture-aware binding and is
                                                    // right-aligned.
                                                    case "FileSizeDisplay":
                                                        gvColumn = new GridViewColumn
                                                        {
                                                            Header = columnHeader,
                                                            CellTemplate = CreateGridCellTextBlockDataTemplate(fieldBinding, HorizontalAlignment.Right)
                                                        };
                                                        break;
                                                    default:
                                                        switch (mapping.Value.Type)
                                                        {
                                                            // DmfCustom fields replace the header content with
                                                            // the title from InternalCustomFields and keep Name
                                                            // as the internal name. The SortClick hooked above
                                                            // stays on the header.
                                                            case "DmfCustom":
                                                                columnHeader.Content = new ColumnHeaderValue(InternalCustomFields.GetFieldTitle(mapping.Value.Name), mapping.Value.Name, itemFilter);
                                                                gvColumn = new GridViewColumn
                                                                {
                                                                    Header = columnHeader,
                                                                    CellTemplate = CreateGridCellTextBlockDataTemplate(fieldBinding)
                                                                };
                                                                break;
                                                            // URL fields bind the whole field object rather than
                                                            // its DisplayValue, so UrlControl receives the field
                                                            // itself.
                                                            case "URL":
                                                                gvColumn = new GridViewColumn
                                                                {
                                                                    Header = columnHeader,
                                                                    CellTemplate = CreateCustomControlDataTemplate<UrlControl>(new Binding() { Path = new PropertyPath("Fields[" + mapping.Key + "]"), Mode = BindingMode.OneWay })
                                                                };
                                                                break;
                                                            default:
                                                                gvColumn = new GridViewColumn
                                                                {
                                                                    Header = columnHeader,
                                                                    CellTemplate = CreateGridCellTextBlockDataTemplate(fieldBinding)
                                                                };
                                                                break;
                                                        }
                                                        break;
                                                }

                                                // SharePoint columns use BrowseColumnHeaderTemplate
                                                // instead of the simple header template that the
                                                // other data types use.
                                                defaultGridView.Columns.Add(gvColumn);

                                                gvColumn.HeaderTemplate = Resources["BrowseColumnHeaderTemplate"] as DataTemplate;

                                                // A width saved under this header's text is
                                                // reapplied, and SizeChanged is hooked to
                                                // hdr_SizeChanged once the column is in the grid.
                                                if (DMFUtilities.DMFSettings.Current.ColumnWidths.Value
                                                  .ContainsKey(
                                                    ((GridViewColumnHeader)gvColumn.Header).Content.ToString()))
                                                {
                                                    gvColumn.Width =
                                                      DMFUtilities.DMFSettings.Current.ColumnWidths.Value[
                                                        ((GridViewColumnHeader)gvColumn.Header).Content.ToString()];
                                                }

                                                ((GridViewColumnHeader)gvColumn.Header).SizeChanged += hdr_SizeChanged;
                                            }
                                            catch (Exception e)
                                            {
                                                DMFUtilities.Trace.WriteWarning("Error binding column. " + e.ToString());
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    // Reached only when the try completes without an early return. The paging
                    // panel is shown, and the info panel and the views collection are refreshed.
                    PagingPanel.Visibility = Visibility.Visible;
                    UpdateInfoPanelState();
                    UpdateViewsCollection();

                    // Recycle bin data also raises RecycleBinItemsLoaded for listeners.
                    if (ItemData is RecycledFilesData)
                    {
                        this.RaiseEvent(new RoutedEventArgs(RecycleBinItemsLoaded, this));
                    }
                }
                catch (Exception ex)
                {
                    // The views collection is refreshed even on failure. The error is traced and a
                    // generic error box is shown, and the finally block still resets state.
                    UpdateViewsCollection();
                    DMFUtilities.Trace.WriteError(ex);
                    DMFUtilities.DMFMessageBox.ShowError();
                }
                finally
                {
                    //we have finished loading the data
                    EnableExpanders = true;
                    // DataLoading and CanSort are reset here so that headers become clickable
                    // again even when loading failed.
                    DataLoading = false;
                    CanSort = true;

                    //raise the completed event
                    RoutedEventArgs args = new RoutedEventArgs(DataLoadedHandlerComplete, this);
                    // DataLoadedHandlerComplete fires on every path through the try, including the
                    // early returns and caught errors.
                    this.RaiseEvent(args);

                    //this catches the mouse cursor back up so it stops flickering
                    CommandManager.InvalidateRequerySuggested();
                    // Clearing OverrideCursor hands the cursor back to whatever the element under
                    // the mouse requests.
                    Mouse.OverrideCursor = null;
                }
            }
        }
    }
}
