// Stand-in for System.Windows.Forms.Integration.WindowsFormsHost (WindowsFormsIntegration, absent in Mono): only
// EnableWindowsFormsInterop, which 026's ComHelper and 008's start call before WinForms windows open beside WPF ones.
namespace System.Windows.Forms.Integration
{
    public class WindowsFormsHost
    {
        /// <summary>Hands WPF's message loop on to WinForms windows; there is no WPF message loop here, so nothing to hand on.</summary>
        public static void EnableWindowsFormsInterop()
        {
        }
    }
}
