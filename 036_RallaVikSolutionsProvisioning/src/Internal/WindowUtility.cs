using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;

namespace RallaVik.Solutions.Provisioning.Internal
{
    /// <summary>
    /// Owners and handles for the plug-in's dialogs, which the host process (not a WPF application
    /// of this assembly) shows.
    /// </summary>
    internal static class WindowUtility
    {
        private const int GWL_EXSTYLE = -20;
        private const int WS_EX_DLGMODALFRAME = 0x0001;
        private const int SWP_NOSIZE = 0x0001, SWP_NOMOVE = 0x0002, SWP_NOZORDER = 0x0004, SWP_FRAMECHANGED = 0x0020;
        private const int WM_SETICON = 0x0080;

        [DllImport("user32.dll")] private static extern int GetWindowLong(IntPtr hwnd, int index);
        [DllImport("user32.dll")] private static extern int SetWindowLong(IntPtr hwnd, int index, int newStyle);
        [DllImport("user32.dll")] private static extern bool SetWindowPos(IntPtr hwnd, IntPtr hwndInsertAfter, int x, int y, int width, int height, uint flags);
        [DllImport("user32.dll")] private static extern IntPtr SendMessage(IntPtr hwnd, uint msg, IntPtr wParam, IntPtr lParam);

        /// <summary>
        /// Owns the window by the process main window (a WPF main window, else the native one).
        /// </summary>
        internal static void SetProcessMainWindowOwner(Window window)
        {
            var mainWindow = Application.Current?.MainWindow;
            if (mainWindow != null && mainWindow != window)
            {
                window.Owner = mainWindow;
                return;
            }

            var handle = Process.GetCurrentProcess().MainWindowHandle;
            if (handle != IntPtr.Zero)
                new WindowInteropHelper(window).Owner = handle;
        }

        /// <summary>
        /// Owns the window by the window that holds the element (e.g. the tree the command came from).
        /// </summary>
        internal static void SetOwner(Window window, DependencyObject element)
        {
            var owner = element == null ? null : Window.GetWindow(element);
            if (owner != null)
                window.Owner = owner;
            else
                SetProcessMainWindowOwner(window);
        }

        internal static IntPtr GetWindowHandle(DependencyObject element)
        {
            var window = element == null ? null : Window.GetWindow(element);
            return window != null ? new WindowInteropHelper(window).Handle : Process.GetCurrentProcess().MainWindowHandle;
        }

        /// <summary>
        /// Drops the icon from the title bar (dialog frame, no icon); needs the native handle.
        /// </summary>
        internal static void RemoveIcon(Window window)
        {
            IntPtr hwnd = new WindowInteropHelper(window).Handle;
            SetWindowLong(hwnd, GWL_EXSTYLE, GetWindowLong(hwnd, GWL_EXSTYLE) | WS_EX_DLGMODALFRAME);
            SendMessage(hwnd, WM_SETICON, new IntPtr(1), IntPtr.Zero);
            SendMessage(hwnd, WM_SETICON, IntPtr.Zero, IntPtr.Zero);
            SetWindowPos(hwnd, IntPtr.Zero, 0, 0, 0, 0, SWP_NOMOVE | SWP_NOSIZE | SWP_NOZORDER | SWP_FRAMECHANGED);
        }
    }
}
