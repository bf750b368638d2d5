using System;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// Placement, ownership and caption-bar helpers for WPF windows. The Win32 parts do nothing
    /// where there is no window handle or no user32 / dwmapi.
    /// </summary>
    public static class WindowHelper
    {
        /// <summary>
        /// Centres the window over its owner: the application's main window when there is one,
        /// else the main window handle the host gave DMFApplication.
        /// </summary>
        public static void InitializePlacement(Window window)
        {
            if (window == null) return;

            var main = Application.Current?.MainWindow;
            if (window.Owner == null && main != null && main != window && main.IsVisible)
            {
                window.Owner = main;
            }
            else if (window.Owner == null)
            {
                var handle = DMFApplication.Current?.MainWindowHandle ?? IntPtr.Zero;
                if (handle != IntPtr.Zero) new WindowInteropHelper(window).Owner = handle;
            }

            window.WindowStartupLocation = WindowStartupLocation.CenterOwner;
        }

        /// <summary>
        /// The handle of the window the given window is placed over (its owner), or IntPtr.Zero.
        /// </summary>
        public static IntPtr GetWindowHandle(Window window)
        {
            if (window == null) return IntPtr.Zero;
            if (window.Owner != null) return new WindowInteropHelper(window.Owner).Handle;
            return new WindowInteropHelper(window).Owner;
        }

        /// <summary>Makes the window holding the element the owner of the dialog window.</summary>
        public static void SetDialogOwner(this DependencyObject dependencyObject, Window window)
        {
            if (dependencyObject == null || window == null) return;
            var owner = dependencyObject as Window ?? Window.GetWindow(dependencyObject);
            if (owner != null && owner != window) window.Owner = owner;
        }

        public static void SetToForeground(IntPtr handle)
        {
            if (handle == IntPtr.Zero) return;
            Try(() =>
            {
                if (NativeMethods.IsIconic(handle)) NativeMethods.ShowWindow(handle, NativeMethods.SW_RESTORE);
                NativeMethods.SetForegroundWindow(handle);
            });
        }

        public static void EnableMinimize(Window window) => SetStyle(window, NativeMethods.WS_MINIMIZEBOX, true);

        public static void DisableMinimize(Window window) => SetStyle(window, NativeMethods.WS_MINIMIZEBOX, false);

        public static void EnableMaximize(Window window) => SetStyle(window, NativeMethods.WS_MAXIMIZEBOX, true);

        public static void DisableMaximize(Window window) => SetStyle(window, NativeMethods.WS_MAXIMIZEBOX, false);

        /// <summary>Drops the caption icon: a dialog frame without the small and big icons.</summary>
        public static void RemoveIcon(Window window)
        {
            var handle = Handle(window);
            if (handle == IntPtr.Zero) return;
            Try(() =>
            {
                var exStyle = NativeMethods.GetWindowLong(handle, NativeMethods.GWL_EXSTYLE);
                NativeMethods.SetWindowLong(handle, NativeMethods.GWL_EXSTYLE, exStyle | NativeMethods.WS_EX_DLGMODALFRAME);
                NativeMethods.SendMessage(handle, NativeMethods.WM_SETICON, new IntPtr(1), IntPtr.Zero);
                NativeMethods.SendMessage(handle, NativeMethods.WM_SETICON, IntPtr.Zero, IntPtr.Zero);
                NativeMethods.SetWindowPos(handle, IntPtr.Zero, 0, 0, 0, 0,
                    NativeMethods.SWP_NOMOVE | NativeMethods.SWP_NOSIZE | NativeMethods.SWP_NOZORDER | NativeMethods.SWP_FRAMECHANGED);
            });
        }

        /// <summary>Colours the caption bar (Windows 11 DWM attributes; ignored elsewhere).</summary>
        public static void SetTitleBarColors(Window window, Color background, Color foreground, bool isDarkTheme)
        {
            var handle = Handle(window);
            if (handle == IntPtr.Zero) return;
            Try(() =>
            {
                int dark = isDarkTheme ? 1 : 0;
                int caption = ToColorRef(background);
                int text = ToColorRef(foreground);
                NativeMethods.DwmSetWindowAttribute(handle, 20, ref dark, sizeof(int));    // DWMWA_USE_IMMERSIVE_DARK_MODE
                NativeMethods.DwmSetWindowAttribute(handle, 35, ref caption, sizeof(int)); // DWMWA_CAPTION_COLOR
                NativeMethods.DwmSetWindowAttribute(handle, 36, ref text, sizeof(int));    // DWMWA_TEXT_COLOR
            });
        }

        private static int ToColorRef(Color color) => color.R | (color.G << 8) | (color.B << 16);

        private static void SetStyle(Window window, int flag, bool on)
        {
            var handle = Handle(window);
            if (handle == IntPtr.Zero) return;
            Try(() =>
            {
                var style = NativeMethods.GetWindowLong(handle, NativeMethods.GWL_STYLE);
                NativeMethods.SetWindowLong(handle, NativeMethods.GWL_STYLE, on ? style | flag : style & ~flag);
            });
        }

        private static IntPtr Handle(Window window) => window == null ? IntPtr.Zero : new WindowInteropHelper(window).Handle;

        private static void Try(Action action)
        {
            try
            {
                action();
            }
            catch (Exception ex) when (ex is DllNotFoundException || ex is EntryPointNotFoundException)
            {
                DMFUtilities.Trace.WriteWarning(ex.Message);
            }
        }
    }
}
