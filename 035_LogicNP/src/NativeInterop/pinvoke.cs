/*
 * Declares managed views of native COM interfaces, structures, enums and a callback delegate so
 * that managed code can call native components through runtime interop. Each interface is marked
 * ComImport with an IUnknown-based layout, so calls go through the native vtable in the order the
 * methods are declared, and reordering or inserting a method shifts every later slot. Methods
 * marked PreserveSig hand the raw HRESULT back as an int for the caller to check, while the others
 * have the runtime turn a failing HRESULT into an exception. The structures carry no logic; their
 * field order and marshaling attributes define the layout that native code reads and writes.
 */
using System;
using System.Runtime.InteropServices;
using System.IO;
using Microsoft.Win32;
using System.Windows.Forms;
using System.Drawing;

namespace NativeInterop
{
    /// <summary>
    /// The Guid is the interface identifier the runtime asks the native object for when casting, so
    /// a wrong value makes the cast fail even if every method matches.
    /// </summary>
    [ComImport, Guid("48addd32-3ca5-4124-abe3-b5a72531b207"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IBindingContext
    {
        /// <summary>
        /// The HRESULT comes back unchanged and no exception is raised, so a negative value
        /// signalling failure has to be tested by the caller.
        /// </summary>
        [PreserveSig]
        int Bind(IntPtr site, IntPtr context);

        [PreserveSig]
        int Unbind(uint cookie);

        /// <summary>
        /// Both Guid arguments are passed by reference, so native code receives pointers to the
        /// caller's Guid values.
        /// </summary>
        [PreserveSig]
        int Resolve(IntPtr source, uint flags, ulong position, uint size, ref Guid serviceId, IntPtr input, ref Guid interfaceId, IntPtr output);
    }

    [ComImport, Guid("1079acfc-29bd-11d3-8e0d-00c04f6837d5"),
   InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IPropertyBag
    {
        [PreserveSig]
        int GetClassId(out Guid classId);


        [PreserveSig]
        int SetValue(IntPtr value);

        /// <summary>
        /// Passing by ref lets the native method replace the pointer value held in the caller's
        /// variable.
        /// </summary>
        [PreserveSig]
        int GetValue(ref IntPtr value);
    }

    [ComImport, Guid("000214E3-0000-0000-C000-000000000046"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IStreamCursor
    {
        /// <summary>
        /// Without PreserveSig, this method and the other void members here have their HRESULT
        /// checked by the runtime, which throws on failure.
        /// </summary>
        void GetHandle(
            out IntPtr handle);

        void SetVisible(bool visible);

        [PreserveSig]
        int Connect(IntPtr target);

        void SetEnabled(bool enabled);

        void SetStyle(uint style);

        void Flush();

        /// <summary>
        /// The ref structs are passed as pointers to the caller's copies, so native code can update
        /// extent and bounds in place before result receives a pointer.
        /// </summary>
        [PreserveSig]
        int Fetch(
            IntPtr source,
            ref Extent extent,
            IntPtr owner,
            ref NativeRect bounds,
            ref IntPtr result
            );

        void Begin();

        void Pull(
            ref Extent extent
            );

        /// <summary>
        /// Write and Commit keep PreserveSig, so unlike the neighbouring void methods they report
        /// failure only through the returned code.
        /// </summary>
        [PreserveSig]
        int Write(uint kind, IntPtr buffer, int length);

        [PreserveSig]
        int Commit();

        void Seek(IntPtr position, uint origin);

        [PreserveSig]
        int Query(uint service, ref Guid interfaceId, ref IntPtr result);
    }

    /// <summary>
    /// SizeConst counts characters, so Name is an inline 128-character buffer after the five uint
    /// fields, and CharSet.Auto picks the platform's default character width; longer strings are
    /// truncated when marshaled.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
    internal struct DeviceInfo
    {
        internal uint Id;
        internal uint Version;
        internal uint Flags;
        internal uint Capacity;
        internal uint Status;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
        internal string Name;
    }

    /// <summary>
    /// Only the first slot after the IUnknown methods is described, so Advise is the one call
    /// available through this view.
    /// </summary>
    [ComImport]
    [Guid("000214FE-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface ISinkRegistry
    {
        [PreserveSig]
        int Advise(IntPtr sink, int flags);
    }

    [ComImport]
    [Guid("ADD8BA80-002B-11D0-8F0F-00C04FD7D062")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IInitializable
    {
        [PreserveSig]
        int Initialize(IntPtr parameter);
    }

    [ComImport]
    [GuidAttribute("c46ca590-3c3f-11d2-bee6-0000f805ca57")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IElementFactory
    {
        [PreserveSig]
        int Create(FormatFlags format, IntPtr source, IntPtr target, IntPtr data);

        /// <summary>
        /// Because result is ref, the callee sees the caller's incoming value and writes its
        /// outcome back into the same variable.
        /// </summary>
        [PreserveSig]
        int Configure(FormatFlags format, ItemKindCode kind, IntPtr item, IntPtr settings, ref uint result);

        [PreserveSig]
        int Open(FormatFlags format, ViewMode mode, IntPtr item,
            out IntPtr view);

        /// <summary>
        /// The list pointer is produced by native code, while count travels both ways by reference.
        /// </summary>
        [PreserveSig]
        int Enumerate(FormatFlags format, ServiceMode mode, IntPtr item, out IntPtr list, ref uint count);

        [PreserveSig]
        int Describe(FormatFlags format, int index, IntPtr item, ref Guid interfaceId, IntPtr result);
    }

    /// <summary>
    /// The Unicode CharSet makes FilePath an inline 260-character UTF-16 buffer, 260 × 2 = 520
    /// bytes, placed directly after Source.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    struct PathEntry
    {
        internal SortOrder Source;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
        internal string FilePath;
    }

    /// <summary>
    /// Without a StructLayout attribute a C# struct is still laid out sequentially, so Code takes 2
    /// bytes and Payload is padded up to pointer alignment, offset 8 on a 64-bit process.
    /// </summary>
    struct InputRecord
    {
        internal ushort Code;
        internal IntPtr Payload;
        internal int X;
        internal int Y;
        internal int Delta;
    }

    /// <summary>
    /// Every member but None is a single bit from 0x0001 to 0x0040, so values combine with bitwise
    /// OR, e.g. Ready | Failed = 0x0009; with no Flags attribute, ToString on such a combination
    /// prints the number rather than the names.
    /// </summary>
    enum ChannelOptions
    {
        Ready = 0x0001,
        Pending = 0x0002,
        Closed = 0x0004,
        Failed = 0x0008,
        Suspended = 0x0010,
        Aborted = 0x0020,
        Reserved = 0x0040,
        None = 0,
    }

    /// <summary>
    /// Strict is 0x03, the same bits as Fast | Balanced, so a bit test cannot tell Strict from that
    /// combination and whole values have to be compared.
    /// </summary>
    enum ServiceMode
    {
        Fast = 0x01,
        Balanced = 0x02,
        Strict = 0x03,
    }


    struct EventRecord
    {
        internal IntPtr Handle;
        internal IntPtr Owner;
        internal uint Kind;
        internal IntPtr Data;
    }

    /// <summary>
    /// When an instance is handed to native code as a function pointer, the runtime does not keep
    /// the delegate alive for it, so a managed reference must be held for as long as native code
    /// may call it.
    /// </summary>
    internal delegate IntPtr HookProcedure(int nCode, IntPtr wParam, IntPtr lParam);

    struct DisplayInfo
    {
        internal int Left;
        internal int Top;
        internal int Right;
        internal int Bottom;
        internal int Depth;
        internal IntPtr Handle;
        internal IntPtr Tag;
        /// <summary>
        /// Region is embedded by value, so its fields sit inline between Tag and Cookie rather than
        /// behind a pointer.
        /// </summary>
        internal NativeRect Region;
        internal IntPtr Cookie;
    }


    [ComImport, GuidAttribute("BB2E617C-0920-11d1-9A0B-00C04FC2D6C1"),
   InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
    interface IRegionProvider
    {
        /// <summary>
        /// range and found are passed by reference, so native code can write the matched range and
        /// count back into the caller's variables.
        /// </summary>
        [PreserveSig]
        int Search(
            IntPtr owner,
            uint flags,
            IntPtr region,
            ref IndexRange range,
            int limit,
            ref int found);

        [PreserveSig]
        int Cancel(IntPtr owner);

    }

    [ComImport,
   Guid("0000010c-0000-0000-C000-000000000046"),
   InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IIdentityProvider
    {
        [PreserveSig]
        int GetIdentity(out Guid classId);
    }

    [
    ComImport(),
    Guid("3D8B0590-F691-11d2-8EA9-006097DF5BD4"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
    ]
    interface IRenderSettings {
        [PreserveSig]
        int SetMode(
            int mode);

        /// <summary>
        /// GetMode and Measure take ref int so the native method writes into the caller's variable,
        /// while SetMode takes its value as a copy.
        /// </summary>
        [PreserveSig]
        int GetMode(
            ref int mode);
        
        [PreserveSig]
        int Attach(IntPtr target);
        
        [PreserveSig]
        int Measure(
            ref int size);

        [PreserveSig]
        int Render(
            int mode,
            IntPtr target,
            uint flags);
    }

    /// <summary>
    /// The nested structs are embedded inline, and with no CharSet given the default ANSI
    /// marshaling makes Path an inline 260-byte buffer at the end.
    /// </summary>
    internal struct FileRecord
    {
        internal uint Size;
        internal Guid Identifier;
        internal IndexRange Origin;
        internal SizeInfo Extent;
        internal uint Attributes;
        internal FileTimeValue CreatedTime;
        internal FileTimeValue AccessedTime;
        internal FileTimeValue WrittenTime;
        internal uint HighFlags;
        internal uint Tag;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
        internal string Path;
    };

    internal struct ProcessEntry
    {
        internal uint ProcessId;
        internal uint ThreadCount;
        internal uint ParentId;
        internal uint BasePriority;
        internal uint Usage;
        internal IntPtr HeapBase;
        internal IntPtr HeapSize;
        internal IntPtr ModuleBase;
        internal IntPtr ModuleSize;
        /// <summary>
        /// Without MarshalAs this string is marshaled as a pointer to separately allocated text,
        /// not as an inline buffer.
        /// </summary>
        internal string ExeFile;
        internal uint ThreadFlags;
        internal IntPtr Context;
    }

    internal struct SizeInfo
    {
        internal int Width;
        internal int Height;
    };

    /// <summary>
    /// Each channel is a full uint rather than a byte, so the structure spans 16 bytes.
    /// </summary>
    internal struct ColorValue
    {
        internal uint Red;
        internal uint Green;
        internal uint Blue;
        internal uint Alpha;
    }


    [ComImport, Guid("43826d1e-e718-42ee-bc55-a1e261c37bfe"),
   InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IImageCodec
    {
        /// <summary>
        /// interfaceId is a raw pointer, so the caller must supply the address of a Guid held in
        /// memory.
        /// </summary>
        [PreserveSig]
        int Encode(IntPtr source, IntPtr target, IntPtr interfaceId, IntPtr result);

        [PreserveSig]
        int Decode(IntPtr source);

        [PreserveSig]
        int SetQuality(int quality, IntPtr options);

        [PreserveSig]
        int SetFormat(int format, IntPtr options);

        [PreserveSig]
        int Transform(IntPtr source, int operation, IntPtr target);
  }

    [ComImport]
    [Guid("0000000E-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IChannelSession
    {
        [PreserveSig]
        int Attach(IntPtr channel);

        [PreserveSig]
        int Detach(IntPtr channel);

        [PreserveSig]
        int Reset();

        [PreserveSig]
        int Subscribe(IntPtr listener);

        [PreserveSig]
        int Unsubscribe(IntPtr listener);

        [PreserveSig]
        int Lock(IntPtr token);

        [PreserveSig]
        int CopyTo(IntPtr source, IntPtr channel);

        [PreserveSig]
        int MoveTo(IntPtr source, IntPtr destination);

        [PreserveSig]
        int Activate(IntPtr target);

        [PreserveSig]
        int Deactivate(IntPtr source);
    }


    [ComImport]
    [Guid("b3a4b685-b685-4805-99d9-5dead2873236")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IHandleBroker
    {
        [PreserveSig]
        int OpenChannel(IntPtr owner, IntPtr channel, IntPtr context);

        /// <summary>
        /// result is ref, so the native method writes the returned pointer into the caller's
        /// variable.
        /// </summary>
        [PreserveSig]
        int QueryChannel(IntPtr owner, IntPtr channel, ref IntPtr result);
    }

    [ComImport]
    [Guid("0000000C-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IByteStream
    {
        /// <summary>
        /// Without PreserveSig, the int result is the native method's trailing out value, and a
        /// failing HRESULT is thrown as an exception.
        /// </summary>
        int ReadBytes(IntPtr buffer, int count);

        int WriteBytes(IntPtr buffer, int count);

        [return: MarshalAs(UnmanagedType.I8)]
        long Seek([In, MarshalAs(UnmanagedType.I8)] long offset, int origin);

        void SetSize([In, MarshalAs(UnmanagedType.I8)] long size);

        /// <summary>
        /// written is marshaled as a C-style array pointer and its contents are copied back into
        /// the caller's array after the call.
        /// </summary>
        [return: MarshalAs(UnmanagedType.I8)]
        long CopyTo([In, MarshalAs(UnmanagedType.Interface)] IByteStream target, [In, MarshalAs(UnmanagedType.I8)] long count, [Out, MarshalAs(UnmanagedType.LPArray)] long[] written);

        void Lock(int flags);

        void Commit();

        void LockRegion([In, MarshalAs(UnmanagedType.I8)] long offset, [In, MarshalAs(UnmanagedType.I8)] long count, int lockType);

        void UnlockRegion([In, MarshalAs(UnmanagedType.I8)] long offset, [In, MarshalAs(UnmanagedType.I8)] long count, int lockType);

        /// <summary>
        /// The raw pointer means callers need an unsafe context, and the record must stay fixed in
        /// memory for the call, such as a stack local or a fixed block.
        /// </summary>
        unsafe void Stat(RegistryRecord* record, uint flags);

        /// <summary>
        /// The returned interface pointer is wrapped so it can be used as another IByteStream.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        IByteStream Clone();
    }
}
