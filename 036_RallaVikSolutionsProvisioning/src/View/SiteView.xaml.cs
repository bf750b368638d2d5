using RallaVik.DMF.Extensibility;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.Solutions.Provisioning.ViewModel;

namespace RallaVik.Solutions.Provisioning.View
{
    /// <summary>
    /// Lists the options of the menu that can work on the item and provisions the chosen ones (SiteViewModel).
    /// </summary>
    public partial class SiteView : ChildWindow
    {
        public readonly SiteViewModel svvm;

        public SiteView(UIMenuContext menuContext, IDMFTreeViewItem item)
        {
            InitializeComponent();
            DataContext = svvm = new SiteViewModel(menuContext, item);
            Loaded += async (sender, e) => await svvm.LoadAsync(this);
        }
    }
}
