using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace RallaVik.DMF.WPFExtensions.Controls.LookAhead.Base
{
    /// <summary>
    /// Look-ahead search: typed text is searched, matches not yet picked are offered and picked
    /// ones are kept in Selected. Derived classes say where to search and how an item reads.
    /// </summary>
    public abstract class LookAheadViewModelBase<T> : ILookAheadViewModel, INotifyPropertyChanged where T : class
    {
        private List<T> _matches = new List<T>();
        private string _searchText = string.Empty;
        private bool _searching;
        private bool _showSearchDropdown;

        protected LookAheadViewModelBase(bool allowMultipleSelection)
        {
            AllowMultipleSelection = allowMultipleSelection;
            Selected.CollectionChanged += (s, e) =>
            {
                OnPropertyChanged(nameof(HasSelectedItems));
                SelectedItemsChanged?.Invoke(this, EventArgs.Empty);
            };
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public event EventHandler SelectedItemsChanged;

        protected ObservableCollection<T> Selected { get; } = new ObservableCollection<T>();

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
        public bool HasSelectedItems => Selected.Count > 0;
        public bool HasMatches => _matches.Count > 0;
        public bool HasNoMatches => !Searching && _matches.Count == 0 && !string.IsNullOrWhiteSpace(SearchText);
        public bool ShowSearchDropdown { get => _showSearchDropdown; set { _showSearchDropdown = value; OnPropertyChanged(); } }
        public virtual bool AllowFillInValues => false;
        public IEnumerable SelectedItems => Selected;
        public IEnumerable SearchItems => _matches;

        /// <summary>Finds the items matching the text.</summary>
        protected abstract Task<IEnumerable<T>> FindAsync(string text);

        /// <summary>Whether two items stand for the same thing.</summary>
        protected virtual bool IsSame(T a, T b) => Equals(a, b);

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
                _matches = (await FindAsync(text)).Where(p => !Selected.Any(s => IsSame(s, p))).ToList();
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                _matches = new List<T>();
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
            if (!(item is T value) || Selected.Any(s => IsSame(s, value))) return;
            if (!AllowMultipleSelection) Selected.Clear();
            Selected.Add(value);
            ClearSearch();
        }

        public void RemoveSelectedItem(object item)
        {
            if (item is T value) Selected.Remove(value);
        }

        public virtual void AddFillInValueToSelectedItems()
        {
        }

        public object LastOrDefaultSelectedItem() => Selected.LastOrDefault();

        public void ClearSearch()
        {
            SearchText = string.Empty;
            _matches = new List<T>();
            ShowSearchDropdown = false;
            OnMatchesChanged();
        }

        public abstract string GetItemLabel(object item);

        public abstract string GetItemDescription(object item);

        protected void OnPropertyChanged([CallerMemberName] string propertyName = null) =>
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        private void OnMatchesChanged()
        {
            OnPropertyChanged(nameof(SearchItems));
            OnPropertyChanged(nameof(HasMatches));
            OnPropertyChanged(nameof(HasNoMatches));
        }
    }
}
