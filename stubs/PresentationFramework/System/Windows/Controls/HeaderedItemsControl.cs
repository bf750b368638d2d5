// Stand-in for System.Windows.Controls.HeaderedItemsControl (PresentationFramework, absent in Mono): base class of TreeViewItem, see the .csproj.
namespace System.Windows.Controls
{
    public class HeaderedItemsControl : ItemsControl
    {
    }
}
