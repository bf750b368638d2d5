/*
 * Declares the option enums of this namespace and, in NativeInterop, the native structs and COM
 * interface definitions used to call unmanaged shell code. Some enums are [Flags] sets whose
 * members are meant to be ORed together; the others are plain ordinal codes. The structs and
 * interfaces carry no logic. Their field order, marshalling attributes and method order must match
 * the native side exactly, because the runtime lays out memory and dispatches calls purely by
 * position. Methods marked PreserveSig hand back the raw HRESULT for the caller to check, while
 * the rest throw on failure.
 */
namespace LogicNP.EZNamespaceExtensions {
  using System;
  using System.Drawing;
  using System.Windows.Forms;
  using System.Runtime.InteropServices;
  
  /// <summary>
  /// Bit set for navigation requests. None, BrowseDefault and ModeDefault all equal 0, so HasFlag
  /// on any of them is always true and they must be compared with == instead. Example:
  /// BrowseNewWindow | ModeExplore gives 2 | 32 = 34.
  /// </summary>
  [Flags]
  public enum BrowseFlags {
    
    None = 0,
    
    BrowseDefault = 0,
    
    BrowseSameWindow = 1,
    
    BrowseNewWindow = 2,
    
    ModeDefault = 0,
    
    ModeOpen = 16,
    
    ModeExplore = 32,
    
    /// <summary>
    /// The three navigate members are separate high bits (0x2000, 0x4000, 0x8000). They do not
    /// overlap the window and mode bits, so any of them can be combined with those choices.
    /// </summary>
    NavigateParent = 8192,
    
    NavigateBack = 16384,
    
    NavigateForward = 32768,
  }
  
  public enum CachingPolicy {
    
    None = 0,
    
    Explicit = 1,
  }
  
  public enum CategorizerType {
    
    Alphabetical = 0,
    
    String = 1,
    
    Custom = 2,
  }
  
  /// <summary>
  /// Single bits that choose which children are included. There is no zero member, so
  /// default(ChildrenType) has no name, and Folders | NonFolders is 96.
  /// IShellFolderView.SetSortMode takes this type as a parameter.
  /// </summary>
  [Flags]
  public enum ChildrenType {
    
    Folders = 32,
    
    NonFolders = 64,
    
    Hidden = 128,
  }
  
  /// <summary>
  /// The low four bits (TypeMask, 15) hold one type code, not independent flags. TypeDate (3)
  /// equals TypeStr | TypeInt, so read the type as (state &amp; TypeMask) and compare the result,
  /// never with HasFlag. Example: OnByDefault | TypeInt is 18, and 18 &amp; 15 = 2, which is
  /// TypeInt.
  /// </summary>
  [Flags]
  public enum ColumnStates {
    
    None = 0,
    
    TypeStr = 1,
    
    TypeInt = 2,
    
    TypeDate = 3,
    
    TypeMask = 15,
    
    /// <summary>
    /// Members from 16 upward are independent option bits above TypeMask, so they combine freely
    /// with one type code.
    /// </summary>
    OnByDefault = 16,
    
    Slow = 32,
    
    Extended = 64,
    
    SecondaryUi = 128,
    
    Hidden = 256,
    
    PreferVarCmp = 512,
  }
  
  /// <summary>
  /// Ordinal codes 0 to 4, not a flag set, so each value stands alone and values are not ORed
  /// together.
  /// </summary>
  public enum CommonDialogNotificationState {
    
    GotFocus = 0,
    
    LostFocus = 1,
    
    SelectionChanged = 2,
    
    ItemRenamed = 3,
    
    ItemStateChanged = 4,
  }
}

namespace NativeInterop
{
    using System;
    using System.Windows.Forms;
    using System.Drawing;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Drawing.Imaging;
    using LogicNP.EZNamespaceExtensions;

