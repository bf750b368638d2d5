using RallaVik.DMF.Extensibility;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.Solutions.Provisioning.ViewModel;

namespace RallaVik.Solutions.Provisioning.View
{
    /// <summary>
    /// Lists the options of the menu that can work on the item and provisions the chosen ones (ChannelsViewModel).
    /// </summary>
    public partial class ChannelsView : ChildWindow
    {
        public readonly ChannelsViewModel cvm;

        public ChannelsView(UIMenuContext menuContext, IDMFTreeViewItem item)
        {
            InitializeComponent();
            DataContext = cvm = new ChannelsViewModel(menuContext, item);
            Loaded += async (sender, e) => await cvm.LoadAsync(this);
        }
    }
}
