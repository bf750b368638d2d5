/*
 * Tree node grouping recent searches: the SearchVM items sit in RecentSearches, created empty by
 * the constructor, while HasChildren stays false, and the name is read from the
 * "_DMF_RecentSearches" resource as each instance is built.
 */
using System.Collections.ObjectModel;
using System.Runtime.Serialization;
using System.Windows;

namespace RallaVik.DMF.WPFExtensions.Models
{
    public class RecentSearchesVM : TreeItemVM
    {
        private readonly string _name =
            Application.Current.Resources["_DMF_RecentSearches"].ToString();

        private bool _isExpanded;

        public RecentSearchesVM()
        {
            RecentSearches = new ObservableCollection<SearchVM>();
        }

        public override string WebUrl => string.Empty;
        public override string WebAppUrl => string.Empty;

        public ObservableCollection<SearchVM> RecentSearches { get; set; }

        /// <summary>
        /// DataMember puts the expanded state into data-contract serialization; every set raises
        /// PropertyChanged, even when the value has not changed.
        /// </summary>
        [DataMember]
        public override bool IsExpanded
        {
            get => _isExpanded;
            set
            {
                _isExpanded = value;
                OnPropertyChanged(nameof(IsExpanded));
            }
        }

        public override string Name => _name;

        public override bool HasChildren => false;
    }
}
