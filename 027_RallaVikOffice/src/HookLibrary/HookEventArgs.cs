/*
 * Event data holding a hook code and its two raw message parameters as public fields.
 */
using System;
using System.Windows.Interop;

namespace HookLibrary
{
    public class HookEventArgs : EventArgs 
    {
        public int HookCode;
        public IntPtr wParam;
        public IntPtr lParam;
        public HookEventArgs()
        {
    
        }
    }
}
