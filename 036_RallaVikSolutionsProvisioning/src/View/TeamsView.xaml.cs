using RallaVik.DMF.Extensibility;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.Solutions.Provisioning.ViewModel;

namespace RallaVik.Solutions.Provisioning.View
{
    /// <summary>
    /// Lists the options of the menu that can work on the item and provisions the chosen ones (TeamsViewModel).
    /// </summary>
    public partial class TeamsView : ChildWindow
    {
        public readonly TeamsViewModel tvm;

        public TeamsView(UIMenuContext menuContext, IDMFTreeViewItem webAppItem, string hubSiteUrl)
        {
            InitializeComponent();
            DataContext = tvm = new TeamsViewModel(menuContext, webAppItem, hubSiteUrl);
            Loaded += async (sender, e) => await tvm.LoadAsync(this);
        }
    }
}
