// Stand-in for System.Windows.UIElement (PresentationCore, absent in Mono): base class of TreeViewItem, and RaiseEvent, which
// 018's view-models call on their tree item (TreeItemVM.UpdateInfoPanel), see the .csproj.
namespace System.Windows
{
    public class UIElement : Media.Visual
    {
        /// <summary>Raises a routed event from this element; there is no element tree or handler here for it to reach.</summary>
        public void RaiseEvent(RoutedEventArgs e)
        {
            if (e.Source == null)
                e.Source = this;
        }
    }
}
