using RallaVik.Solutions.Provisioning.Internal;

namespace RallaVik.Solutions.Provisioning.ViewModel
{
    /// <summary>
    /// One option of a menu (a package option) as the dialogs list it.
    /// </summary>
    public class FeatureViewModel : ViewModelBase
    {
        private bool _isSelected;

        public FeatureViewModel(string packageKey, string key, bool isSelected, string description, string title,
            bool includeList, bool includeRepair, bool includeConfigurationZipFiles)
        {
            PackageKey = packageKey;
            Key = key;
            _isSelected = isSelected;
            Description = description;
            Title = title;
            IncludeList = includeList;
            IncludeRepair = includeRepair;
            IncludeConfigurationZipFiles = includeConfigurationZipFiles;
        }

        public string PackageKey { get; }
        public string Key { get; }
        public string Description { get; }
        public string Title { get; }
        public bool IncludeList { get; }
        public bool IncludeRepair { get; }
        public bool IncludeConfigurationZipFiles { get; }

        public bool IsSelected { get => _isSelected; set { _isSelected = value; OnPropertyChanged(nameof(IsSelected)); } }
    }
}
