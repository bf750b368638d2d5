/*
 * Creates a WPF Application only when none exists, so Application.Current and its dispatcher are
 * available. OnExplicitShutdown keeps it alive when windows close.
 */
using System.Windows;

namespace rallavik.office.utilities
{
    public static class ApplicationUtility
    {
        public static void EnsureApplicationResources()
        {
            if (Application.Current == null)
            {
                Application APP = new Application();
                APP.ShutdownMode = System.Windows.ShutdownMode.OnExplicitShutdown;
            }
        }
    }
}
