using LogicNP.EZNamespaceExtensions;
using System;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Security;

namespace NativeInterop {
#pragma warning disable 649 // "Field 'X' is never assigned to, and will always have its default value Y."
#pragma warning disable 169 // "Field 'X' is never used."

  /// <summary>
  /// Values are single bits so they can be combined; None must stay zero for empty checks.
  /// </summary>
  [Flags]
  internal enum AccessFlags {
    None = 0,
    Read = 1,
    Write = 2,
    Execute = 4,
    Append = 8,
    Delete = 16,
  }

  /// <summary>
  /// Field order and types fix the native layout; reordering changes what the native side reads.
  /// </summary>
  internal struct ComObjectInfo {
    internal System.Guid Identifier;
    internal uint Revision;
  }

  internal struct HandleHolder {
    internal IntPtr HandleValue;
  }

  /// <summary>
  /// nint fields are pointer-sized, so the struct is 8 bytes on 32-bit and 16 on 64-bit.
  /// </summary>
  internal struct HandlePair {
    internal nint First;
    internal nint Second;
  }

  /// <summary>
  /// Bitmap and Metafile share the value 2, so the two cannot be told apart once stored.
  /// </summary>
  internal enum FormatFlags {
    Text = 1,
    Bitmap = 2,
    Metafile = 2,
    Oem = 4,
    Unicode = 8,
    Locale = 16,
    Palette = 32,
    Hidden = 64,
    SystemOwned = 128,
    Temporary = 256,
    Archive = 512,
  }

  internal delegate int WindowProcedure(IntPtr wnd, IntPtr lParam);

  internal enum ViewMode {
    Single = 1,
    Multiple = 2,
    Nested = 3,
    Flat = 4,
    Ordered = 5,
  }

  /// <summary>
  /// String fields marshal as native string pointers, so the struct cannot be blitted directly.
  /// </summary>
  internal struct ComponentInfo {
    internal uint Size;
    internal AccessModes Process;
    internal IntPtr Handle;
    internal string Title;
    internal string ClassName;
    internal string Path;
    internal string Description;
    internal int Id;
    internal IntPtr Instance;
    internal IntPtr Parent;
    internal string Version;
    internal IntPtr Module;
    internal uint Checksum;
    internal nint Icon;
    internal nint Cursor;
  }

  internal struct WindowPlacementData {
    internal LogicNP.EZNamespaceExtensions.POINTL Position;
    internal nint Handle;
    internal uint Style;
    internal nint Extra;
  }

  /// <summary>
  /// Members are bit values, so combined flags like Exclusive | Inherit give 1056.
  /// </summary>
  [Flags, System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA2217:DoNotMarkEnumsWithFlags")]
  internal enum ShareFlags {
    None = 0,
    Exclusive = 32,
    Shared = 16,
    Inherit = 1024,
    Hidden = 32768,
    Temporary = 1048576,
  }

  internal struct SizeData {
    internal nint Owner;
    internal uint Offset;
    internal uint Length;
    internal uint Capacity;
    internal nint Cookie;
  }

  internal struct CreateStructData {
    internal uint Attributes;
    internal uint Reserved;
    internal nint Context;
    internal nint Callback;
    internal nint UserData;
    internal nint Window;
    internal uint Style;
    internal nint CursorHandle;
    internal nint IconHandle;
    internal nint BrushHandle;
    internal nint FontHandle;
    internal nint MenuHandle;
    internal nint InstanceHandle;
  }

  internal struct MarginData {
    internal int Left;
    internal int Top;
    internal int Right;
    internal int Bottom;
    internal int Spacing;
  }

  /// <summary>
  /// Red and Green are bytes and Alpha is a short, so padding is inserted before Target to align
  /// the pointer-sized field.
  /// </summary>
  internal struct MessageData {
    internal int X;
    internal int Y;
    internal int Width;
    internal int Height;
    internal byte Red;
    internal byte Green;
    internal short Alpha;
    internal nint Target;
    internal IntPtr Source;
    internal int Tag;
  }

  internal struct BoundsData {
    internal int Left;
    internal int Top;
    internal int Right;
    internal int Bottom;
    internal int Flags;
  }
}
