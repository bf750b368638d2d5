/*
 * Wraps a file list, DmfFileList, so a user can pick items from a list location and then confirm
 * or cancel. Callers point it at a location through NavigateToLocation, passing either a list path
 * or a ListVM and an optional view. That builds a filter and tells the file list to refresh
 * without its view cache. On Loaded the control applies its selection mode and listens for the
 * file list's routed events for selection changes, loading completion and filter requests.
 * Selection changes republish SelectedItems and OkEnabled for bindings, and the Ok and Cancel
 * buttons raise bubbling routed events for a host to handle.
 */
namespace RallaVik.DMF.WPFExtensions.Controls
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Linq;
    using System.Runtime.CompilerServices;
    using System.Windows;
    using System.Windows.Controls;

    using RallaVik.DMF.Extensibility;
    using RallaVik.DMF.Types;
    using RallaVik.DMF.WPFExtensions.Models;

    /// <summary>
    /// Interaction logic for ListItemSelectionControl.xaml.
    /// </summary>
    public partial class ListItemSelectionControl : INotifyPropertyChanged, IDisposable
    {
        /// <summary>
        /// Raised by Ok_Click and bubbles to ancestors, which can read SelectedItems in their
        /// handler.
        /// </summary>
        internal static readonly RoutedEvent OkClickEvent =
            EventManager.RegisterRoutedEvent(
                "OkClickEvent",
                RoutingStrategy.Bubble,
                typeof(RoutedEventHandler),
                typeof(ListItemSelectionControl));

        /// <summary>
        /// Raised by Cancel_Click only after ClearSelection has replaced the file list's selection
        /// with an empty list.
        /// </summary>
        internal static readonly RoutedEvent CancelClickEvent =
            EventManager.RegisterRoutedEvent(
                "CancelClickEvent",
                RoutingStrategy.Bubble,
                typeof(RoutedEventHandler),
                typeof(ListItemSelectionControl));
        /// <summary>
        /// Defaults to Single. It is read only in the Loaded handler, so a value set after loading
        /// does not reach the list view.
        /// </summary>
        public static readonly DependencyProperty ItemSelectionModeProperty =
            DependencyProperty.Register(
                "ItemSelectionMode",
                typeof(SelectionMode),
                typeof(ListItemSelectionControl),
                new PropertyMetadata(SelectionMode.Single));

        /// <summary>
        /// A reused buffer that the SelectedItems getter clears and refills on every read. A list
        /// returned earlier therefore changes on the next read.
        /// </summary>
        private readonly IList<IDMFFileListItem> _selectedItems = new List<IDMFFileListItem>();

        /// <summary>
        /// Lets the body of Dispose(bool) run at most once.
        /// </summary>
        private bool _disposed;

        /// <summary>
        /// Set only by the path overload of NavigateToLocation, since the ListVM overload leaves it
        /// unchanged. FilterButton_Click does nothing while it is null.
        /// </summary>
        private ListVM _selectedListVm;

        #region Public Properties

        public SelectionMode ItemSelectionMode
        {
            get => (SelectionMode)this.GetValue(ItemSelectionModeProperty);
            set => this.SetValue(ItemSelectionModeProperty, value);
        }

        public IList<IDMFFileListItem> SelectedItems
        {
            // Rebuilds the buffer from the file list's current selection and skips null entries.
            // For example, a selection of [a, null, b] yields [a, b]. A null selection yields an
            // empty list.
            get
            {
                this._selectedItems.Clear();

                if (this.DmfFileList.SelectedItems == null)
                {
                    return this._selectedItems;
                }

                foreach (IDMFFileListItem item in this.DmfFileList.SelectedItems)
                {
                    if (item != null)
                    {
                        this._selectedItems.Add(item);
                    }
                }

                return this._selectedItems;
            }
        }

        /// <summary>
        /// Each read rebuilds SelectedItems through its getter.
        /// </summary>
        public bool OkEnabled => this.SelectedItems.Any();

        public string OkButtonText => DMFUtilities.DMFLanguageCentre.P80_OKAccept();

        public string CancelButtonText => DMFUtilities.DMFLanguageCentre.P81_Cancel();

        #endregion

        #region Internal methods

        internal void NavigateToLocation(string listUrl, string view)
        {
            // Kept so that the filter dialog can later be shown for the same list.
            this._selectedListVm = ListVM.CreateLiteListFromPath(listUrl);

            this.NavigateToLocation(this._selectedListVm, view);
        }

        internal void NavigateToLocation(ListVM listVm, string view)
        {
            this.NavigateToLocation(GetFilterFromVm(listVm, view));
        }

        #endregion

        #region Constructor

        public ListItemSelectionControl()
        {
            this.InitializeComponent();
        }

        #endregion

        #region Private methods

        private void Loading_Completed(object sender, RoutedEventArgs e)
        {
            this.DmfFileList.LoadingCompleted();
        }

        private void NavigateToLocation(SPListFilter filter)
        {
            // The location is set before the refresh, and the view cache is turned off so this
            // refresh uses the new filter.
            this.DmfFileList.ListUri = filter.Location;
            this.DmfFileList.UseViewCache = false;
            this.DmfFileList.RefreshFiles(filter, null);
        }
        private static SPListFilter GetFilterFromVm(ListVM listVm, string view)
        {
            // A null view falls back to the list's default view.
            view = view ?? listVm.DefaultView;

            // Page size comes from the current settings and sorting is ascending. The correlation
            // id joins the process id and a fresh Guid, for example "1234|" followed by the Guid
            // text.
            return new SPListFilter(listVm)
            {
                PageSize = DMFUtilities.DMFSettings.Current.FileListReturnRows.Value,
                SortAscending =  true,
                CorrelationId = $"{Process.GetCurrentProcess().Id}|{Guid.NewGuid()}",
                ViewName = view
            };
        }

        internal void ClearSelection()
        {
            // Assigns a new empty list rather than emptying the existing collection.
            this.DmfFileList.SelectedItems = new List<FileListItem>();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // Clearing first means Cancel handlers see no selection.
            this.ClearSelection();
            this.RaiseEvent(new RoutedEventArgs(CancelClickEvent, this));
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            this.RaiseEvent(new RoutedEventArgs(OkClickEvent, this));
        }

        private void Item_SelectionChanged(object sender, RoutedEventArgs e)
        {
            this.OnPropertyChanged("SelectedItems");
            this.OnPropertyChanged("OkEnabled");
        }

        /// <summary>
        /// Handle the Loaded Event.
        /// </summary>
        /// <param name="sender">The user control.</param>
        /// <param name="e">The EventArgs.</param>
        private void ListItemSelectionControl_Loaded(object sender, RoutedEventArgs e)
        {
            this.DmfFileList.FilesListView.SelectionMode = this.ItemSelectionMode;
            // Handlers are attached on this control, so they catch the file list's routed events
            // as those bubble up.
            this.AddHandler(FileList.SelectedItemChanged, new RoutedEventHandler(this.Item_SelectionChanged));
            this.AddHandler(FileList.LoadingComplete, new RoutedEventHandler(Loading_Completed));
            this.AddHandler(FileList.FilterExecuted, new RoutedEventHandler(FilterButton_Click));
        }

        private void FilterButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (this._selectedListVm == null)
                {
                    return;
                }

                // Shows the filter dialog for the list remembered by the path overload of
                // NavigateToLocation.
                this.DmfFileList.ShowFilterDialog(this._selectedListVm);
            }
            catch (Exception ex)
            {
                // A failure is logged and a generic error box is shown instead of the exception
                // propagating from the event handler.
                DMFUtilities.Trace.WriteError($"Error showing filter dialog for library. {ex}");
                DMFUtilities.DMFMessageBox.ShowError();
            }
        }
        #endregion

        #region Protected methods

        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        protected virtual void Dispose(bool disposing)
        {
            if (this._disposed)
            {
                return;
            }

            this._disposed = true;

            // When called with false, the method only marks the control as disposed.
            if (!disposing)
            {
                return;
            }

            // Delegates compare by target and method, so these new handler instances match the
            // ones added in the Loaded handler.
            this.RemoveHandler(FileList.SelectedItemChanged, new RoutedEventHandler(this.Item_SelectionChanged));
            this.RemoveHandler(FileList.LoadingComplete, new RoutedEventHandler(Loading_Completed));
            this.RemoveHandler(FileList.FilterExecuted, new RoutedEventHandler(FilterButton_Click));

            this.DmfFileList?.Dispose();
        }
        #endregion

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        #region IDisposable member

        public void Dispose()
        {
            this.Dispose(true);
            // Cleanup has already run, so no finalizer call is needed.
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
