/*
 * Declares user32 imports for reading and removing system menu items and for finding a top-level
 * window by class or title. MF_BYPOSITION makes RemoveMenu treat its position as a zero-based
 * index.
 */
using System;
using System.Runtime.InteropServices;

namespace rallavik.office.utilities
{
    public class API
    {
        public const int MF_BYPOSITION = 0x400;
        [DllImport("User32")]
        public static extern int RemoveMenu(IntPtr hMenu, Int32 nPosition, Int32 wFlags);

        [DllImport("User32")]
        public static extern IntPtr GetSystemMenu(IntPtr hWnd, bool bRevert);

        [DllImport("User32")]
        public static extern int GetMenuItemCount(IntPtr hWnd);

        [DllImport("user32.dll", SetLastError = true)]
        public static extern IntPtr FindWindow(string lpClassName, string lpWindowName);
    }    
}
