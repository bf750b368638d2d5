// Stand-in for System.Windows.Controls.UserControl (PresentationFramework, absent in Mono): base class of 018's TreeView,
// which the Outlook add-in's start names (GetDmfTreeView), see the .csproj.
namespace System.Windows.Controls
{
    public class UserControl : ContentControl
    {
    }
}
