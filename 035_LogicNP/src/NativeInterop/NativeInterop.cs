namespace NativeInterop {
#pragma warning disable 649 // "Field 'X' is never assigned to, and will always have its default value Y."

  using LogicNP.EZNamespaceExtensions;
  using System;
  using System.Runtime.ConstrainedExecution;
  using System.Runtime.InteropServices;
  using System.Runtime.InteropServices.ComTypes;
  using System.Security.Permissions;
  using System.Windows.Forms;
  using System.Threading;
  using System.Security;

  /// <summary>
  /// PreserveSig methods return the raw HRESULT instead of throwing, so callers must check for
  /// negative values themselves.
  /// </summary>
  [ComImport, Guid("000214EA-0000-0000-C000-000000000046"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
  internal interface IClassIdentity {
    /// <summary>
    /// Method order must match the native vtable; reordering or inserting members breaks every call
    /// through this interface.
    /// </summary>
    [PreserveSig]
    int GetClassId([Out] out Guid classId);
    [PreserveSig]
    int SetHandle(IntPtr handle);
  }

  /// <summary>
  /// GetSize writes through a raw pointer, so callers need an unsafe context and a valid uint
  /// location.
  /// </summary>
  [ComImport, Guid("e07010ec-bc17-44c0-97b0-46c7c95b9edc"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
  internal interface IVersionQuery {
    [PreserveSig]
    unsafe int GetSize(ref Guid id, uint* size);
  }

  /// <summary>
  /// Slot order defines the vtable layout after IUnknown; names here do not have to match the
  /// native names, but positions do.
  /// </summary>
  [ComImport, Guid("9af64809-5864-4c26-a720-c1f78c086ee3"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
  internal interface IBindingRegistry {
    [PreserveSig]
    int GetInfo(ref ComObjectInfo info);
    [PreserveSig]
    int GetItem(IntPtr item, ref ComObjectInfo info);
    [PreserveSig]
    int Register(ref ComObjectInfo info, ref Guid id);
    /// <summary>
    /// Advise hands back a managed wrapper for the returned interface pointer, which the runtime
    /// releases when it is collected.
    /// </summary>
    [PreserveSig]
    int Advise([Out] out IConnectionPoint connection);
    [PreserveSig]
    int Unadvise(ref Guid id, IntPtr name, uint flags);
    /// <summary>
    /// Query fills result with a raw interface pointer that the caller must release.
    /// </summary>
    [PreserveSig]
    int Query(ref Guid service, ref Guid interfaceId, ref IntPtr result);
  }

  /// <summary>
  /// Flush, Reset and Clone lack PreserveSig, so a failing HRESULT from them is raised as a
  /// COMException.
  /// </summary>
  [ComImport]
  [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
  [GuidAttribute("000214F2-0000-0000-C000-000000000046")]
  internal interface IDataObjectRegistry {
      /// <summary>
      /// Read writes up to count pointers into items; the buffer must hold at least count entries.
      /// </summary>
      [PreserveSig]
      unsafe int Read([In] uint count, IntPtr* items, [In] IntPtr fetched);
      void Flush([In] uint count);
      void Reset();
      void Clone([Out] out IDataObjectRegistry clone);
  }

  /// <summary>
  /// Each record and spec is passed by reference, so the native side may update the caller's copies
  /// in place.
  /// </summary>
  [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), GuidAttribute("0000010e-0000-0000-C000-000000000046")]
  internal interface IMonikerBinder {
    [PreserveSig]
    int Bind(ref InputRecord record, ref ColumnSpec spec);
    [PreserveSig]
    int Unbind(ref InputRecord record, ref ColumnSpec spec);
    [PreserveSig]
    int Release(ref InputRecord record);
    [PreserveSig]
    int Swap(ref InputRecord source, ref InputRecord target);
    [PreserveSig]
    int Lock(ref InputRecord record, ref ColumnSpec spec, bool release);
    [PreserveSig]
    int Resize(int direction, IntPtr sink);
    /// <summary>
    /// The connection value written here is the one later passed to Dispose.
    /// </summary>
    [PreserveSig]
    int Fetch(ref InputRecord record, uint flags, IntPtr sink, out uint connection);
    [PreserveSig]
    int Dispose(uint connection);
    [PreserveSig]
    int Acquire(ref IntPtr enumerator);
  }

  /// <summary>
  /// Every slot keeps PreserveSig, so failures are reported only through the returned code.
  /// </summary>
  [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), GuidAttribute("000214E6-0000-0000-C000-000000000046")]
  internal interface IGraphicsDevice {
    [PreserveSig]
    int CreateWindow(IntPtr handle,
      [In] IntPtr owner,
      System.IntPtr first,
      [In] IntPtr second,
      System.IntPtr third,
      [In] IntPtr result);
    [PreserveSig]
    int SetChildren(IntPtr handle, [In] LogicNP.EZNamespaceExtensions.ChildrenType type, System.IntPtr result);
    [PreserveSig]
    unsafe int OpenKey(IntPtr item, [In] IntPtr context, [In] ref Guid interfaceId, IntPtr* result);
    [PreserveSig]
    int GetValue(IntPtr item, IntPtr context, [In] ref Guid interfaceId, out IntPtr result);
    [PreserveSig]
    int SetValue([In] int target, IntPtr first, System.IntPtr second);
    [PreserveSig]
    int DeleteKey(IntPtr owner, [In] ref Guid interfaceId, IntPtr result);
    /// <summary>
    /// attributes is both read and written by the native side, so it must point at writable memory.
    /// </summary>
    [PreserveSig]
    unsafe int EnumKeys([In] uint count, IntPtr items, int* attributes);
    [PreserveSig]
    unsafe int ReadValue(IntPtr owner, [In] uint count, IntPtr items, [In] ref Guid interfaceId, [In, Out]IntPtr reserved, System.IntPtr* result);
    [PreserveSig]
    int CloseKey(IntPtr item, int flags, IntPtr name);
    /// <summary>
    /// name is marshaled as a null-terminated UTF-16 string for the duration of the call only.
    /// </summary>
    [PreserveSig]
    int SetText(IntPtr handle, IntPtr item, [In, MarshalAs(UnmanagedType.LPWStr)] string name,
      int flags,
      IntPtr result);
  }

  [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), GuidAttribute("000214F4-0000-0000-C000-000000000046")]
  internal interface IRenderTarget {
    [PreserveSig]
    int Draw(IntPtr menu, int index, int first, int last, uint flags);
    [PreserveSig]
    int Release(IntPtr info);
    [PreserveSig]
    int Blit(IntPtr command, int type, IntPtr reserved, IntPtr name, int max);
    [PreserveSig]
    int SetPixel(int message, IntPtr wParam, IntPtr lParam);
  }

  [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), GuidAttribute("000214FA-0000-0000-C000-000000000046")]
  internal interface IEventSource {
    [PreserveSig]
    int Enumerate(uint flags, IntPtr buffer, int max,
      out int index, out uint resultFlags);
    [PreserveSig]
    int Next(IntPtr file, uint index,
      ref IntPtr large, ref IntPtr small, uint size);
  }

  /// <summary>
  /// Same member layout as IEventSource under a different interface id; both must stay in step if
  /// either changes.
  /// </summary>
  [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), GuidAttribute("000214eb-0000-0000-c000-000000000046")]
  internal interface IEventSourceLegacy {
    [PreserveSig]
    int Enumerate(uint flags, IntPtr buffer, int max,
      out int index, out uint resultFlags);
    [PreserveSig]
    int Next(IntPtr file, uint index,
      ref IntPtr large, ref IntPtr small, uint size);
  }

  /// <summary>
  /// Connect takes the clone by reference, so an existing wrapper in the variable may be replaced.
  /// </summary>
  [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), GuidAttribute("a3b14589-9174-49a8-89a3-06a1ae2b9ba7")]
  internal interface IConnectionPoint {
    [PreserveSig]
    int Attach(uint count, IntPtr items, IntPtr fetched);
    [PreserveSig]
    int Detach(uint count);
    [PreserveSig]
    int Start();
    [PreserveSig]
    int Connect(ref IConnectionPoint clone);
  }
}
