/*
 * Runs a modal dialog that edits a working copy of the mode list and the compact navigation flag.
 * The constructor only sets localized texts and stores its inputs. Items is built on Loaded from
 * shallow copies of the current items, with every supported mode not yet present appended as
 * hidden, and Reset and Cancel rebuild it the same way. Property setters renotify the computed
 * CanMoveUp, CanMoveDown and CanConfigureModeItems. CanConfigureModeItems stays false while
 * loading or while a configuration file is applied.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions.Controls.ModeSelector
{
    public partial class ModeSelectorOptions : ChildWindow
    {
        private ObservableCollection<ModeItem> _items;
        private int _selectedIndex;
        private bool _isConfigurationFileApplied;
        private bool _isCompactNavigationEnabled;

        /// <summary>
        /// The full set of supported modes. It fills in missing modes and, if building Items fails,
        /// is shown as is without copying.
        /// </summary>
        private readonly List<ModeItem> _supportedModeItems;
        /// <summary>
        /// Kept unchanged so that Loaded, Reset and Cancel can rebuild Items from it.
        /// </summary>
        private readonly List<ModeItem> _initialCurrentModeItems;
        private readonly bool _initialCompactModeNavigationEnabled;

        /// <summary>
        /// CanMoveDown depends on Items.Count, so it is renotified whenever the collection is
        /// replaced.
        /// </summary>
        public ObservableCollection<ModeItem> Items
        {
            get { return _items; }
            set
            {
                _items = value;
                OnPropertyChanged();
                OnPropertyChanged("CanMoveDown");
            }
        }
        private bool _isNotExcluded = true;
        public bool IsNotExcluded
        {
            get { return _isNotExcluded; }
            set
            {
                _isNotExcluded = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Both move flags depend on the index, so both are renotified on every set.
        /// </summary>
        public int SelectedIndex
        {
            get { return _selectedIndex; }
            set
            {
                _selectedIndex = value;
                OnPropertyChanged();
                OnPropertyChanged("CanMoveDown");
                OnPropertyChanged("CanMoveUp");
            }
        }
        /// <summary>
        /// Starts true so that CanConfigureModeItems stays false until the Loaded handler has built
        /// Items.
        /// </summary>
        private bool _isLoading = true;
        public bool IsLoading
        {
            get { return _isLoading; }
            set
            {
                _isLoading = value;
                OnPropertyChanged();
                OnPropertyChanged("CanConfigureModeItems");
            }
        }

        public bool IsConfigurationFileApplied
        {
            get { return _isConfigurationFileApplied; }
            set
            {
                _isConfigurationFileApplied = value;
                OnPropertyChanged();
                OnPropertyChanged("CanConfigureModeItems");
            }
        }

        public bool IsCompactNavigationEnabled
        {
            get { return _isCompactNavigationEnabled; }
            set
            {
                _isCompactNavigationEnabled = value;
                OnPropertyChanged();
            }
        }

        public bool CanMoveUp
        {
            get { return SelectedIndex > 0; }
        }

        /// <summary>
        /// With 4 items, index 2 gives true and index 3 gives false. An index of -1, meaning no
        /// selection, or a null Items also gives false.
        /// </summary>
        public bool CanMoveDown
        {
            get { return SelectedIndex >= 0 && Items != null && SelectedIndex < Items.Count - 1; }
        }
        public bool CanConfigureModeItems
        {
            get
            {
                return !IsLoading && !IsConfigurationFileApplied;
            }
        }

        /// <summary>
        /// Items stays null here and is built only when the dialog raises Loaded.
        /// </summary>
        public ModeSelectorOptions(List<ModeItem> currentModeItems, List<ModeItem> supportedModeItems, bool isConfigurationFileApplied, bool isCompactNavigationEnabled)
        {
            InitializeComponent();

            MoveUpButton.ToolTip = Application.Current.Resources["_DMF__MoveUp"].ToString();
            MoveDownButton.ToolTip = Application.Current.Resources["_DMF__MoveDown"].ToString();
            ResetButton.Content = Application.Current.Resources["_DMF_Reset"].ToString();
            OkButton.Content = Application.Current.Resources["_DMF_P80_OKAccept"].ToString();
            CancelButton.Content = Application.Current.Resources["_DMF_P81_Cancel"].ToString();
            Title = Application.Current.Resources["_DMF_ModeOptions"].ToString();
            DescriptionTextBlock.Text = Application.Current.Resources["_DMF_ModeOrder"].ToString();
            ConfigFileAppliedInformationTextBlock.Text = Application.Current.Resources["_DMF_ModeOptionsSetFromConfigurationFile"].ToString();
            CompactNavigationCheckbox.Content = Application.Current.Resources["_DMF_CompactNavigation"].ToString();

            IsConfigurationFileApplied = isConfigurationFileApplied;
            _initialCompactModeNavigationEnabled = isCompactNavigationEnabled;
            _initialCurrentModeItems = currentModeItems;
            _supportedModeItems = supportedModeItems;
        }

        /// <summary>
        /// Example: current items Search, Browse with four supported modes give Search, Browse,
        /// hidden Favorites, hidden Recents. On an exception the supported items are used directly,
        /// and the compact flag is left unchanged.
        /// </summary>
        private void InitializeModeOptions(IEnumerable<ModeItem> modeItems, bool isCompactNavigationEnabled)
        {
            try
            {
                var clonedModeItems = modeItems.Select(item => item.ShallowCopy()).ToList();
                // Filling in runs only when the copy holds fewer items than the supported list.
                if (clonedModeItems.Count < _supportedModeItems.Count)
                {
                    AddHiddenModeItems(clonedModeItems);
                }
                Items = new ObservableCollection<ModeItem>(clonedModeItems);
                OnPropertyChanged("Items");
                IsCompactNavigationEnabled = isCompactNavigationEnabled;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(string.Format("Failed to initialise mode options. Falling back to all supported modes. Exception: {0}", ex));
                Items = new ObservableCollection<ModeItem>(_supportedModeItems);
            }
        }

        /// <summary>
        /// Appends to the passed list in place rather than returning a new one.
        /// </summary>
        private void AddHiddenModeItems(List<ModeItem> availableModeItems)
        {
            var excludedModeIdentifiers = new HashSet<ViewMode>(availableModeItems.Select(p => p.ModeIdentifier));
            // Hidden items keep the order of the supported list. Copies of the supported items
            // are marked hidden and added.
            var hiddenItems = _supportedModeItems.Where(p => !excludedModeIdentifiers.Contains(p.ModeIdentifier)).Select(p => p.ShallowCopy()).ToList();
            foreach (var modeItem in hiddenItems)
            {
                modeItem.IsAvailable = false;
            }
            availableModeItems.AddRange(hiddenItems);
        }

        /// <summary>
        /// IsLoading is cleared in finally, so CanConfigureModeItems can become true even if
        /// building Items failed.
        /// </summary>
        private void ModeItemsOptions_OnLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                InitializeModeOptions(_initialCurrentModeItems, _initialCompactModeNavigationEnabled);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(string.Format("Exception occurred after loading mode options dialog: {0}", ex));
            }
            finally
            {
                IsLoading = false;
            }
        }

        /// <summary>
        /// Works from the list box's own selection. ObservableCollection.Move shifts the item one
        /// place, for example from index 2 to 1, and raises a Move change. The top item cannot move
        /// up.
        /// </summary>
        private void MoveUpButton_OnClick(object sender, RoutedEventArgs e)
        {
            if (ModeItemsListBox.SelectedIndex == -1)
            {
                return;
            }
            var selectedIndex = ModeItemsListBox.SelectedIndex;
            if (selectedIndex > 0)
            {
                Items.Move(selectedIndex, selectedIndex - 1);
            }
        }

        /// <summary>
        /// Mirrors move up: the last item, at Count - 1, cannot move further down.
        /// </summary>
        private void MoveDownButton_OnClick(object sender, RoutedEventArgs e)
        {
            if (ModeItemsListBox.SelectedIndex == -1)
            {
                return;
            }
            var selectedIndex = ModeItemsListBox.SelectedIndex;
            if (selectedIndex < Items.Count - 1)
            {
                Items.Move(selectedIndex, selectedIndex + 1);
            }
        }

        /// <summary>
        /// OK closes only when at least one mode is available; otherwise the dialog stays open.
        /// With a configuration file applied the result is false, so the caller applies nothing.
        /// </summary>
        private void OkButton_Click(object sender, RoutedEventArgs e)
        {
            if (Items.Any(x => x.IsAvailable))
            {
                DialogResult = !IsConfigurationFileApplied;
                Close();
            }
        }

        /// <summary>
        /// The working list is rebuilt before closing, so Items no longer holds the edits even if
        /// it is read after the false result.
        /// </summary>
        private void CancelButton_OnClick(object sender, RoutedEventArgs e)
        {
            Reset();
            DialogResult = false;
            Close();
        }

        private void ResetButton_OnClick(object sender, RoutedEventArgs e)
        {
            Reset();
        }

        /// <summary>
        /// Rebuilds Items from new copies of the initial list and restores the initial compact
        /// flag, discarding all edits.
        /// </summary>
        private void Reset()
        {
            InitializeModeOptions(_initialCurrentModeItems, _initialCompactModeNavigationEnabled);
        }

        /// <summary>
        /// A close with no result yet is recorded as false. A result already set by OK or Cancel is
        /// kept.
        /// </summary>
        private void ModeOptions_OnClosing(object sender, CancelEventArgs e)
        {
            if (DialogResult != null)
            {
                return;
            }
            DialogResult = false;
        }
    }
}
