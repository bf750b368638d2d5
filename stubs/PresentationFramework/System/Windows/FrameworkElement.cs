// Stand-in for System.Windows.FrameworkElement (PresentationFramework, absent in Mono): base class of TreeViewItem, see the .csproj.
namespace System.Windows
{
    public class FrameworkElement : UIElement
    {
    }
}
