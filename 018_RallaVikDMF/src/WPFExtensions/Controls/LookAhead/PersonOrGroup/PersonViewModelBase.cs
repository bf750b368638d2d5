using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using RallaVik.DMF.WPFExtensions.Controls.LookAhead.Base;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.Controls.LookAhead.PersonOrGroup
{
    /// <summary>
    /// Look-ahead search for people (and groups): typed text is searched, matches are offered and
    /// picked ones are kept in SelectedUsers. Derived classes say where to search.
    /// </summary>
    public abstract class PersonViewModelBase : ILookAheadViewModel, INotifyPropertyChanged
    {
        private readonly ObservableCollection<miveRenPersonOrGroup> _selected = new ObservableCollection<miveRenPersonOrGroup>();
        private List<miveRenPersonOrGroup> _matches = new List<miveRenPersonOrGroup>();
        private string _searchText = string.Empty;
        private bool _searching;
        private bool _showSearchDropdown;

        protected PersonViewModelBase(bool allowMultipleSelection)
        {
            AllowMultipleSelection = allowMultipleSelection;
            _selected.CollectionChanged += (s, e) =>
            {
                OnPropertyChanged(nameof(HasSelectedItems));
                SelectedItemsChanged?.Invoke(this, EventArgs.Empty);
            };
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public event EventHandler SelectedItemsChanged;

        public IEnumerable<miveRenPersonOrGroup> SelectedUsers => _selected;

        /// <summary>Whether a typed e-mail address may be picked as it is.</summary>
        public bool AllowEmailAddresses { get; set; }

        public string SearchText
        {
            get => _searchText;
            set
            {
                _searchText = value ?? string.Empty;
                OnPropertyChanged();
            }
        }

        public string ButtonImage => null;
        public bool EnableActionButton => !string.IsNullOrWhiteSpace(SearchText);
        public bool AllowMultipleSelection { get; }
        public bool Searching { get => _searching; private set { _searching = value; OnPropertyChanged(); } }
        public bool HasSelectedItems => _selected.Count > 0;
        public bool HasMatches => _matches.Count > 0;
        public bool HasNoMatches => !Searching && _matches.Count == 0 && !string.IsNullOrWhiteSpace(SearchText);
        public bool ShowSearchDropdown { get => _showSearchDropdown; set { _showSearchDropdown = value; OnPropertyChanged(); } }
        public bool AllowFillInValues => AllowEmailAddresses;
        public IEnumerable SelectedItems => _selected;
        public IEnumerable SearchItems => _matches;

        /// <summary>Finds the people and groups matching the text.</summary>
        protected abstract Task<IEnumerable<miveRenPersonOrGroup>> FindAsync(string text);

        public Task SearchAllAsync() => SearchAsync();

        public async Task SearchAsync()
        {
            var text = SearchText;
            if (string.IsNullOrWhiteSpace(text))
            {
                ClearSearch();
                return;
            }

            Searching = true;
            try
            {
                _matches = (await FindAsync(text)).Where(p => !_selected.Any(s => SamePrincipal(s, p))).ToList();
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                _matches = new List<miveRenPersonOrGroup>();
            }
            finally
            {
                Searching = false;
            }

            ShowSearchDropdown = true;
            OnMatchesChanged();
        }

        public void ExecuteButtonAction(object sender) => _ = SearchAsync();

        public void AddToSelectedItems(object item)
        {
            if (!(item is miveRenPersonOrGroup person) || _selected.Any(s => SamePrincipal(s, person))) return;
            if (!AllowMultipleSelection) _selected.Clear();
            _selected.Add(person);
            ClearSearch();
        }

        public void RemoveSelectedItem(object item)
        {
            if (item is miveRenPersonOrGroup person) _selected.Remove(person);
        }

        /// <summary>Adds the typed text as a person when it is an e-mail address and those are allowed.</summary>
        public void AddFillInValueToSelectedItems()
        {
            var text = SearchText.Trim();
            if (!AllowFillInValues || text.IndexOf('@') <= 0) return;
            AddToSelectedItems(new miveRenPersonOrGroup(-1, text, text) { Email = text });
        }

        public object LastOrDefaultSelectedItem() => _selected.LastOrDefault();

        public void ClearSearch()
        {
            SearchText = string.Empty;
            _matches = new List<miveRenPersonOrGroup>();
            ShowSearchDropdown = false;
            OnMatchesChanged();
        }

        public string GetItemLabel(object item) => (item as miveRenPersonOrGroup)?.DisplayName ?? string.Empty;

        public string GetItemDescription(object item) =>
            item is miveRenPersonOrGroup p ? (string.IsNullOrEmpty(p.Email) ? p.LoginName : p.Email) : string.Empty;

        protected void OnPropertyChanged([CallerMemberName] string propertyName = null) =>
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        private static bool SamePrincipal(miveRenPersonOrGroup a, miveRenPersonOrGroup b) =>
            a.Id != -1 && a.Id == b.Id || string.Equals(a.LoginName, b.LoginName, StringComparison.OrdinalIgnoreCase);

        private void OnMatchesChanged()
        {
            OnPropertyChanged(nameof(SearchItems));
            OnPropertyChanged(nameof(HasMatches));
            OnPropertyChanged(nameof(HasNoMatches));
        }
    }
}
