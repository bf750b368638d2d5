/*
 * Declares a plain sequential struct and a COM interface definition, neither with behaviour of its
 * own. Their field and method order must match the native definitions because the runtime maps
 * both by position.
 */
namespace NativeInterop
{
    using System;
    using System.Windows.Forms;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Drawing.Imaging;
    using LogicNP.EZNamespaceExtensions;

    /// <summary>
    /// The IntPtr fields make this struct's size and field offsets differ between 32- and 64-bit
    /// processes.
    /// </summary>
    struct NativeRegion
    {
        internal IntPtr Handle;
        internal int Tag;
        internal IntPtr Reserved;
        internal IntPtr Context;
        internal int Left;
        internal int Top;
        internal int Flags;
    }

    /// <summary>
    /// Its three method signatures match the first three of IShellNotifier, but the GUIDs differ,
    /// so a cast to one interface does not stand in for the other.
    /// </summary>
    [ComImport]
    [Guid("1AC3D9F0-175C-11d1-95BE-00609797EA4F"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IPersistentIdentity
    {
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int GetClassId(out Guid classId);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Attach(IntPtr item);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Lookup(ref IntPtr item);
    }
}
