// Stand-in for System.Windows.Controls.ContentControl (PresentationFramework, absent in Mono): base class of Window, see the .csproj.
namespace System.Windows.Controls
{
    public class ContentControl : Control
    {
    }
}
