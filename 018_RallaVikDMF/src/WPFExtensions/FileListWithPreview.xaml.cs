/*
 * Lays out a file list and a preview pane in a three-by-three grid with a GridSplitter between
 * them, putting the preview either to the right or below depending on a settings value compared
 * with the "_DMF_DockRight" resource. The constructor arranges the grid, binds the toggle-preview
 * command and listens for FileList's routed loading events. On Loaded the panes are shown or
 * collapsed according to DisableOutlookPreview, and DPI scaling is applied when _supportsDpi is
 * set. Pane sizes are read from the registry as a percentage, turned into star-sized row or column
 * weights, and written back as a percentage after a splitter drag. _previewVisible is shared by
 * TogglePreview and LoadingComplete, so a preview toggled off stays hidden when a later load
 * completes.
 */
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Interfaces;
using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using DMFUtilities;
using RallaVik.DMF.Cache;
using RallaVik.DMF.WPFExtensions.Controls;
using static DMFUtilities.DMFSettings;

/// <summary>
/// Interaction logic for FileListWithPreview.xaml
/// </summary>
namespace RallaVik.DMF.WPFExtensions
{
    public sealed partial class FileListWithPreview : IDpiAware, IDisposable, INotifyPropertyChanged
    {
        /// <summary>
        /// Makes Dispose run its body at most once, whether reached from Dispose() or the
        /// finalizer.
        /// </summary>
        private bool _disposed;
        /// <summary>
        /// Floor, in device-independent pixels, for the file list's row or column when the stored
        /// percentage would squeeze it; the preview gives up the difference.
        /// </summary>
        private const int MinFileListContentSize = 120;
        /// <summary>
        /// Thickness given to the splitter, and the size assumed for it whenever its measured size
        /// is smaller.
        /// </summary>
        internal const int MinGridSplitterSize = 5;
        /// <summary>
        /// Zero or below means the scale has not been read yet; the CurrentDpiScale getter fills it
        /// on first use.
        /// </summary>
        private double _currentDpiScale;

        #region Properties

        public event PropertyChangedEventHandler PropertyChanged;

        public bool ForceSoftwareRendering { get; set; }

        /// <summary>
        /// The first read queries DpiHelper for this element, caches the result and raises
        /// PropertyChanged; later reads return the cached value until OnDpiChanged sets a new one.
        /// </summary>
        public double CurrentDpiScale
        {
            get
            {
                if (_currentDpiScale > 0)
                {
                    return _currentDpiScale;
                }

                _currentDpiScale = DpiHelper.GetDpiScaleForElement(this);
                OnPropertyChanged();
                return _currentDpiScale;
            }

            private set
            {
                _currentDpiScale = value;
                OnPropertyChanged();
            }
        }
        #endregion

        /// <summary>
        /// Starts true and is flipped only by TogglePreview.
        /// </summary>
        private bool _previewVisible = true;
        /// <summary>
        /// Read once per instance; when false, InitDpi and ChangeDpi return without changing
        /// anything.
        /// </summary>
        private readonly bool _supportsDpi = DMFRegistryInterface.OutlookRenderForMonitorDpi(AppContextHelper.OutlookModuleVersionNumber);

        /// <inheritdoc />
        public FileListWithPreview()
        {
            // Makes property-value inheritance and resource lookup from this control skip its
            // ancestors and go to the application resources next.
            InheritanceBehavior = InheritanceBehavior.SkipToAppNext;

            InitializeComponent();
            // Must follow InitializeComponent, because it moves the named elements that
            // InitializeComponent creates.
            SetPreviewPaneLocation();

            // The handler unsubscribes itself, so its setup runs only on the first Loaded.
            Loaded += UserControl_Loaded;


            // Binding the ribbon command on this control lets it be executed from elements inside
            // it; CanExecute always reports true.
            var togglePreviewBinding = new CommandBinding(RibbonCommands.TogglePreviewCommand);
            togglePreviewBinding.CanExecute += TogglePreview_CanExecute;
            togglePreviewBinding.Executed += TogglePreview_Executed;
            CommandBindings.Add(togglePreviewBinding);

            // register for the file loading event
            AddHandler(FileList.LoadingComplete, new RoutedEventHandler(LoadingComplete));
            // Routed events raised by FileList reach this control as they bubble, so the handlers
            // run for loads started from within the list.
            AddHandler(FileList.LoadingDelayed, new RoutedEventHandler(LoadingDelayed));

            AddHandler(FileList.LoadingDelayed, new RoutedEventHandler(LoadingDelayed));
        }