    /// <summary>
    /// Not marked [Flags], so a combined value prints as a number rather than as member names.
    /// </summary>
    enum ShellItemFlags
    {
        Bit0 = 0x00000001,
        Bit1 = 0x00000002,
        Bit2 = 0x00000004,
        Bit3 = 0x00000008,
        Bit4 = 0x00000010,
        Bit5 = 0x00000020,
        Bit6 = 0x00000040,
        Bit7 = 0x00000080,
        Bit8 = 0x00000100,
        Bit9 = 0x00000200,
        Bit10 = 0x00000400,
        Bit11 = 0x00000800,
        Bit12 = 0x00001000,
        Bit13 = 0x00002000,
        Bit14 = 0x00004000,
        Bit15 = 0x00008000,
        Bit16 = 0x00010000,
        Bit17 = 0x00020000,
        Bit18 = 0x00040000,
        Bit26 = 0x04000000,
        Bit27 = 0x08000000,
        /// <summary>
        /// Mask and Composite pick disjoint bit sets: Mask is 0x0002381F and Composite is
        /// 0x0C0581E0. Bits 9, 10 and 14 belong to neither set.
        /// </summary>
        Mask = (Bit0 | Bit1 | Bit2 | Bit3 | Bit4 | Bit11 | Bit12 | Bit13 | Bit17),
        Composite = (Bit5 | Bit6 | Bit7 | Bit8 | Bit15 | Bit16 | Bit18 | Bit26 | Bit27),
        /// <summary>
        /// MaxValue and MinValue span the full range of the underlying int, and MinValue is the
        /// sign bit alone.
        /// </summary>
        MaxValue = 0x7FFFFFFF,
        MinValue = -2147483648
    }
    /// <summary>
    /// Consecutive codes 1 through 17 with no zero member, so an uninitialised field of this type
    /// holds an unnamed value.
    /// </summary>
    enum ItemKindCode
    {
        Step1 = 1,
        Step2 = 2,
        Step3 = 3,
        Step4 = 4,
        Step5 = 5,
        Step6 = 6,
        Step7 = 7,
        Step8 = 8,
        Step9 = 9,
        Step10 = 10,
        Step11 = 11,
        Step12 = 12,
        Step13 = 13,
        Step14 = 14,
        Step15 = 15,
        Step16 = 16,
        Step17 = 17
    }
    /// <summary>
    /// Every member has an explicit value, so the unsorted declaration order changes no value.
    /// There is no zero member and no value repeats.
    /// </summary>
    enum ShellMessageId
    {
        Code47 = 47,
        Code32 = 32,
        Code48 = 48,
        Code24 = 24,
        Code26 = 26,
        Code27 = 27,
        Code36 = 36,
        Code14 = 14,
        Code68 = 68,
        Code5 = 5,
        Code6 = 6,
        Code23 = 23,
        Code3 = 3,
        Code63 = 63,
        Code49 = 49,
        Code59 = 59,
        Code53 = 53,
        Code4 = 4,
        Code58 = 58,
        Code7 = 7,
        Code2 = 2,
        Code1 = 1,
        Code25 = 25,
        Code39 = 39,
        Code57 = 57,
        Code41 = 41,
        Code28 = 28,
        Code31 = 31,
        Code15 = 15,
        Code16 = 16,
        Code10 = 10,
        Code9 = 9,
        Code8 = 8,
        Code12 = 12,
        Code86 = 86
    }

    /// <summary>
    /// A C# struct without a StructLayout attribute is still laid out sequentially, so this field
    /// order is the native order. The IntPtr fields make the struct's size differ between 32- and
    /// 64-bit processes.
    /// </summary>
    struct NativeHandleInfo
    {
        internal IntPtr Handle;
        internal IntPtr Reserved;
        internal UInt32 Flags;
    }

