// Stand-in for System.Windows.UIElement (PresentationCore, absent in Mono): base class of TreeViewItem, see the .csproj.
namespace System.Windows
{
    public class UIElement : Media.Visual
    {
    }
}
