/*
 * Drives a control that lists view modes and runs the selected mode's command. LoadModes reads
 * mode names and a compact-navigation flag from a local JSON config file, or else from the DMF
 * settings, and turns each known name into a new default item; with no names it shows the four
 * default modes. The options menu hands the current list to a ModeSelectorOptions dialog. On an
 * accepted result it replaces ModeItems, restores the earlier selection where that mode is still
 * available, and saves the available modes through the registry service.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions.Controls.ModeSelector
{
    public partial class ModeSelector : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// True when the last LoadModes took its options from the local config file. The options
        /// dialog receives this flag, and while it is true the dialog returns no accepted result.
        /// </summary>
        private bool _isConfigurationFileApplied;
        private ObservableCollection<ModeItem> _modeItems;
        private int _selectedIndex;
        private bool _isCompactNavigationEnabled;

        /// <summary>
        /// Each read calls LoadDefaultModes, so it returns new item instances that are never shared
        /// with ModeItems or with an earlier read.
        /// </summary>
        private static List<ModeItem> DefaultModes
        {
            get { return LoadDefaultModes(); }
        }

        public ObservableCollection<ModeItem> ModeItems
        {
            get { return _modeItems; }
            set
            {
                _modeItems = value;
                OnPropertyChanged();
            }
        }

        public int SelectedIndex
        {
            get { return _selectedIndex; }
            set
            {
                if (_selectedIndex == value)
                {
                    return;
                }
                _selectedIndex = value;
                OnPropertyChanged();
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

        /// <summary>
        /// Path of the local JSON override, built from the store folder when the control is
        /// created. When it deserializes, it takes precedence over the DMF settings.
        /// </summary>
        private readonly string _localConfigurationFilePath = Path.Combine(DMFUtilities.RegistryUtils.GetStoreFolder(), "Config", "outlookModeOptions.json.config");

        public ModeSelector()
        {
            InitializeComponent();
            OptionsMenuItem.Header = Application.Current.Resources["_DMF_ModeOptions"].ToString();
        }

        /// <summary>
        /// Selects the item for the mode by its position. A mode that is not in the list selects
        /// index 0, and an empty or unset list leaves the selection unchanged.
        /// </summary>
        public void SetMode(ViewMode mode)
        {
            if (ModeItems == null || !ModeItems.Any())
            {
                return;
            }
            var modeItem = GetModeItemForMode(mode);
            var index = modeItem != null ? ModeItems.IndexOf(modeItem) : 0;
            SelectedIndex = index;
        }

        /// <summary>
        /// ShowMode and HideMode only flip IsAvailable on the matching item and do not save; a mode
        /// absent from ModeItems is ignored.
        /// </summary>
        public void ShowMode(ViewMode mode)
        {
            var modeItem = GetModeItemForMode(mode);
            if (modeItem != null)
            {
                modeItem.IsAvailable = true;
            }
        }

        public void HideMode(ViewMode mode)
        {
            var modeItem = GetModeItemForMode(mode);
            if (modeItem != null)
            {
                modeItem.IsAvailable = false;
            }
        }

        public void LoadModes()
        {
            try
            {
                var modeOptions = LoadModeOptionsFromSettings();
                var availableModes = modeOptions?.Modes;
                // A missing options object and an empty mode list both count as unconfigured, so
                // the defaults are shown with compact navigation off.
                if (availableModes == null || !availableModes.Any())
                {
                    ModeItems = new ObservableCollection<ModeItem>(DefaultModes);
                    IsCompactNavigationEnabled = false;
                    return;
                }

                ModeItems = GetModeItemsCollectionFromAvailableModes(availableModes);
                IsCompactNavigationEnabled = modeOptions.UseCompactNavigation;
            }
            catch (Exception ex)
            {
                // Any failure while reading or mapping options falls back to the defaults, and the
                // compact flag keeps whatever value it had before.
                DMFUtilities.Trace.WriteError(string.Format("Failed to load Outlook modes. Falling back to default modes. Exception: {0}", ex));
                ModeItems = new ObservableCollection<ModeItem>(DefaultModes);
            }
        }

        private ModeOptions LoadModeOptionsFromSettings()
        {
            ModeOptions modeOptions;
            // The config file is tried first. The DMF settings are reloaded and read only when the
            // file cannot be deserialized.
            if (JsonSerializer.TryDeserializeFromFile(_localConfigurationFilePath, out ModeOptions localModeOptions))
            {
                modeOptions = localModeOptions;
                _isConfigurationFileApplied = true;
            }
            else
            {
                DMFUtilities.DMFSettings.Current.OutlookModeOptions.Reload();
                modeOptions = DMFUtilities.DMFSettings.Current.OutlookModeOptions.Value;
                _isConfigurationFileApplied = false;
            }
            return modeOptions;
        }

        /// <summary>
        /// Builds items in the order of the given names, taking each one from a new default list.
        /// For example, Search, Browse, Unknown gives Search then Browse. Names that do not parse
        /// to a ViewMode, or that parse to one with no default item, are skipped, so the result may
        /// be empty.
        /// </summary>
        private static ObservableCollection<ModeItem> GetModeItemsCollectionFromAvailableModes(IEnumerable<string> availableModes)
        {
            var modeItems = new List<ModeItem>();
            foreach (var modeIdentifier in availableModes)
            {
                if (!Enum.TryParse(modeIdentifier, out ViewMode viewMode))
                {
                    continue;
                }

                var modeItem = DefaultModes.FirstOrDefault(x => x.ModeIdentifier == viewMode);
                if (modeItem != null)
                {
                    modeItems.Add(modeItem);
                }
            }
            return new ObservableCollection<ModeItem>(modeItems);
        }

        /// <summary>
        /// Persists only the available modes, as names in their current order, together with the
        /// compact flag. Hidden modes are dropped, so the next LoadModes shows just these. Errors
        /// are logged and not rethrown.
        /// </summary>
        private static void SaveModes(IEnumerable<ModeItem> modes, bool isCompactNavigationEnabled)
        {
            try
            {
                var availableModes = modes
                    .Where(x => x.IsAvailable)
                    .Select(x => x.ModeIdentifier.ToString())
                    .ToList();
                var modeOptions = new ModeOptions
                {
                    Modes = availableModes,
                    UseCompactNavigation = isCompactNavigationEnabled
                };
                DMFUtilities.DMFSettings.Current.OutlookModeOptions.Value = modeOptions;
                // The whole current settings object, carrying the new mode options, is sent
                // through the registry service.
                ServiceClient.RegistryServiceNoCallBack.RunOnChannel(proxy => proxy.SaveUserOptions(DMFUtilities.DMFSettings.Current));
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(string.Format("Failed to save Outlook mode options: {0}", ex));
            }
        }

        /// <summary>
        /// The default order is Browse, Favorites, Recents, Search, and every item is available.
        /// </summary>
        private static List<ModeItem> LoadDefaultModes()
        {
            var browseItem = new ModeItem
            {
                ModeIdentifier = ViewMode.Browse,
                Command = RibbonCommands.BrowseMode
            };

            var favoritesItem = new ModeItem
            {
                ModeIdentifier = ViewMode.Favorites,
                Command = RibbonCommands.FavoritesMode
            };

            var recentItem = new ModeItem
            {
                ModeIdentifier = ViewMode.Recents,
                Command = RibbonCommands.RecentMode
            };

            var searchItem = new ModeItem
            {
                ModeIdentifier = ViewMode.Search,
                Command = RibbonCommands.SearchMode
            };

            var modeItems = new List<ModeItem> {
                browseItem,
                favoritesItem,
                recentItem,
                searchItem
            };

            return modeItems;
        }

        /// <summary>
        /// Returns null when no item has the mode. ModeItems must not be null.
        /// </summary>
        private ModeItem GetModeItemForMode(ViewMode mode)
        {
            return ModeItems.FirstOrDefault(x => x.ModeIdentifier == mode);
        }

        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Runs the newly selected item's command with a null parameter. A cleared selection, or an
        /// item without a command, does nothing.
        /// </summary>
        private void ModeList_OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var selectedItem = ModeList.SelectedItem as ModeItem;
            if (selectedItem != null && selectedItem.Command != null)
            {
                selectedItem.Command.Execute(null);
            }
        }

        private void OptionsMenuItem_Click(object sender, RoutedEventArgs e)
        {
            // The current mode is captured before the list is replaced. An index outside the list,
            // such as -1, yields no item and falls back to Browse.
            var selectedMode = ModeItems.ElementAtOrDefault(SelectedIndex)?.ModeIdentifier ?? ViewMode.Browse;
            // The dialog gets a new list holding the current items and a separate new default
            // list. It edits copies, so the current items are not modified by it.
            var modeSelectorOptions = new ModeSelectorOptions(ModeItems.ToList(), DefaultModes, _isConfigurationFileApplied, _isCompactNavigationEnabled);

            // Set dialog owner
            WindowHelper.SetDialogOwner(this, modeSelectorOptions);

            var result = modeSelectorOptions.ShowDialog();
            // A false or null result leaves everything unchanged and unsaved. OK while a config
            // file is applied also gives false.
            if (!result.GetValueOrDefault(false))
            {
                return;
            }

            ModeItems = new ObservableCollection<ModeItem>(modeSelectorOptions.Items);
            IsCompactNavigationEnabled = modeSelectorOptions.IsCompactNavigationEnabled;
            // Selection is restored on the new list before saving, because the old index may now
            // point at a different mode.
            SetSelectedMode(selectedMode);
            SaveModes(ModeItems.ToList(), IsCompactNavigationEnabled);
        }

        /// <summary>
        /// Keeps the earlier mode if it is still available and otherwise picks the first available
        /// one. For example, with Favorites selected and the new list Search, Browse, hidden
        /// Favorites, Search is selected. With nothing available, Browse is passed to SetMode,
        /// which selects it by position whether or not it is available.
        /// </summary>
        private void SetSelectedMode(ViewMode selectedMode)
        {
            if (ModeItems.Any(x => x.ModeIdentifier == selectedMode && x.IsAvailable))
            {
                SetMode(selectedMode);
            }
            else
            {
                var firstAvailableMode = ModeItems.FirstOrDefault(x => x.IsAvailable)?.ModeIdentifier;
                SetMode(firstAvailableMode ?? ViewMode.Browse);
            }
        }
    }
}