    /// <summary>
    /// The two strings are marshalled as inline character arrays of 260 and 80 elements in the
    /// platform's default character width. Longer managed strings are cut to fit.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
    struct NativeFindData
    {
        internal IntPtr Reserved;
        internal int FileAttributes;
        internal UInt32 Size;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
        internal string FileName;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 80)]
        internal string AlternateFileName;
    }

    /// <summary>
    /// Method order defines the vtable slots after IUnknown's three. Adding, removing or reordering
    /// members here makes calls land on the wrong native method.
    /// </summary>
    [ComImport()]
    [Guid("CEF04FDF-FE72-11d2-87A5-00C04F6837CF"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IShellNotifier
    {
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int GetClassId(out Guid classId);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Attach(IntPtr item);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Lookup(ref IntPtr item);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Register(IntPtr owner, IntPtr context, IntPtr callback);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Unregister(IntPtr callback);
    }

    [ComImport]
    [Guid("CB728B20-F786-11CE-92AD-00AA00A74CD0"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface ICommandContext
    {
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Bind(ref Guid classId, IClassLocator locator, out UInt32 result);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int SetFlags(UInt32 flags);
    }

    /// <summary>
    /// Methods without PreserveSig return void and turn a failing HRESULT into an exception. The
    /// PreserveSig methods return the HRESULT as an int, which the caller must check. Both kinds
    /// share one vtable in declaration order.
    /// </summary>
    [ComImport()]
    [Guid("000214E2-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IFileLink
    {
        void GetHandle(out IntPtr handle);
        void SetVisible(bool visible);
        void GetInfo(IntPtr menu, ref Margins margins);
        void Resolve(IntPtr menu, IntPtr value, IntPtr reserved);
        void Release(IntPtr menu);
        void SetTitle(string title);
        void SetEnabled(bool enabled);
        void SetPosition(IntPtr target, short mode);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Advise(IntPtr item, UInt32 flags);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Connect(UInt32 id, ref IntPtr result);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Disconnect(UInt32 id, ref IntPtr handle);
        void Reposition(UInt32 id, UInt32 message, IntPtr wParam, IntPtr lParam, ref int result);
        void Close(IntPtr view);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Destroy(IntPtr view);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Invoke(IntPtr view, int value, UInt32 flags);
    }

    [ComImport()]
    [Guid("BCFCE0A0-EC17-11d0-8D10-00A0C90F2719"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IStreamBuffer
    {
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Read(IntPtr buffer, int offset, int count, int position, UInt32 flags);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Flush(IntPtr handle);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Write(IntPtr buffer, int count, IntPtr source, IntPtr text, int flags);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Lock(int message, IntPtr wParam, IntPtr lParam);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Unlock(int message, IntPtr wParam, IntPtr lParam, IntPtr result);
    }

    /// <summary>
    /// The pointer parameters need an unsafe context at the call site. They must point at memory
    /// that stays fixed for the whole call, such as stack locals or pinned buffers.
    /// </summary>
    [ComImport]
    [Guid("a88826f8-186f-4987-aade-ea0cef8fbfe8"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IObjectStore
    {
        [MethodImpl(MethodImplOptions.PreserveSig)]
        unsafe int GetItems(UInt32 count, IntPtr* items, UInt32* fetched);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int RemoveItem(UInt32 count);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Reset();
        [MethodImpl(MethodImplOptions.PreserveSig)]
        unsafe int Snapshot(IntPtr* clone);
    }

    /// <summary>
    /// All seventeen methods return the raw HRESULT, so no call on this interface throws on failure
    /// and the caller must test each result.
    /// </summary>
    [ComImport]
    [Guid("93F2F68C-1D1B-11d3-A30E-00C04F79ABD1"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IShellFolderView
    {
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Initialize(IntPtr handle, [In] IntPtr owner, IntPtr parent, [In] IntPtr folder, IntPtr view, [In] IntPtr callback);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int SetSortMode(IntPtr handle, [In] LogicNP.EZNamespaceExtensions.ChildrenType childrenType, IntPtr result);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        unsafe int GetItemAt(IntPtr item, [In] IntPtr owner, [In] ref Guid iid, IntPtr* result);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int GetItemId(IntPtr item, IntPtr owner, [In] ref Guid iid, out IntPtr result);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int SetColumn([In] int context, IntPtr first, IntPtr second);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int GetColumnInfo(IntPtr items, [In] ref Guid iid, IntPtr result);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        unsafe int GetItemCount([In] UInt32 flags, IntPtr item, int* count);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        unsafe int GetItemDetails(IntPtr items, [In] UInt32 flags, IntPtr item, [In] ref Guid iid, [In, Out] IntPtr reserved, IntPtr* result);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int SetItemState(IntPtr item, int flags, IntPtr state);
        /// <summary>
        /// The name is marshalled as a null-terminated UTF-16 string for the duration of the call.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int SetItemName(IntPtr handle, IntPtr item, [In, MarshalAs(UnmanagedType.LPWStr)] string name, int flags, IntPtr result);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int GetFolderId(ref Guid folderId);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Detach(IntPtr clone);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        unsafe int GetSizeInfo(UInt32 index, UInt32* width, UInt32* height);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        unsafe int GetColumnWidth(UInt32 column, int* width);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int BindFolder(IntPtr item, IntPtr context, IntPtr result);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Navigate(IntPtr item, UInt32 column, IntPtr details);
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Refresh(UInt32 column, IntPtr context);
    }
}
