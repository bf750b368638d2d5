/*
 * Win32 helpers for WPF windows: RemoveIcon strips the title-bar icon from a window, and
 * TempLocation supplies a temp folder for WebView2 data, creating it when missing.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;

namespace RallaVik.DMF.FirstRun.UI
{
    public static class WindowUtility
    {
        /// <summary>
        /// Window styles, SetWindowPos flags and icon message values used by RemoveIcon below.
        /// </summary>
        private const int GWL_EXSTYLE = -20;
        private const int WS_EX_DLGMODALFRAME = 1;
        private const int SWP_NOSIZE = 1;
        private const int SWP_NOMOVE = 2;
        private const int SWP_NOZORDER = 4;
        private const int SWP_FRAMECHANGED = 32;
        private const uint WM_SETICON = 128;
        private const int ICON_SMALL = 0;
        private const int ICON_BIG = 1;

        public const int SW_SHOWNORMAL = 1;
        public const int SW_SHOWMINIMIZED = 2;
        public const int SW_SHOWMAXIMIZED = 3;

        [DllImport("user32.dll", EntryPoint = "GetWindowLong")]
        private static extern int GetWindowLong(nint hwnd, int index);

        [DllImport("user32.dll", EntryPoint = "SetWindowLong")]
        private static extern int SetWindowLong(nint hwnd, int index, int newStyle);

        [DllImport("user32.dll", EntryPoint = "SetWindowPos")]
        private static extern bool SetWindowPos(
          nint hwnd,
          nint hwndInsertAfter,
          int x,
          int y,
          int width,
          int height,
          uint flags);

        [DllImport("user32.dll", EntryPoint = "SendMessage")]
        private static extern nint SendMessage(nint hwnd, uint msg, nint wParam, nint lParam);

        /// <summary>
        /// Remove Border Icon from dialog box window.
        /// </summary>
        /// <param name="w">the Window object</param>
        public static void RemoveIcon(Window w)
        {
            // The handle is zero until the window's native window exists, so call this after the
            // window is initialized, for example from SourceInitialized.
            nint handle = new WindowInteropHelper(w).Handle;
            int windowLong = WindowUtility.GetWindowLong(handle, GWL_EXSTYLE);
            // OR-ing in the dialog modal frame style keeps every existing extended style and
            // switches to a frame that draws no icon.
            WindowUtility.SetWindowLong(handle, GWL_EXSTYLE, windowLong | WS_EX_DLGMODALFRAME);
            // Sending a zero icon for both the small and big slots clears any icon already set.
            WindowUtility.SendMessage(handle, WM_SETICON, ICON_SMALL, (nint)0);
            WindowUtility.SendMessage(handle, WM_SETICON, ICON_BIG, (nint)0);
            // Only the frame is redrawn; position, size and z-order stay unchanged.
            WindowUtility.SetWindowPos(handle, (nint)0, 0, 0, 0, 0, SWP_NOSIZE | SWP_NOMOVE | SWP_NOZORDER | SWP_FRAMECHANGED);
        }

        ///Temp directory for WebView2
        public static string TempLocation()
        {
            // Resolves to the Temp folder under the local application data folder and creates it
            // when it is absent.
            return EnsurePath($@"{Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)}\Temp");
        }

        private static string EnsurePath(string path)
        {
            // The full path is returned only when the folder is created here; an existing folder
            // is returned exactly as passed.
            if (!Directory.Exists(path))
            {
                return Directory.CreateDirectory(path).FullName;
            }
            return path;
        }
    }
}
