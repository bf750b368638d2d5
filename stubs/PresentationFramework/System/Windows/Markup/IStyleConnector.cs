// Stand-in for System.Windows.Markup.IStyleConnector (PresentationFramework, absent in Mono): implemented by 018's TreeView
// (its compiled XAML), which the Outlook add-in's start names (GetDmfTreeView), see the .csproj.
namespace System.Windows.Markup
{
    public interface IStyleConnector
    {
        void Connect(int connectionId, object target);
    }
}
