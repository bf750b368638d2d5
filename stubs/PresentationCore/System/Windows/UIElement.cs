// Stand-in for System.Windows.UIElement (PresentationCore, absent in Mono): base class of TreeViewItem, RaiseEvent, which
// 018's view-models call on their tree item (TreeItemVM.UpdateInfoPanel), and the command bindings a host gives its
// plug-ins' commands (the target RoutedCommand runs them on), see the .csproj.
using System.Windows.Input;

namespace System.Windows
{
    public class UIElement : Media.Visual, IInputElement
    {
        public CommandBindingCollection CommandBindings { get; } = new CommandBindingCollection();

        /// <summary>Raises a routed event from this element; there is no element tree or handler here for it to reach.</summary>
        public void RaiseEvent(RoutedEventArgs e)
        {
            if (e.Source == null)
                e.Source = this;
        }
    }
}
