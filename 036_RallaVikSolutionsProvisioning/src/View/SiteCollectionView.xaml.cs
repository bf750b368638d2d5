using RallaVik.DMF.Extensibility;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.Solutions.Provisioning.ViewModel;

namespace RallaVik.Solutions.Provisioning.View
{
    /// <summary>
    /// Lists the options of the menu that can work on the item and provisions the chosen ones (SiteCollectionViewModel).
    /// </summary>
    public partial class SiteCollectionView : ChildWindow
    {
        public readonly SiteCollectionViewModel mvvm;

        public SiteCollectionView(UIMenuContext menuContext, IDMFTreeViewItem webAppItem, string hubSiteUrl)
        {
            InitializeComponent();
            DataContext = mvvm = new SiteCollectionViewModel(menuContext, webAppItem, hubSiteUrl);
            Loaded += async (sender, e) => await mvvm.LoadAsync(this);
        }
    }
}
