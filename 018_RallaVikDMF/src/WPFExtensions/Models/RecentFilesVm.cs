/*
 * Tree node for the recent-files entry: it builds a RecentFilesItemFilter paged by the
 * FileListReturnRows setting, while the files themselves are held in RecentFiles rather than shown
 * as tree children.
 */
namespace RallaVik.DMF.WPFExtensions.Models
{
    using System.Collections.ObjectModel;
    using RallaVik.DMF.Types;
    using RallaVik.DMF.WPFExtensions.Utilities;

    [FileOpeningIsSupportedWhenTreeItemSelected]
    public sealed class RecentFilesVM : TreeItemVM
    {
        /// <summary>
        /// Read once per type; it is null when no WPF Application exists or the "_DMF_RecentFiles"
        /// key is absent, in which case Name falls back to "Recent Files".
        /// </summary>
        private static readonly string s_resourceRecentFilesName = System.Windows.Application.Current?.Resources["_DMF_RecentFiles"]?.ToString();

        public override string WebUrl => string.Empty;

        public override bool SupportsNavigation => true;

        public override bool HasChildren => false;

        public override string Name => string.IsNullOrEmpty(s_resourceRecentFilesName) ? "Recent Files" : s_resourceRecentFilesName;

        public override ItemFilter CreateFilter() => new RecentFilesItemFilter
        {
            PageSize = DMFUtilities.DMFSettings.Current.FileListReturnRows.Value,
            CorrelationId = ItemFilter.NewCorrelationId()
        };

        public ObservableCollection<RecentFileItem> RecentFiles { get; set; } = new ObservableCollection<RecentFileItem>();
    }
}
