// Stand-in for System.Windows.Controls.TreeView (PresentationFramework, absent in Mono): type of IDMFTreeView.TreeView, see the .csproj.
namespace System.Windows.Controls
{
    public class TreeView : ItemsControl
    {
    }
}
