// Stand-in for System.Windows.Forms.Integration.ElementHost (WindowsFormsIntegration, absent in Mono): the WinForms
// control of the Outlook add-in's panes (024) that holds their WPF content; it keeps the child and renders nothing.
namespace System.Windows.Forms.Integration
{
    public class ElementHost : Control
    {
        public UIElement Child { get; set; }
    }
}
