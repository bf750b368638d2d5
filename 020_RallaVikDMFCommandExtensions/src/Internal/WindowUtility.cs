using System.Diagnostics;
using System.Windows;
using System.Windows.Interop;

namespace RallaVik.DMF.CommandExtensions.Internal
{
    internal static class WindowUtility
    {
        /// <summary>
        /// Owns the dialog by the host process's main window, so it stays centred on and in front of it.
        /// </summary>
        internal static void SetProcessMainWindowOwner(Window window)
        {
            new WindowInteropHelper(window).Owner = Process.GetCurrentProcess().MainWindowHandle;
        }
    }
}
