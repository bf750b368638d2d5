// Stand-in for System.Windows.Media.Visual (PresentationCore, absent in Mono): base class of TreeViewItem, see the .csproj.
namespace System.Windows.Media
{
    public abstract class Visual : DependencyObject
    {
    }
}
