/*
 * Imports the COM IOleWindow interface, whose methods must stay in vtable order. GetWindow returns
 * a native window handle through its out parameter.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    [ComImport,
        Guid("00000114-0000-0000-C000-000000000046"),
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IOleWindow
    {
        void GetWindow(out IntPtr phwnd);
        void ContextSensitiveHelp([In, MarshalAs(UnmanagedType.Bool)] bool fEnterMode);
    }
}