        /// <summary>
        /// Toggle preview window
        /// </summary>
        public void TogglePreview()
        {
            // Only PreviewPanel is toggled; the dock panel and splitter keep their visibility.
            // Starting from true, the first call collapses the panel and stores false.
            PreviewPanel.Visibility = _previewVisible ? Visibility.Collapsed : Visibility.Visible;
            _previewVisible = !_previewVisible;
        }

        public void SetPreviewPaneLocation()
        {
            try
            {
                // Passing true selects the PreviewPaneLocation setting rather than
                // ExplorerPreviewPaneLocation.
                if (IsVerticalSplitPreviewPanel(isOutlookFileList: true))
                {
                    SetPreviewPaneLocationRight();
                }
                else
                {
                    SetPreviewPaneLocationBottom();
                }
            }
            catch (Exception e)
            {
                // A failure, such as a missing resource, is logged and the grid keeps whatever
                // placement it had.
                Trace.WriteError(e.ToString());
            }
        }

        /// <summary>
        /// Right layout: list in column 0, splitter in column 1, preview in column 2, each spanning
        /// all three rows.
        /// </summary>
        private void SetPreviewPaneLocationRight()
        {
            Grid.SetRow(FileList, 0);
            //If the PreviewPaneLocation value allows DMF to span multiple rows,
            //then filelist control needs to have its RowSpan set higher.
            //This call needs to be made before the splitter height is set.
            Grid.SetRowSpan(FileList, 3);

            Grid.SetColumn(FileList, 0);

            Grid.SetColumn(GridSplitter, 1);
            Grid.SetColumnSpan(GridSplitter, 1);
            Grid.SetRow(GridSplitter, 0);
            Grid.SetRowSpan(GridSplitter, 3);

            Grid.SetColumn(PreviewDockPanel, 2);
            Grid.SetColumnSpan(PreviewDockPanel, 1);
            Grid.SetRow(PreviewDockPanel, 0);
            Grid.SetRowSpan(PreviewDockPanel, 3);

            //since the preview pane has been moved to the right hand side, the file list needs to 
            //span 3 rows if the preview pane cannot be viewed. Otherwise it should only span the
            //middle row
            Grid.SetColumnSpan(FileList, Current.DisableOutlookPreview.Value ? 3 : 1);

            //only reset the splitter size if there is a horizontal splitter.
            if (Math.Abs(PreviewDockPanel.ActualHeight) > 0.001 && Math.Abs(FileList.ActualHeight) > 0.001)
            {
                GridSplitter.Height = PreviewDockPanel.ActualHeight + FileList.ActualHeight + GridSplitter.ActualHeight;
            }
            GridSplitter.Width = MinGridSplitterSize;
            // NaN removes any explicit height so the Stretch alignment makes the splitter fill its
            // three-row span.
            GridSplitter.Height = double.NaN;
            GridSplitter.HorizontalAlignment = HorizontalAlignment.Center;
            GridSplitter.VerticalAlignment = VerticalAlignment.Stretch;
            // Border only on the left edge, so the vertical splitter draws a single line.
            GridSplitter.BorderThickness = new Thickness(1, 0, 0, 0);
        }

