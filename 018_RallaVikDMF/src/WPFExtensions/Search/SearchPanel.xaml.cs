using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Xml.Linq;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.TreeView;

namespace RallaVik.DMF.WPFExtensions.Search
{
    /// <summary>
    /// The search pane (Outlook search mode): pick a server and one of its search masks, fill in the
    /// fields and search. SearchPanel_Search carries the mask to search with as NewValue (null
    /// clears the results); the refiners of the result narrow the next search.
    /// </summary>
    public partial class SearchPanel : UserControl
    {
        public static readonly RoutedEvent SearchPanel_SearchEvent = EventManager.RegisterRoutedEvent(
            "SearchPanel_Search", RoutingStrategy.Bubble, typeof(RoutedPropertyChangedEventHandler<object>), typeof(SearchPanel));

        private SearchMask _lastSearched;

        public SearchPanel()
        {
            InitializeComponent();
            ServerComboBox.ItemsSource = SearchServers;
            SearchServers.CollectionChanged += (s, e) =>
            {
                if (ServerComboBox.SelectedItem == null && SearchServers.Count > 0)
                    ServerComboBox.SelectedIndex = 0;
            };
        }

        public event RoutedPropertyChangedEventHandler<object> SearchPanel_Search
        {
            add { AddHandler(SearchPanel_SearchEvent, value); }
            remove { RemoveHandler(SearchPanel_SearchEvent, value); }
        }

        public ObservableCollection<Server> SearchServers { get; } = new ObservableCollection<Server>();

        public ActiveTreeOwner PanelOwner { get; set; }

        /// <summary>
        /// The mask shown (custom fields of add-ins read it).
        /// </summary>
        public SearchMask SelectedMask
        {
            get { return MaskFields.DataContext as SearchMask; }
            private set { MaskFields.DataContext = value; }
        }

        /// <summary>
        /// True while a search runs: the Search button is off.
        /// </summary>
        public bool IsBusy
        {
            get { return !SearchButton.IsEnabled; }
            set { SearchButton.IsEnabled = !value; }
        }

        /// <summary>
        /// Shows the last search the local service kept and runs it again when asked.
        /// </summary>
        public void SetLastUsedMask(bool executeSearch)
        {
            SearchVM lastSearch = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => lastSearch = proxy.GetLastSearch());
            if (lastSearch?.Mask != null)
            {
                SetMask(lastSearch.Mask, executeSearch);
            }
        }

        /// <summary>
        /// Shows this mask (on its server) with its values, and searches with it when asked.
        /// </summary>
        public void SetMask(SearchMask mask, bool executeSearch)
        {
            if (mask == null)
            {
                return;
            }

            Server server = SearchServers.FirstOrDefault(s =>
                string.Equals(s.path?.OriginalString.TrimEnd('/'), mask.ServerLocation?.TrimEnd('/'), StringComparison.OrdinalIgnoreCase));
            if (server != null && !Equals(ServerComboBox.SelectedItem, server))
            {
                ServerComboBox.SelectedItem = server;
            }

            var masks = (MaskComboBox.ItemsSource as List<SearchMask>) ?? new List<SearchMask>();
            int index = masks.FindIndex(m => SearchMask.IsMatch(m, mask, true));
            if (index >= 0)
            {
                masks[index] = mask;
            }
            else
            {
                masks.Add(mask);
            }

            MaskComboBox.ItemsSource = null;
            MaskComboBox.ItemsSource = masks;
            MaskComboBox.SelectedItem = mask;
            SelectedMask = mask;

            if (executeSearch)
            {
                Search();
            }
        }

