// Stand-in for System.Windows.Controls.Control (PresentationFramework, absent in Mono): base class of TreeViewItem, see the .csproj.
namespace System.Windows.Controls
{
    public class Control : FrameworkElement
    {
    }
}