        /// <summary>
        /// Bottom layout: list in row 0, splitter in row 1, preview in row 2, each spanning all
        /// three columns.
        /// </summary>
        private void SetPreviewPaneLocationBottom()
        {
            Grid.SetRow(FileList, 0);
            Grid.SetColumn(FileList, 0);
            Grid.SetColumnSpan(FileList, 3);

            Grid.SetRow(GridSplitter, 1);
            Grid.SetRowSpan(GridSplitter, 1);
            //If the PreviewPaneLocation value allows DMF to span multiple
            //columns, then filelist control needs to have its ColumnSpan set higher.
            //This call needs to be made before the column span of the splitter is set
            Grid.SetColumn(GridSplitter, 0);
            Grid.SetColumnSpan(GridSplitter, 3);

            Grid.SetRow(PreviewDockPanel, 2);
            Grid.SetRowSpan(PreviewDockPanel, 1);
            Grid.SetColumn(PreviewDockPanel, 0);
            Grid.SetColumnSpan(PreviewDockPanel, 3);

            // With preview disabled the list spans all three rows and takes the space of the
            // hidden splitter and preview.
            Grid.SetRowSpan(FileList, Current.DisableOutlookPreview.Value ? 3 : 1);

            if (Math.Abs(PreviewDockPanel.ActualWidth) > 0.001 && Math.Abs(FileList.ActualWidth) > 0.001)
            {
                GridSplitter.Width = PreviewDockPanel.ActualWidth + FileList.ActualWidth + GridSplitter.ActualWidth;
            }
            GridSplitter.Height = MinGridSplitterSize;
            GridSplitter.HorizontalAlignment = HorizontalAlignment.Stretch;
            GridSplitter.VerticalAlignment = VerticalAlignment.Center;
            // Border only on the top edge, so the horizontal splitter draws a single line.
            GridSplitter.BorderThickness = new Thickness(0, 1, 0, 0);
        }

        /// <summary>
        /// Hide preview pane
        /// </summary>
        public void HidePreviewPane()
        {
            // Collapses all three preview elements and stretches the list over the whole grid.
            PreviewDockPanel.Visibility = Visibility.Collapsed;
            GridSplitter.Visibility = Visibility.Collapsed;
            PreviewPanel.Visibility = Visibility.Collapsed;

            Grid.SetRow(FileList, 0);
            Grid.SetColumn(FileList, 0);
            Grid.SetColumnSpan(FileList, 3);
            Grid.SetRowSpan(FileList, 3);
        }

