// Stand-in for System.Windows.Controls.TreeViewItem (PresentationFramework, absent in Mono): type of TreeItemVM.currentTreeItem and IDMFTreeViewItem.Item, see the .csproj.
namespace System.Windows.Controls
{
    public class TreeViewItem : HeaderedItemsControl
    {
    }
}
