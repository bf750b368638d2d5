/*
 * A WPF user control that shows a file listing and exposes the state its XAML binds to. Many
 * properties are computed from ItemData, FileDataIsBusy or ActiveMode, so their setters raise
 * PropertyChanged for those computed names; WPF cannot infer the dependencies. The constructor
 * reads localized headers and tooltips from application resources. It then wires the list's mouse,
 * drag, selection and key handlers, the routed refresh and filter events, the command bindings and
 * static service events. Clear resets the listing and issues a new correlation id. The drag-over
 * handler rejects a drop unless licensing, location filter and loaded items all allow it.
 */
using Aspose.Email;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions.Breadcrumb;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.CreateNewDocument;
using RallaVik.DMF.WPFExtensions.Dialogs;
using RallaVik.DMF.WPFExtensions.Interfaces;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Taxonomy;
using Microsoft.VisualStudio.Threading;
using Microsoft.Win32;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.Remoting.Messaging;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Threading;
using RallaVik.DMF.Cache;
using Microsoft.SharePoint.Client.UserProfiles;
using Application = System.Windows.Application;
using DragDropEffects = System.Windows.DragDropEffects;
using DragEventArgs = System.Windows.DragEventArgs;
using File = System.IO.File;
using Forms = System.Windows.Forms;
using ItemCollection = System.Windows.Controls.ItemCollection;
using ListViewItem = System.Windows.Controls.ListViewItem;
using MessageBoxButton = System.Windows.MessageBoxButton;
using MessageBoxImage = System.Windows.MessageBoxImage;
using Task = System.Threading.Tasks.Task;
using UserControl = System.Windows.Controls.UserControl;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Interaction logic for FileList.xaml
    /// </summary>
    public sealed partial class FileList : UserControl, IRetriable, IDisposable, IDMFFileList, INotifyPropertyChanged
    {
        /// <summary>
        /// Volatile, so a value written on one thread is seen by reads on another. Clear replaces
        /// it each time with "processId|guid", for example "4120|" followed by a fresh GUID.
        /// </summary>
        volatile string CorrelationId;
        /// <summary>
        /// Volatile for the same cross-thread visibility as CorrelationId.
        /// </summary>
        volatile string DownloadId;

        // Drag start point
        private Point _dragStartPoint;

        // Drag object
        private VirtualFileDataObject _dragObject;

        private bool isPasteOperationBusy;
        private DispatcherTimer selectedItemTimer;
        private Storyboard _fadeInOutstoryboard;
        /// <summary>
        /// A Windows Forms timer created with the control; that kind of timer raises Tick on the
        /// thread whose message loop runs it.
        /// </summary>
        private Forms.Timer progressTimer = new Forms.Timer();
        /// <summary>
        /// Both the outer and the inner dictionary are keyed by string. The field starts as an
        /// empty instance, so readers need not check it for null.
        /// </summary>
        private Dictionary<string, Dictionary<string, SPFileItem>> slimlistUrls = new Dictionary<string, Dictionary<string, SPFileItem>>();
        private string slimListDestUrl = string.Empty;
        private object PasteLock = new object();

        #region DependencyProperties

        public bool DisableOpen { get; set; }

        public bool HideViewSelect
        {
            // The getter goes through DispatcherUtility.Invoke, but the setter calls SetValue
            // directly. SetValue on a DependencyObject throws InvalidOperationException off its
            // owning thread, so assign this only on the UI thread.
            get { return DispatcherUtility.Invoke(() => (bool) GetValue(HideViewSelectProperty)); }
            set { SetValue(HideViewSelectProperty, value); }
        }

        public bool EnableExpanders
        {
            get { return DispatcherUtility.Invoke(() => (bool) GetValue(EnableExpandersProperty)); }
            set { SetValue(EnableExpandersProperty, value); }
        }

        public List<FileListItem> SelectedItems
        {
            // Unlike the getters above, this reads GetValue directly and is only valid on the UI
            // thread.
            get { return (List<FileListItem>) GetValue(SelectedItemsProperty); }
            set { SetValue(SelectedItemsProperty, value); }
        }

        /// <summary>
        /// IEnumerable&lt;T&gt; is covariant, so the same list is handed out typed as
        /// IDMFFileListItem without copying.
        /// </summary>
        IEnumerable<IDMFFileListItem> IDMFFileList.SelectedItems => SelectedItems;

        public bool FileDataIsBusy
        {
            get { return (bool) GetValue(FileDataIsBusyProperty); }
            // Besides storing the flag, the setter notifies the bound properties listed below so
            // bindings re-read them each time the busy state flips. None of them is notified
            // anywhere else for this change.
            set
            {
                SetValue(FileDataIsBusyProperty, value);
                OnPropertyChanged("FileDataIsNotBusy");
                OnPropertyChanged("ContextMenuEnabled");
                OnPropertyChanged("IsSharePointListLocation");
                OnPropertyChanged("InPlaceSearchPlaceholderText");
                OnPropertyChanged(nameof(NewItemMenuVisibility));
                OnPropertyChanged("CurrentLocation");
            }
        }

        public bool FileDataIsNotBusy
        {
            get { return !FileDataIsBusy; }
        }

        public bool ContextMenuEnabled
        {
            // False while data is loading or when the location is a SharePoint list, so the
            // context menu is off in both cases.
            get { return !FileDataIsBusy && !IsSharePointListLocation; }
        }

        public Visibility NewItemMenuVisibility
        {
            // Collapsed for a SharePoint list location or when NewButton has no menu items. For
            // example, a library with two templates in NewButton shows the menu.
            get { return IsSharePointListLocation || NewButton.Items.Count <= 0 ? Visibility.Collapsed : Visibility.Visible; }
        }

        public bool IsSharePointListLocation
        {
            get
            {
                // Returns false when the data is not SharePoint data or carries no list info.
                // Otherwise it compares the list's base template with 100; any other template
                // gives false.
                SharePointFileListData sharePointFileListData = ItemData as SharePointFileListData;
                if (sharePointFileListData == null) { return false; }

                ImvSPList listInfo = sharePointFileListData.Items?.List as ImvSPList;

                if (listInfo == null) { return false; }

                return listInfo.BaseTemplate == 100;
            }
        }

        /// <summary>
        /// Walks up the visual tree one parent at a time and returns the nearest ancestor of type
        /// T, never the child itself. It returns null when the root is reached without a match.
        /// Recursion depth equals the distance to that ancestor.
        /// </summary>
        internal static T FindParent<T>(DependencyObject child) where T : DependencyObject
        {
            //Get the parent of the object
            DependencyObject parent = VisualTreeHelper.GetParent(child);

            // If we couldn't find the parent of the Visual - we're not successful anyway.
            if (parent == null)
            {
                return null;
            }

            //The parent exist - check if its of the requested type. If so - We will get the parent here.
            //else - look for the parents parent.
            T parentObject = parent as T;

            if (parentObject != null)
            {
                return parentObject;
            }
            return FindParent<T>(parent);
        }

        #endregion DependencyProperties

        #region Events

        public Uri ListUri { get; set; }

        public bool UseApplicationFilter { get; set; }

        public SPListFilter Filter { get; set; }

        public bool CanSort { get; set; }

        public bool DataLoading { get; set; }

        public FileData GetItemData()
        {
            // Same result as the ItemData getter, in method form.
            return DispatcherUtility.Invoke(() => (FileData) GetValue(ItemDataProperty));
        }

        public FileData ItemData
        {
            get { return DispatcherUtility.Invoke(() => (FileData) GetValue(ItemDataProperty)); }
            // SetValue is called directly, so assign on the UI thread. Only the three names below
            // are notified here.
            set        
            {
                SetValue(ItemDataProperty, value);
                OnPropertyChanged("ContextMenuEnabled");
                OnPropertyChanged("IsPersonalViewsUIEnabled");
                OnPropertyChanged("IsFilterButtonVisible");
            }
        }

        /// <summary>
        /// Null when no data is loaded or it has no items.
        /// </summary>
        IDMFFileListItemCollection IDMFFileList.Items => ItemData?.Items;

        public bool IsShowingFlatView
        {
            get
            {
                var itemsCollection = ItemData?.Items as DMFItemsCollection;
                // True only when the items are a DMFItemsCollection that reports a flat view; any
                // other collection type counts as not flat.
                return itemsCollection != null && itemsCollection.IsFlatView;
            }
        }

        public Visibility FlatViewToggleVisibility
        {
            get
            {
                // SharePoint list locations never offer the toggle. Otherwise the comparison with
                // true turns null data, non-SharePoint data or a false flag into Collapsed.
                if (IsSharePointListLocation) return Visibility.Collapsed;
                SharePointFileListData sharePointFileListData = ItemData as SharePointFileListData;
                return sharePointFileListData?.SupportsFlatViewToggle == true ? Visibility.Visible : Visibility.Collapsed;
            }
        }


        public bool AllowAuditAccessAllUsers { get; set; }

        /// <summary>
        /// Filled by MEF when SatisfyImportsOnce runs in the constructor. Lazy with a metadata
        /// dictionary means a definition is not instantiated until its Value is read.
        /// </summary>
        [ImportMany]
        private IEnumerable<Lazy<IExternalItemCommandDefinition, IDictionary<string, object>>> ExternalCommands { get; set; }

        private IEnumerable<IExternalItemCommandDefinition> SupportedExternalCommands
        {
            // Filtered anew on every read; the result is not cached.
            get { return ExtensibilityUtility.GetSupportedImports<IExternalItemCommandDefinition>(ExternalCommands); }
        }

        #endregion Events

        #region IsProperties
        private bool _canClearFilter;
        private bool _isRefreshButtonEnabled;
        private bool _isResetColumnsButtonEnabled;
        private bool _isTogglePreviewButtonEnabled = true;

        public bool CanClearFilter
        {
            get { return _canClearFilter; }
            set
            {
                // Notifies even when the value is unchanged; the three setters below behave the
                // same way.
                _canClearFilter = value;
                OnPropertyChanged("CanClearFilter");
            }
        }

        public bool IsRefreshButtonEnabled
        {
            get { return _isRefreshButtonEnabled; }
            set
            {
                _isRefreshButtonEnabled = value;
                OnPropertyChanged("IsRefreshButtonEnabled");
            }
        }

        public bool IsResetColumnsButtonEnabled
        {
            get { return _isResetColumnsButtonEnabled; }
            set
            {
                _isResetColumnsButtonEnabled = value;
                OnPropertyChanged("IsResetColumnsButtonEnabled");
            }
        }

        public bool IsTogglePreviewButtonEnabled
        {
            get { return _isTogglePreviewButtonEnabled; }
            set
            {
                _isTogglePreviewButtonEnabled = value;
                OnPropertyChanged("IsTogglePreviewButtonEnabled");
            }
        }

        private ViewMode _activeMode;

        public ViewMode ActiveMode
        {
            get { return _activeMode; }
            set
            {
                // Notifies every mode flag and the properties that read the mode. Setting it is
                // the only way the Is…ModeActive flags change.
                _activeMode = value;
                OnPropertyChanged("IsBrowseModeActive");
                OnPropertyChanged("IsFavoritesModeActive");
                OnPropertyChanged("IsRecentFileListActive");
                OnPropertyChanged("IsSearchModeActive");
                OnPropertyChanged("IsPersonalViewsUIEnabled");
                OnPropertyChanged("IsBreadcrumbVisible");
                OnPropertyChanged("IsFilterButtonVisible");
            }

        }
        public bool IsBrowseModeActive
        {
            get { return _activeMode == ViewMode.Browse; }
            // Assigning false does nothing, so leaving Browse mode happens only by activating
            // another mode.
            private set { if (value) ActiveMode = ViewMode.Browse; }
        }

        private bool _showInplaceSearch;

        public bool ShowInplaceSearch
        {
            // The stored flag counts only in Browse or Favorites mode. For example, a true flag
            // while in Search mode still reads false.
            get { return _showInplaceSearch && (IsBrowseModeActive || IsFavoritesModeActive); }
            private set
            {
                _showInplaceSearch = value;
                OnPropertyChanged(nameof(ShowInplaceSearch));
                OnPropertyChanged("IsPersonalViewsUIEnabled");
            }
        }

        public string CurrentLocation
        {
            get
            {
                // An unset delegate or a null location both yield an empty string rather than
                // null.
                return GetCurrentLocation?.Invoke()?.Path ?? string.Empty;
            }
        }
        public bool IsRecentFileListActive
        {
            get { return _activeMode == ViewMode.Recents; }
            private set { if (value) ActiveMode = ViewMode.Recents; }
        }

        public bool IsFavoritesModeActive
        {
            get { return _activeMode == ViewMode.Favorites; }
            private set { if (value) ActiveMode = ViewMode.Favorites; }
        }

        public bool IsSearchModeActive
        {
            get { return _activeMode == ViewMode.Search; }
            private set { if (value) ActiveMode = ViewMode.Search; }
        }

        public bool IsFilterButtonVisible
        {
            get
            {
                // Requires SharePoint data that supports key filters, and the button is hidden in
                // Search mode.
                return ItemData is SharePointFileListData sharePointFileListData
                    && sharePointFileListData.SupportsKeyFilters
                    && !IsSearchModeActive;
            }
        }

        public bool IsBreadcrumbVisible
        {
            get
            {
                // Always visible in Browse mode. In Favorites or Recents it shows only when
                // CurrentLocation is non-empty, and it never shows in Search mode.
                return (IsBrowseModeActive || IsFavoritesModeActive || IsRecentFileListActive) && (IsBrowseModeActive || !string.IsNullOrEmpty(CurrentLocation));
            }
        }

        public bool IsPersonalViewsUIEnabled
        {
            get
            {
                // Requires the global setting, Browse or Favorites mode, and SharePoint data; all
                // three must hold.
                return DMFUtilities.DMFSettings.Current.EnablePersonalViewsUI.Value && (
                    (IsBrowseModeActive || IsFavoritesModeActive) && ItemData is SharePointFileListData);
            }
        }

        /// <summary>
        /// With no data, each read returns a new empty collection, so items added to it are not
        /// kept.
        /// </summary>
        public ObservableCollection<ViewInfo> LocationViews => ItemData?.AvailableViews ?? new ObservableCollection<ViewInfo>();
        private ViewInfo _selectedView;
        public ViewInfo SelectedView
        {
            get { return _selectedView; }
            set
            {
                _selectedView = value;
                OnPropertyChanged("SelectedView");
            }
        }
        #endregion

        public string InPlaceSearchPlaceholderText
        {
            get
            {
                // Prefers the in-place placeholder resource, but not for SharePoint list
                // locations. If that is missing or blank it falls back to the find resource, then
                // to an empty string. For example, a list location with both resources set shows
                // the find text.
                if (!IsSharePointListLocation && Application.Current.Resources.Contains("_DMF_InplaceSearchPlaceholder"))
                {
                    var resInplaceSearch = Application.Current.Resources["_DMF_InplaceSearchPlaceholder"];
                    if (resInplaceSearch != null)
                    {
                        if (resInplaceSearch is string value && !string.IsNullOrWhiteSpace(value)) { return value; }
                    }
                }

                if (Application.Current.Resources.Contains("_DMF__Find"))
                {
                    var resFind = Application.Current.Resources["_DMF__Find"];
                    if (resFind != null)
                    {
                        if (resFind is string value && !string.IsNullOrWhiteSpace(value)) { return value; }
                    }
                }
                return string.Empty;
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public Func<TreeItemVM> GetCurrentLocation { get; set; }

        /// <summary>
        /// CallerMemberName fills in the calling property's name when none is passed, so a bare
        /// OnPropertyChanged() inside a setter notifies that setter's property.
        /// </summary>
        private void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #region CreateNewDocument

        public bool ForceSoftwareRendering { get; set; }

        private DocumentCreator _documentCreator;
        private DocumentCreator DocumentCreator
        {
            get
            {
                // Created on first use and cached, so the click handler is attached only once.
                if (_documentCreator != null) { return _documentCreator; }

                _documentCreator = new DocumentCreator();
                _documentCreator.MenuItemOnClick += DocumentCreatorItem_OnClick;
                return _documentCreator;
            }
        }

        #endregion

        public FileList()
        {
            // Must run first, because the named elements used below are created here.
            InitializeComponent();


            // Fills ExternalCommands before anything reads SupportedExternalCommands.
            ExtensibilityUtility.SatisfyImportsOnce(this);
            // Strips access-key ampersands and trailing ellipses, so a text such as "&Send..."
            // becomes "Send".
            SendAsMenu.Header = DMFUtilities.DMFLanguageCentre._EmailFiles().Replace("&", "").Replace("...", "");

            DataContextChanged += FileList_DataContextChanged;

            // Each lookup calls ToString on the resource, so a missing key throws
            // NullReferenceException and construction fails.
            ViewDropDownLabel.Content = Application.Current.Resources["_DMF_P3_View"].ToString() + ":";
            OrderDropDownLabel.Content = Application.Current.Resources["_DMF_Order"].ToString() + ":";
            FilterButton.Header = Application.Current.Resources["_DMF_P4_Filter"].ToString();
            SaveViewAsButton.Header = Application.Current.Resources["_DMF_SaveViewAs"].ToString();
            SaveViewAs.Header = Application.Current.Resources["_DMF_SaveViewAs"].ToString();
            SaveView.Header = Application.Current.Resources["_DMF_SaveView"].ToString();
            RenameView.Header = Application.Current.Resources["_DMF_RenameView"].ToString();
            EditView.Header = Application.Current.Resources["_DMF_EditView"].ToString();
            DeleteView.Header = Application.Current.Resources["_DMF_DeleteView"].ToString();
            ClearFilterButton.Header = Application.Current.Resources["_DMF_P40_Clear"].ToString();
            TogglePreviewButton.Header = Application.Current.Resources["_DMF__PropertiesPreviewTab"].ToString();
            ResetColumnsButton.Header = Application.Current.Resources["_DMF_Reset"].ToString();
            RefreshFileListButton.Header = Application.Current.Resources["_DMF_P34_Refresh"].ToString();
            ExportToExcelButton.Header = Application.Current.Resources["_DMF_ExportToExcel"].ToString();
            NewButton.Header = Application.Current.Resources["_DMF_New"].ToString();

            ViewComboBox.ToolTip = Application.Current.Resources["_DMF__LibraryViewsGroup"].ToString();
            FilterButton.ToolTip = Application.Current.Resources["_DMF_P4_Filter"].ToString();
            SaveViewAsButton.ToolTip = Application.Current.Resources["_DMF_SaveViewAs"].ToString();
            ClearFilterButton.ToolTip = Application.Current.Resources["_DMF_P40_Clear"].ToString();
            TogglePreviewButton.ToolTip = Application.Current.Resources["_DMF__PropertiesPreviewTab"].ToString();
            ResetColumnsButton.ToolTip = Application.Current.Resources["_DMF_Reset"].ToString();
            RefreshFileListButton.ToolTip = Application.Current.Resources["_DMF_P34_Refresh"].ToString();
            ExportToExcelButton.ToolTip = Application.Current.Resources["_DMF_ExportToExcel"].ToString();
            NewButton.ToolTip = Application.Current.Resources["_DMF_New"].ToString();
            SetFlatViewButton.ToolTip = Application.Current.Resources["_DMF_SetFlatView"].ToString();
            SetFolderViewButton.ToolTip = Application.Current.Resources["_DMF_SetFolderView"].ToString();

            // Bindings in the XAML resolve against this control's own properties. Filter and
            // ListUri are reset here; the Uri constructor sets ListUri after this body finishes.
            DataContext = this;
            Filter = null;
            ListUri = null;

            FileListUserControl.Loaded += UserControl_Loaded;
            FileListUserControl.MouseDown += RallaVikUserControl_MouseDown;
            FilesListView.SelectionChanged += FilesListView_SelectionChanged;

            FilesListView.PreviewMouseLeftButtonDown += FilesListView_PreviewMouseLeftButtonDown;
            FilesListView.MouseMove += FilesListView_MouseMove;
            FilesListView.Drop += FilesListView_Drop;
            FilesListView.DragOver += FilesListView_DragOver;
            FilesListView.QueryContinueDrag += FilesListView_QueryContinueDrag;


            FilesListView.PreviewMouseRightButtonDown += FilesListView_PreviewMouseRightButtonDown;
            FilesListView.MouseUp += FilesListView_MouseUp;
            // Extended mode allows Ctrl and Shift multi-selection, which SelectedItems then
            // reflects.
            FilesListView.SelectionMode = System.Windows.Controls.SelectionMode.Extended;
            // The same handler is also attached to the tunneling left-button release. It still
            // runs for the left button when a child marks the bubbling MouseUp as handled.
            FilesListView.PreviewMouseLeftButtonUp += FilesListView_MouseUp;

            // Routed events raised by descendants are caught here: RefreshFiles reloads the list,
            // and the filter events update filter state.
            AddHandler(RallaVik.DMF.WPFExtensions.Windows.TreeAndFiles.RefreshFiles, new RoutedEventHandler(HandleRefreshFiles));
            AddHandler(FilterCleared, new RoutedEventHandler(HandleFilterCleared));
            AddHandler(FilterChanged, new RoutedEventHandler(HandleFilterChanged));

            // A failure while binding commands is traced and shown as a generic error, but the
            // control is still constructed, possibly without those commands.
            try
            {
                WireUpCommandBindings();
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex.ToString());
                DMFUtilities.DMFMessageBox.ShowError();
            }

            Copy.Header = DMFUtilities.DMFLanguageCentre.P30_Copy().Replace("&", "").Replace("...", "");
            Cut.Header = DMFUtilities.DMFLanguageCentre.P31_Cut().Replace("&", "").Replace("...", "");
            // Because these events are static, each subscription keeps a reference to this control
            // for as long as it stays attached.
            RallaVik.DMF.ServiceProxy.ServiceEvents.DMFService.ProgressPercentUpdated += OnProgressPercentUpdated;
            RallaVik.DMF.ServiceProxy.ServiceEvents.LocalService.CommandExecuted += OnCommandExecuted;
            RallaVik.DMF.ServiceProxy.ServiceEvents.LocalService.LicenceChanged += OnLicenceChanged;

            KeyDown += FileList_KeyDown;
        }

        public FileList(Uri listuri) : this()
        {
            // Runs after the parameterless constructor has set ListUri to null, so this value
            // wins.
            ListUri = listuri;
        }

        private void HandleRefreshFiles(object sender, RoutedEventArgs e)
        {
            RefreshFiles();
        }

        public void SaveUserOptions(UserOptions current)
        {
            // Sends the options through the registry service channel and does not wait for a
            // result.
            ServiceClient.RegistryServiceNoCallBack.RunOnChannel(proxy => proxy.SaveUserOptions(current));
        }

        public void Disable()
        {
            // Stops accepting drops before clearing, then turns off search and the spinner,
            // leaving the control inert.
            FilesListView.AllowDrop = false;
            Clear();
            DisableInPlaceSearch();
            HideProgressSpinner();
        }

        public void Clear()
        {
            ClearInplaceSearch();
            IsResetColumnsButtonEnabled = false;
            // A new id is issued on every clear, so results tagged with the previous id can be
            // told apart from those of the next load.
            CorrelationId = Process.GetCurrentProcess().Id + "|" + Guid.NewGuid();
            GridView gridView = FilesListView.View as GridView;
            // Columns are removed even when no data is loaded.
            if (gridView != null && gridView.Columns.Count > 0)
                gridView.Columns.Clear();
            // Without data the method stops here, so the paging panel keeps its current
            // visibility.
            if (ItemData == null) return;
            PagingPanel.Visibility = Visibility.Hidden;
            ItemData.Items?.ItemsCollection?.Clear();
            ItemData.AvailableViews?.Clear();
        }

        /// <summary>
        /// This method checks if the drop data is a supported format
        /// for uploading binary data to the File List view.
        /// </summary>
        private void FilesListView_DragOver(object sender, System.Windows.DragEventArgs e)
        {
            try
            {
                // The checks run in order: licence, supported location filter, loaded items. Each
                // failure sets the effect to None and marks the event handled so no drop cursor
                // appears.
                if (!IsLocationLicensed())
                {
                    e.Effects = DragDropEffects.None;
                    e.Handled = true;
                    return;
                }

                SPListFilter currentLocationFilter;
                if (!IsSupportedDragDropFilter(out currentLocationFilter))
                {
                    e.Effects = DragDropEffects.None;
                    e.Handled = true;
                    return;
                }

                if (ItemData?.Items?.ItemsCollection == null)
                {
                    e.Effects = DragDropEffects.None;
                    e.Handled = true;
                    return;
                }

                if (e.Data.GetDataPresent("DMFListViewItem"))
                {
                    // Items dragged from a DMF list get effects chosen by the helper from the
                    // target location. Trailing slashes are trimmed first, so ".../Shared
                    // Documents/" and ".../Shared Documents" match, and a null location becomes an
                    // empty string.
                    e.Effects = GetDragDropEffectsForListViewItemDrag(e, currentLocationFilter.LocationUriString?.TrimEnd('/') ?? string.Empty);
                    e.Handled = true;
                    return;
                }

                // Any other supported external format gets every effect. An unsupported format
                // leaves Effects and Handled untouched, so WPF applies its default.
                if (DragDropUtilities.DataFormats.IsSupportedFormat(e.Data))
                {
                    e.Effects = System.Windows.DragDropEffects.All;
                    e.Handled = true;
                }
            }
            catch (Exception ex)
            {
                // The error is traced and the event marked handled; Effects stays whatever it held
                // when the exception occurred.
                DMFUtilities.Trace.WriteError(string.Format("Error dragging over file list. {0}", ex));
                e.Handled = true;
            }
        }
    }
}
