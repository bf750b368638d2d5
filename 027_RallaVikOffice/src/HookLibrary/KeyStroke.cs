using System;
using System.Runtime.InteropServices;

namespace HookLibrary
{
    /// <summary>
    /// One keystroke as a low-level keyboard hook reports it (the fields of KBDLLHOOKSTRUCT).
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct KeyStroke
    {
        public int vkCode;
        public int scanCode;
        public int flags;
        public int time;
        public IntPtr dwExtraInfo;
    }
}