        /// <summary>
        /// Show preview pane
        /// </summary>
        public void ShowPreviewPane()
        {
            // Sizes are computed from this control's current ActualWidth and ActualHeight before
            // the panes are made visible.
            SetFileListAndPreviewPanelSize(this, GridSplitter,
                FileListPanelRow, FileListPanelColumn, PreviewPanelRow, PreviewPanelColumn, isOutlookFileList: true);
            PreviewDockPanel.Visibility = Visibility.Visible;
            // NaN clears any explicit size so the dock panel fills its grid cell.
            PreviewDockPanel.Height = double.NaN;
            PreviewDockPanel.Width = double.NaN;
            GridSplitter.Visibility = Visibility.Visible;
            PreviewPanel.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Only a case-insensitive match with the "_DMF_DockRight" resource string means a
        /// right-hand preview; any other value gives the bottom layout.
        /// </summary>
        internal static bool IsVerticalSplitPreviewPanel(bool isOutlookFileList)
        {
            return (isOutlookFileList
                        ? Current.PreviewPaneLocation.Value
                        : Current.ExplorerPreviewPaneLocation.Value).Equals(
                            Application.Current.Resources["_DMF_DockRight"].ToString(),
                            StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Static, so any grid can be sized by passing its own rows, columns and splitter; the flag
        /// picks which stored percentage is read and which location setting chooses the direction.
        /// </summary>
        public static void SetFileListAndPreviewPanelSize(FrameworkElement outer, FrameworkElement splitter,
            RowDefinition fileListRow, ColumnDefinition fileListColumn,
            RowDefinition previewPanelRow, ColumnDefinition previewPanelColumn,
            bool isOutlookFileList)
        {
            var previewPanelSizePercentage = isOutlookFileList
                ? DMFRegistryInterface.GetOutlookPreviewPanelSize()
                : DMFRegistryInterface.GetStandardPreviewPanelSize();
            if (IsVerticalSplitPreviewPanel(isOutlookFileList))
            {
                SetFileListAndPreviewSizeVertical(outer, splitter, fileListColumn, previewPanelColumn,
                    previewPanelSizePercentage);
            }
            else
            {
                SetFileListAndPreviewSizeHorizontal(outer, splitter, fileListRow, previewPanelRow,
                    previewPanelSizePercentage);
            }
        }

        private static void SetFileListAndPreviewSizeHorizontal(FrameworkElement outer, FrameworkElement surrogate,
            RowDefinition fileListRow, RowDefinition previewPanelRow, int previewPanelSizePercentage)
        {
            // Example: outer 600 high, splitter not yet measured so 5, 40 percent gives a preview
            // of 240 and a list of 600 - 5 - 240 = 355.
            var outerHeight = (int)outer.ActualHeight;
            var surrogateHeight = (int)surrogate.ActualHeight;
            // An unmeasured splitter reports 0, so it is forced to the minimum height and that
            // value is used in the arithmetic.
            if (surrogateHeight < MinGridSplitterSize)
            {
                surrogate.Height = MinGridSplitterSize;    //GridSplitter.MinHeight remains zero unfortunately
                surrogate.Width = double.NaN;
                surrogateHeight = MinGridSplitterSize;
            }
            var previewHeightTarget = (int)(outerHeight * (previewPanelSizePercentage / 100.0));
            var fileListHeight = outerHeight - surrogateHeight - previewHeightTarget;

            // Example: outer 300 at 70 percent gives a preview of 210 and a list of 85; the list
            // is raised to 120 and the preview becomes 300 - 5 - 120 = 175.
            if (fileListHeight < MinFileListContentSize)
            {
                fileListHeight = MinFileListContentSize;
                // Max keeps the preview from going negative when outer is under 125, e.g. outer
                // 100 gives a preview of 0 and the list takes all the star space.
                previewHeightTarget = Math.Max(0, outerHeight - surrogateHeight - fileListHeight);
            }

            // Star units make these relative weights, so the grid shares its real height in the
            // ratio 355:240 rather than using fixed pixels.
            fileListRow.Height = new GridLength(fileListHeight, GridUnitType.Star);
            previewPanelRow.Height = new GridLength(previewHeightTarget, GridUnitType.Star);
        }

        private static void SetFileListAndPreviewSizeVertical(FrameworkElement outer, FrameworkElement surrogate,
            ColumnDefinition fileListColumn, ColumnDefinition previewPanelColumn, int previewPanelSizePercentage)
        {
            // Same arithmetic as the horizontal case applied to widths, e.g. outer 1000 at 30
            // percent gives a preview of 300 and a list of 695.
            var outerWidth = (int)outer.ActualWidth;
            var surrogateWidth = (int)surrogate.ActualWidth;
            if (surrogateWidth < MinGridSplitterSize)
            {
                surrogate.Width = MinGridSplitterSize;    //GridSplitter.MinWidth remains zero unfortunately
                surrogate.Height = double.NaN;
                surrogateWidth = MinGridSplitterSize;
            }
            var previewWidthTarget = (int)(outerWidth * (previewPanelSizePercentage / 100.0));
            var fileListWidth = outerWidth - surrogateWidth - previewWidthTarget;

            if (fileListWidth < MinFileListContentSize)
            {
                fileListWidth = MinFileListContentSize;
                previewWidthTarget = Math.Max(0, outerWidth - surrogateWidth - fileListWidth);
            }

            fileListColumn.Width = new GridLength(fileListWidth, GridUnitType.Star);
            previewPanelColumn.Width = new GridLength(previewWidthTarget, GridUnitType.Star);
        }
        private void LoadingComplete(object sender, RoutedEventArgs e)
        {
            try
            {
                // Nothing is shown or updated until the list has item data.
                if (FileList?.ItemData == null)
                {
                    return;
                }

                // Recycled items and a disabled preview both collapse the preview elements,
                // whatever the toggle state.
                if (Current.DisableOutlookPreview.Value || FileList.ItemData is RecycledFilesData)
                {
                    PreviewDockPanel.Visibility = Visibility.Collapsed;
                    GridSplitter.Visibility = Visibility.Collapsed;
                    PreviewPanel.Visibility = Visibility.Collapsed;
                }
                else if (_previewVisible) //_previewVisible can be overwritten in TogglePreview
                {
                    // Shown again only when the user has not toggled the preview off.
                    PreviewDockPanel.Visibility = Visibility.Visible;
                    GridSplitter.Visibility = Visibility.Visible;
                    PreviewPanel.Visibility = Visibility.Visible;
                }
                // Runs after the visibility change, and for every non-null load; any failure here
                // is logged as a warning only.
                FileList.LoadingCompleted();    // update the control
            }

            catch (Exception ex)
            {
                Trace.WriteWarning($"Error in loading complete processing. {ex}");
            }
        }

        private void LoadingDelayed(object sender, RoutedEventArgs e)
        {
            FileList?.LoadingDelay();
        }

        /// <summary>
        /// Inverse of SetFileListAndPreviewPanelSize: the preview's actual size as a truncated
        /// percentage of the outer size, e.g. a 300-wide column in a 1000-wide control stores 30.
        /// </summary>
        internal static void SavePreviewPanelSize(FrameworkElement outer, RowDefinition previewPanelRow, ColumnDefinition previewPanelColumn, bool isOutlookFileList)
        {
            try
            {
                var outerWidth = (int)outer.ActualWidth;
                var outerHeight = (int)outer.ActualHeight;

                // An unmeasured or collapsed control has zero size; returning here avoids dividing
                // by zero and storing a meaningless value.
                if (outerWidth <= 0 || outerHeight <= 0)
                {
                    return;
                }

                var sizeProportion = IsVerticalSplitPreviewPanel(isOutlookFileList)
                    ? (previewPanelColumn.ActualWidth * 100.0) / outerWidth
                    : (previewPanelRow.ActualHeight * 100.0) / outerHeight;

                if (isOutlookFileList)
                {
                    DMFUtilities.DMFRegistryInterface.SaveOutlookPreviewPanelSize((int)sizeProportion);
                }
                else
                {
                    DMFUtilities.DMFRegistryInterface.SaveStandardPreviewPanelSize((int)sizeProportion);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteWarning(ex.ToString());
            }
        }

        private void SavePreviewPanelSize()
        {
            // Uses this control's own preview row and column with the flag set to true.
            SavePreviewPanelSize(this, PreviewPanelRow, PreviewPanelColumn, isOutlookFileList: true);
        }

        private void TogglePreview_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            TogglePreview();
        }

        private static void TogglePreview_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }
        /// <summary>
        /// Runs once, because the handler removes itself first.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // cleanup unnecessary event need unregister
                Loaded -= UserControl_Loaded;

                // hard coded render using SoftwareOnly
                // http://msdn.microsoft.com/en-us/library/system.windows.interop.rendermode.aspx
                if (ForceSoftwareRendering)
                {
                    // The source is an HwndSource only when the control is hosted in a Win32
                    // window; otherwise hwt is null and rendering is left unchanged.
                    var source = PresentationSource.FromVisual(this) as HwndSource;
                    var hwt = source?.CompositionTarget;
                    // The render mode belongs to the window's composition target, so it affects
                    // the whole window, not just this control.
                    if (hwt != null)
                    {
                        // https://stackoverflow.com/questions/15302553/wpf-software-only-render-freezes-when-pushing-resize-slider-to-max
                        hwt.RenderMode = RenderMode.SoftwareOnly; 
                    }
                }

                // Same visibility rule as LoadingComplete, applied before any items have loaded.
                if (!Current.DisableOutlookPreview.Value)
                {
                    PreviewPanel.Visibility = Visibility.Visible;
                    PreviewDockPanel.Visibility = Visibility.Visible;
                    GridSplitter.Visibility = Visibility.Visible;
                }
                else
                {
                    PreviewDockPanel.Visibility = Visibility.Collapsed;
                    PreviewPanel.Visibility = Visibility.Collapsed;
                    GridSplitter.Visibility = Visibility.Collapsed;
                }

                // Run last, after the control is loaded and in a presentation source, so the DPI
                // scale can be read for it.
                InitDpi();
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Error in loading File List. {ex}");
            }
        }

