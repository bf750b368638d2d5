using System.Collections.ObjectModel;
using RallaVik.DMF.Types;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>The files shared with the user (OneDrive "shared with me"); selecting it lists them.</summary>
    [FileOpeningIsSupportedWhenTreeItemSelected]
    public class SharedFilesVM : TreeItemVM
    {
        public SharedFilesVM()
        {
            Name = DMFApplication.Current?.GetStringResource("_DMF_SharedFiles") ?? "Shared Files";
        }

        public ObservableCollection<SharedListItem> SharedFiles { get; set; } = new ObservableCollection<SharedListItem>();

        public override string WebUrl => string.Empty;
        public override bool SupportsNavigation => true;
        public override bool HasChildren => false;

        public override ItemFilter CreateFilter() => new SharedItemFilter
        {
            PageSize = DMFUtilities.DMFSettings.Current.FileListReturnRows.Value,
            CorrelationId = ItemFilter.NewCorrelationId()
        };
    }
}
