using System.Windows;

namespace rallavik.office.utilities
{
    /// <summary>
    /// Base of the WPF dialogs shown inside an Office application: the application's WPF resources are ensured
    /// first, and the dialog stays out of the taskbar.
    /// </summary>
    public class OfficeDialog : Window
    {
        public OfficeDialog()
        {
            ApplicationUtility.EnsureApplicationResources();
            ShowInTaskbar = false;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
        }
    }
}