        private void InitDpi()
        {
            if (!_supportsDpi)
            {
                return;
            }

            // The first read computes and caches the scale and raises PropertyChanged.
            var initialScale = CurrentDpiScale;

            ChangeDpi(initialScale);

            // The same scale is used on both axes and for the file item menu as well as this
            // control.
            var newDpiScale = new DpiScale(initialScale, initialScale);
            DpiHelper.UpdateLayoutTransform(this, newDpiScale);
            DpiHelper.UpdateLayoutTransform(FileList?.FileItemMenu, newDpiScale);
        }

        /// <summary>
        /// WPF does not support DPI Scale change event listener,
        /// call this method when window is opened from changed DPI context,
        /// or apply DpiScale of the monitor this WPF window is opened on using 
        /// WindowsManager.BindableMaximizedLocation
        /// </summary>
        public void ChangeDpi(double dpiScale)
        {
            if (!_supportsDpi)
            {
                return;
            }

            // Sets the DPI on the root element of this control's visual tree, with equal X and Y
            // scale.
            VisualTreeHelper.SetRootDpi(
                visual: VisualHelper.GetRootElement(this),
                dpiInfo: new DpiScale(
                    dpiScaleX: dpiScale,
                    dpiScaleY: dpiScale
                )
            );
        }
        /// <summary>
        /// Each completed drag stores the current proportion, which the next ShowPreviewPane reads
        /// back.
        /// </summary>
        private void GridSplitter_OnDragCompleted(object sender, DragCompletedEventArgs e)
        {
            // save the new position to registry
            SavePreviewPanelSize();
        }

