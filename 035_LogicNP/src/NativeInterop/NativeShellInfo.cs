/*
 * Defines a Unicode-marshalled struct whose fields are laid out in declaration order for native
 * calls. It combines nested value structs with a fixed inline path buffer of 260 UTF-16
 * characters.
 */
namespace NativeInterop
{
    using System;
    using System.Windows.Forms;
    using System.Drawing;
    using System.Runtime.InteropServices;
    using System.Drawing.Imaging;
    using LogicNP.EZNamespaceExtensions;
    
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    struct NativeShellInfo
    {
        internal UInt32 Size;
        internal Guid Identifier;
        internal IndexRange Format;
        internal SizeInfo Bounds;
        internal UInt32 Mask;
        internal FileTimeValue Origin;
        internal FileTimeValue Limit;
        internal FileTimeValue Current;
        internal UInt32 Width;
        internal UInt32 Height;
        /// <summary>
        /// A longer managed string is truncated to fit this buffer when the struct is marshalled to
        /// native memory.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
        internal string Path;
    }
}
