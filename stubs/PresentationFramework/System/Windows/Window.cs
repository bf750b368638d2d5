// Stand-in for System.Windows.Window (PresentationFramework, absent in Mono): named by a lambda cache field of DMFApplication,
// so its static members (GetValidLicenceCodes, JoinableTaskFactory, SubscribeToEvent) load; see the .csproj.
namespace System.Windows
{
    public class Window : Controls.ContentControl
    {
    }
}