        private void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Storing the new PixelsPerDip raises PropertyChanged before the base handler and the
        /// layout transforms run.
        /// </summary>
        protected override void OnDpiChanged(DpiScale oldDpi, DpiScale newDpi)
        {
            // update RootDpi
            CurrentDpiScale = newDpi.PixelsPerDip;

            // run base call
            base.OnDpiChanged(oldDpi, newDpi);

            // apply template changes to internal layout
            DpiHelper.UpdateLayoutTransform(this, newDpi);
            DpiHelper.UpdateLayoutTransform(FileList?.FileItemMenu, newDpi);
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Sets the flag before anything else, so a second call returns at once; from the finalizer
        /// disposing is false and only the flag is set.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (_disposed)
            {
                return;
            }

            _disposed = true;

            if (!disposing)       { return; }

            // Dispose managed resources.
            RemoveHandler(FileList.LoadingComplete, new RoutedEventHandler(LoadingComplete));
            RemoveHandler(FileList.LoadingDelayed, new RoutedEventHandler(LoadingDelayed));
            // Clearing the bindings also removes the toggle-preview binding added in the
            // constructor.
            CommandBindings.Clear();
            PreviewPanel?.Dispose();
            FileList?.Dispose();
        }

        /// <summary>
        /// Passes false so no other objects are touched during finalization.
        /// </summary>
        ~FileListWithPreview()
        {
            Dispose(false);
        }
    }
}
