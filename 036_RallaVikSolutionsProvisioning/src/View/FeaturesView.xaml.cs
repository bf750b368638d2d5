using RallaVik.DMF.Extensibility;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.Solutions.Provisioning.ViewModel;

namespace RallaVik.Solutions.Provisioning.View
{
    /// <summary>
    /// Lists the options of the menu that can work on the item and provisions the chosen ones (FeaturesViewModel).
    /// </summary>
    public partial class FeaturesView : ChildWindow
    {
        public readonly FeaturesViewModel fvvm;

        public FeaturesView(UIMenuContext menuContext, IDMFTreeViewItem item)
        {
            InitializeComponent();
            DataContext = fvvm = new FeaturesViewModel(menuContext, item);
            Loaded += async (sender, e) => await fvvm.LoadAsync(this);
        }
    }
}
