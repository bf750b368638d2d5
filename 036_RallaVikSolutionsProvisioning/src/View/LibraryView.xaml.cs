using RallaVik.DMF.Extensibility;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.Solutions.Provisioning.ViewModel;

namespace RallaVik.Solutions.Provisioning.View
{
    /// <summary>
    /// Lists the options of the menu that can work on the item and provisions the chosen ones (LibraryViewModel).
    /// </summary>
    public partial class LibraryView : ChildWindow
    {
        public readonly LibraryViewModel lvvm;

        public LibraryView(UIMenuContext menuContext, IDMFTreeViewItem item)
        {
            InitializeComponent();
            DataContext = lvvm = new LibraryViewModel(menuContext, item);
            Loaded += async (sender, e) => await lvvm.LoadAsync(this);
        }
    }
}
