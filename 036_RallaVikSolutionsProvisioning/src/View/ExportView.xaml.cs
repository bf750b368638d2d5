using RallaVik.DMF.Extensibility;
using RallaVik.Solutions.Provisioning.Shared.Domain.Paths;

namespace RallaVik.Solutions.Provisioning.View
{
    /// <summary>
    /// Exports the configuration of the selected item into the export folder (ExportViewModel).
    /// </summary>
    public partial class ExportView : ChildWindow
    {
        public ExportView(IDMFTreeViewItem item)
        {
            InitializeComponent();
            exvm.SelectedItem_BaseItemType = item.BaseItemType;
            exvm.SelectedItem_Path = item.Path;
            exvm.SelectedItem_ParentWebUrl = item.WebUrl;
            exvm.SelectedItem_WebAppUrl = item.WebAppUrl;
            exvm.SiteUrl = item.Path;
            exvm.ExportDirectory = FilePaths.Export_Location;
            exvm.Loading = false;
        }
    }
}
