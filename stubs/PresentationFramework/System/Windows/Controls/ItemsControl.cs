// Stand-in for System.Windows.Controls.ItemsControl (PresentationFramework, absent in Mono): base class of TreeViewItem, see the .csproj.
namespace System.Windows.Controls
{
    public class ItemsControl : Control
    {
    }
}