        /// <summary>
        /// Keeps the search among the recent searches of the local service.
        /// </summary>
        public void AddOrUpdateRecentSearch(SearchVM search)
        {
            if (search == null)
            {
                return;
            }

            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => proxy.AddRecentSearch(search));
        }

        /// <summary>
        /// Search this site: picks the server of the scope and limits the shown mask to its location.
        /// </summary>
        public async Task SetSearchLocationAsync(string locationName, SearchMask scope)
        {
            await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
            Server server = SearchServers.FirstOrDefault(s =>
                string.Equals(s.path?.OriginalString.TrimEnd('/'), scope?.ServerLocation?.TrimEnd('/'), StringComparison.OrdinalIgnoreCase));
            if (server != null && !Equals(ServerComboBox.SelectedItem, server))
            {
                ServerComboBox.SelectedItem = server;
            }

            if (SelectedMask != null && scope != null)
            {
                SelectedMask.Location = scope.Location;
                SelectedMask.HubSiteId = scope.HubSiteId;
                SelectedMask.DomainFriendlyName = locationName ?? string.Empty;
            }
        }

        /// <summary>Searches everywhere again: the location and hub scope of the mask are cleared.</summary>
        public void ClearRestrictions()
        {
            if (SelectedMask != null)
            {
                SelectedMask.Location = string.Empty;
                SelectedMask.HubSiteId = Guid.Empty;
                SelectedMask.DomainFriendlyName = string.Empty;
            }
        }

        public void ExecuteSearch() => Search();

        public void SetResultRefiners(List<ClientOnlyRefiner> refiners)
        {
            RefinersList.ItemsSource = refiners?.Where(r => r.RefinerEntries?.Any() == true).ToList();
        }

        /// <summary>
        /// Refiners of a server search result: each Refiner element (Name) and its entries
        /// (RefinementName, RefinementValue, RefinementToken, RefinementCount).
        /// </summary>
        public void SetResultRefiners(XDocument results)
        {
            if (results == null)
            {
                SetResultRefiners((List<ClientOnlyRefiner>)null);
                return;
            }

            var refiners = new List<ClientOnlyRefiner>();
            foreach (XElement refinerElement in results.Descendants().Where(e => e.Name.LocalName == "Refiner"))
            {
                string name = (string)refinerElement.Attribute("Name") ?? Value(refinerElement, "Name");
                var refiner = new ClientOnlyRefiner(name);
                foreach (XElement entry in refinerElement.Descendants().Where(e => e.Elements().Any(c => c.Name.LocalName == "RefinementName")))
                {
                    long.TryParse(Value(entry, "RefinementCount"), out long count);
                    refiner.RefinerEntries.Add(new ClientOnlyRefinerEntry(count, Value(entry, "RefinementName"),
                        Value(entry, "RefinementToken"), Value(entry, "RefinementValue")));
                }

                refiners.Add(refiner);
            }

            SetResultRefiners(refiners);
        }

        private static string Value(XElement element, string childName)
        {
            return element.Elements().FirstOrDefault(e => e.Name.LocalName == childName)?.Value;
        }

        private void Search()
        {
            SearchMask mask = SelectedMask;
            if (mask == null)
            {
                return;
            }

            SearchMask searched = mask.SerializeClone();
            RaiseEvent(new RoutedPropertyChangedEventArgs<object>(_lastSearched, searched, SearchPanel_SearchEvent));
            _lastSearched = searched;
        }

        private void ServerComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!(ServerComboBox.SelectedItem is Server server))
            {
                return;
            }

            List<SearchMask> masks = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                masks = proxy.GetSearchMasks(server.path.OriginalString, server));
            MaskComboBox.ItemsSource = masks ?? new List<SearchMask>();
            MaskComboBox.SelectedIndex = masks?.Count > 0 ? 0 : -1;
        }

        private void MaskComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            SelectedMask = MaskComboBox.SelectedItem as SearchMask;
            RefinersList.ItemsSource = null;
        }

        private void SearchButton_Click(object sender, RoutedEventArgs e)
        {
            SelectedMask?.RefinerList?.ClearRefinerFilters();
            Search();
        }

        private void ResetButton_Click(object sender, RoutedEventArgs e)
        {
            SelectedMask?.Controls?.ForEach(c => c.Reset());
            SelectedMask?.RefinerList?.ClearRefinerFilters();
            RefinersList.ItemsSource = null;
            RaiseEvent(new RoutedPropertyChangedEventArgs<object>(_lastSearched, null, SearchPanel_SearchEvent));
            _lastSearched = null;
        }

        /// <summary>
        /// Narrows the search to the refinement picked: the value on lite (REST) servers, the
        /// server's token otherwise.
        /// </summary>
        private void RefinerEntry_Click(object sender, RoutedEventArgs e)
        {
            var entry = (sender as FrameworkElement)?.DataContext as ClientOnlyRefinerEntry;
            var refiner = (RefinersList.ItemsSource as IEnumerable<ClientOnlyRefiner>)?.FirstOrDefault(r => r.RefinerEntries.Contains(entry));
            SearchMask mask = SelectedMask;
            if (entry == null || refiner == null || mask == null)
            {
                return;
            }

            if (mask.RefinerList == null)
            {
                mask.RefinerList = new RefinerList();
            }

            Refiner maskRefiner = mask.RefinerList.Refiners.FirstOrDefault(r => string.Equals(r.Name, refiner.Name, StringComparison.OrdinalIgnoreCase));
            if (maskRefiner == null)
            {
                maskRefiner = new Refiner(refiner.Name, refiner.Name);
                mask.RefinerList.Refiners.Add(maskRefiner);
            }

            string picked = mask.isLite ? entry.Value ?? entry.Name : entry.Token;
            if (!string.IsNullOrEmpty(picked) && !maskRefiner.SelectedFilters.Contains(picked))
            {
                maskRefiner.SelectedFilters.Add(picked);
            }

            Search();
        }
    }
}
