/*
 * Declares the Win32, shell, OLE, registry, OLE Automation and CryptoAPI entry points and
 * constants used by the namespace extension code, and adds small helpers on top of them. Three
 * static properties work out operating system and host facts on first read and keep them in int
 * fields that start at -1, so only the first read calls native code. IsLegacyVersion reads
 * WindowsVersion, which in turn caches GetShellVersion. The other helpers pack and unpack 16-bit
 * words, write terminated strings into unmanaged buffers, wrap SHGetFileInfo to fetch system icon
 * indices, and find exported functions by loading a module when it is not yet present.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using Microsoft.Win32;
using System.Security.Cryptography;

namespace NativeInterop {
#region Native

    #region Win32

    internal partial class NativeMethods
    {
        /// <summary>
        /// Image type passed to CopyImage by CopyBitmap, together with LR_DEFAULTCOLOR (0) as the
        /// load flags.
        /// </summary>
        internal const Int32 IMAGE_ICON = 1;
        internal const Int32 LR_DEFAULTCOLOR = 0;
        internal const Int32 CWP_ALL = 0;
        internal const Int32 ACCESS_DEFAULT = 0x00000001;

        /// <summary>
        /// Single-bit masks, one per power of two from 0x1 to 0x100, meant to be OR-ed together
        /// into a combined flag value.
        /// </summary>
        internal const Int32 ACCESS_BIT_1 = 0x00000001;
        internal const Int32 ACCESS_BIT_2 = 0x00000002;
        internal const Int32 ACCESS_BIT_4 = 0x00000004;
        internal const Int32 ACCESS_BIT_8 = 0x00000008;
        internal const Int32 ACCESS_BIT_10 = 0x00000010;
        internal const Int32 ACCESS_BIT_20 = 0x00000020;
        internal const Int32 ACCESS_BIT_40 = 0x00000040;
        internal const Int32 ACCESS_BIT_80 = 0x00000080;
        internal const Int32 ACCESS_BIT_100 = 0x00000100;

        internal const Int32 FILE_ATTRIBUTE_DIRECTORY = 0x00000010;
		/// <summary>
		/// This is bit 26 on its own, far above the rest of the ACCESS_BIT series.
		/// </summary>
		internal const Int32 ACCESS_BIT_4000000 = 0x04000000;

        #region File Attributes
        internal const Int32 FILE_ATTRIBUTE_ARCHIVE = 0x00000020;
        internal const Int32 FILE_ATTRIBUTE_DEVICE = 0x00000040;
        internal const Int32 FILE_ATTRIBUTE_TEMPORARY = 0x00000100;
        internal const Int32 FILE_ATTRIBUTE_SPARSE_FILE = 0x00000200;
        internal const Int32 FILE_ATTRIBUTE_COMPRESSED = 0x00000800;
        internal const Int32 FILE_ATTRIBUTE_NONE = 0x00000000;
        internal const Int32 FILE_ATTRIBUTE_VOLUME = 0x00000008;
        internal const Int32 FILE_ATTRIBUTE_OFFLINE = 0x00001000;
        /// <summary>
        /// Read-only (0x1) OR hidden (0x2), so one value tests or sets both attributes.
        /// </summary>
        internal const Int32 FILE_ATTRIBUTE_READONLY_HIDDEN = 0x00000003;
        internal const Int32 FILE_ATTRIBUTE_NORMAL = 0x00000080;
        internal const Int32 FILE_ATTRIBUTE_DEFAULT = 0x00000000;
        #endregion

        #region Window Messages
        internal const Int32 WM_NOTIFY = 78;
        internal const Int32 WM_DRAWITEM = 43;
        internal const Int32 WM_MEASUREITEM = 44;
        /// <summary>
        /// Base value for private window messages. The WM_USER_xx constants further down are
        /// defined as this base plus a hex offset.
        /// </summary>
        internal const Int32 WM_USER = 0x00000400;
        internal const Int32 WM_INITMENUPOPUP = 0x00000117;
        internal const Int32 WM_MENUSELECT = 0x0000011F;
        #endregion

        #region MenuFlags
        internal const Int32 MF_HILITE = 0x00000080;
        internal const Int32 MF_BITMAP = 0x00000004;
        internal const Int32 MF_MENUBREAK = 0x00000040;
        internal const Int32 MF_RIGHTJUSTIFY = 0x00004000;
        internal const Int32 MF_CHECKED = 0x00000008;
        internal const Int32 MF_POPUP = 0x00000010;
        internal const Int32 MF_MENUBARBREAK = 0x00000020;
        internal const Int32 MF_MOUSESELECT = 0x00008000;
        #endregion

        internal const Int32 HTCLIENT = 1;
        internal const Int32 MA_ACTIVATE = 1;

        internal const Int32 GW_OWNER = 4;
        internal const Int32 GW_RESERVED = 8;

        internal const Int32 LWA_ALPHA = 0x00000002;
        internal const Int32 WS_EX_MDICHILD = 0x00000040;
        internal const Int32 GWL_STYLE = -16;
		/// <summary>
		/// Declared as uint because 0x80000000 sets the sign bit and would not fit in a positive
		/// Int32 literal.
		/// </summary>
		internal const uint WS_POPUP = 0x80000000;
		internal const uint WS_CHILD = 0x40000000;

        internal const Int32 SEE_MASK_IDLIST = 0x00000004;
        internal const Int32 SEE_MASK_INVOKEIDLIST = 0x0000000c;
        internal const Int32 SW_SHOWMINNOACTIVE = 7;
        internal const Int32 WM_LBUTTONUP = 514;
        internal const Int32 WM_LBUTTONDOWN = 513;
        /// <summary>
        /// Buffer length in characters. GetPathFromPidl and IsRunningInSpecificHost size their path
        /// buffers with it.
        /// </summary>
        internal const Int32 MAX_PATH = 260;

        internal const Int32 SHGFI_LARGEICON = 0;
        internal const Int32 SHGFI_ICON_MASK = 3;
        internal const Int32 SHGFI_PIDL = 8;
        internal const Int32 SHGFI_FLAGS_13 = 13;
        internal const Int32 SHGFI_TYPENAME = 0x00000400;

        /// <summary>
        /// Each GetIconIndex helper ORs this value and SHGFI_SYSICONINDEX into whatever flags the
        /// caller passes.
        /// </summary>
        internal const Int32 SHGFI_SHELLICONSIZE = 4;
        internal const Int32 SHGFI_SYSICONINDEX = 0x00004000;

		/// <summary>
		/// Several HOOK_FLAG values repeat (2, 1, 8, 16 all appear more than once), so the same
		/// number can be used in different contexts under different names.
		/// </summary>
		internal const Int32 HOOK_FLAG_1 = 2;
		internal const int HOOK_FLAG_2 = 0;
		internal const Int32 HOOK_FLAG_3 = 1;
		internal const int HOOK_FLAG_4 = 16;
		internal const Int32 HOOK_FLAG_5 = 2048;
		internal const Int32 HOOK_FLAG_6 = 8;
		internal const Int32 HOOK_FLAG_7 = 2;
		internal const Int32 HOOK_FLAG_8 = 1;
		internal const int HOOK_FLAG_9 = 32;
		internal const int HOOK_FLAG_10 = 1;
		internal const int HOOK_FLAG_11 = 2;
		internal const Int32 HOOK_FLAG_12 = 4;
		internal const Int32 HOOK_FLAG_13 = 8;
		internal const Int32 HOOK_FLAG_14 = 16;
		internal const Int32 HOOK_FLAG_15 = 1;

		internal const Int32 HOOK_FLAG_16 = 4;

		internal const Int32 SMTO_BLOCK = 0x0001;

		internal const Int32 FILE_SHARE_NONE = 0x0000;
		internal const Int32 FILE_SHARE_READ = 0x0001;
		internal const Int32 FILE_SHARE_WRITE = 0x0002;

		internal const Int32 HWND_NOTOPMOST = -2;

		internal const Int32 SW_SHOWNOACTIVATE = 4;

		internal const Int32 TTF_IDISHWND = 0x0001;

		internal const Int32 IMAGE_BITMAP = 0x00;

		internal const Int32 MIIM_STRING = 0x00000040;
		internal const Int32 MIIM_TYPE = 0x00000010;
		internal const Int32 MIIM_CHECKMARKS = 0x00000008;
		internal const Int32 MIIM_STATE = 0x00000001;
		internal const Int32 MIIM_ID = 0x00000002;
		internal const Int32 MIIM_BITMAP = 0x00000080;
		/// <summary>
		/// Each constant in this group is WM_USER (0x400) plus the offset named in its suffix. For
		/// example, WM_USER_45 = 0x400 + 0x45 = 0x445.
		/// </summary>
		internal const Int32 WM_USER_45 = WM_USER + 0x45;
		internal const Int32 WM_USER_04 = WM_USER + 0x04;
		internal const Int32 WM_USER_1D = WM_USER + 0x1D;
		internal const Int32 WM_USER_17 = WM_USER + 0x17;
		internal const Int32 WM_USER_0A = WM_USER + 0x0A;
		internal const Int32 WM_USER_18 = WM_USER + 0x18;
		internal const Int32 WM_USER_42 = WM_USER + 0x42;
		internal const Int32 WM_USER_40 = WM_USER + 0x40;
		internal const Int32 WM_USER_2B = WM_USER + 0x2B;
		internal const Int32 WM_USER_19 = WM_USER + 0x19;
		internal const Int32 WM_USER_41 = WM_USER + 0x41;
		internal const Int32 WM_USER_02 = WM_USER + 0x02;
		internal const Int32 WM_USER_01 = WM_USER + 0x01;
		internal const Int32 WM_USER_2A = WM_USER + 0x2A;
		internal const Int32 WM_USER_21 = WM_USER + 0x21;

		internal const Int32 MIIM_SUBMENU = 0x00000004;

		internal const Int32 MIIM_DATA = 0x00000020;

		internal const Int32 MF_DISABLED = 0x00000002;

		internal const Int32 MF_GRAYED = 0x00000001;

		internal const Int32 I_IMAGENONE = -2;

		internal const Int32 SWP_NOACTIVATE = 0x00000010;

		internal const Int32 SW_RESTORE = 9;

		internal const Int32 COLOR_3DHIGHLIGHT = 20;

		internal const Int32 COLOR_MENUTEXT = 0x00000007;

		internal const Int32 WM_USER_13 = WM_USER + 0x13;
		internal const Int32 WM_USER_12 = WM_USER + 0x12;
		internal const Int32 WM_USER_11 = WM_USER + 0x11;

		internal const Int32 MENU_ID_NONE = 0;

		internal const Int32 MIF_BITMAP = 0x00000004;
		internal const Int32 MIF_CHECKED = 0x00000008;
		internal const Int32 MIF_DISABLED = 0x00000002;
		internal const Int32 MIF_GRAYED = 0x00000001;
        internal const Int32 MIF_DEFAULT = 0x00000010;
        internal const Int32 MIF_HOVER = 0x00000400;

		internal const Int32 RESOURCE_ID_NONE = 0x00000000;

		internal const Int32 MF_BYCOMMAND = 0x00000000;

		internal const Int32 MF_ENABLED = 0x00000000;

		internal const Int32 MENU_REDRAW = 0x00000001;

		internal const Int32 INSERT_BY_COMMAND = 0x00000000;
		internal const Int32 INSERT_POPUP = 0x00000003;

		internal const Int32 FCIDM_SHVIEWFIRST = 0;
		internal const Int32 FCIDM_NONE = 0;
		/// <summary>
		/// Together with FCIDM_SHVIEWFIRST (0), this gives an inclusive command id range of 0 to
		/// 0x7FFF.
		/// </summary>
		internal const Int32 FCIDM_SHVIEWLAST = 0x00007FFF;
		internal const Int32 WM_COMMAND = 0x0111;
		internal const Int32 WM_KEYDOWN = 0x0100;
		internal const Int32 WM_KEYUP = 0x0101;
		internal const Int32 WM_CHAR = 0x0102; 
		internal const Int32 WM_DESTROY = 0x0002;
		internal const Int32 WM_NCDESTROY = 0x0082; 
		internal const Int32 WM_CLOSE = 0x0010;
		internal const Int32 VK_ESCAPE = 0x001b;
		internal const Int32 WM_NULL = 0x0000;

		internal const Int32 SHGFI_OPENICON = 0x0002;
		internal const Int32 SHGFI_SMALLICON = 0x0001;
		internal const uint SHGFI_ICONLOCATION = 0x1000;
		/// <summary>
		/// Written as a decimal number. 1118 equals 0x400 + 0x5E, which matches the naming pattern
		/// of the other WM_USER_xx constants.
		/// </summary>
		internal const Int32 WM_USER_5E = 1118;

		internal const Int32 DROPEFFECT_NONE = 0x00;
		internal const Int32 DROP_TARGET_NONE = 0x00;
		internal const Int32 DROPEFFECT_COPY = 0x01;
		internal const Int32 DROPEFFECT_MOVE = 0x02;
		internal const Int32 DRAG_KEY_NONE = 0x00;
		internal const Int32 MK_LBUTTON = 0x01;
		internal const Int32 MK_RBUTTON = 0x02;
		internal const Int32 MK_MBUTTON = 0x00000010;

		internal const Int32 LVS_NOSCROLL = 0x2000;

		internal const Int32 SHGFI_USEFILEATTRIBUTES = 0x00000010;

		internal const Int32 SHARE_MODE_2 = 0x00000002;

		internal const Int32 SHARE_MODE_0 = 0x00000000;

		internal const Int32 ERROR_NO_MORE_ITEMS = 259;

		internal const Int32 ERROR_SUCCESS = 0x00000000;

		/// <summary>
		/// Combined access mask: STANDARD_RIGHTS_READ 0x20000 | KEY_QUERY_VALUE 0x1 |
		/// KEY_ENUMERATE_SUB_KEYS 0x8 | KEY_NOTIFY 0x10 = 0x20019.
		/// </summary>
		internal const Int32 KEY_READ = 0x00020019;
		internal const Int32 STANDARD_RIGHTS_READ = 0x00020000;

		internal const Int32 KEY_QUERY_VALUE = 0x00000001;
		internal const Int32 KEY_ENUMERATE_SUB_KEYS = 0x00000008;
		internal const Int32 KEY_NOTIFY = 0x00000010;
		internal const Int32 SYNCHRONIZE = 0x00100000;
		internal const Int32 KEY_WOW64_32KEY = 0x00000200;

		internal const Int32 DATADIR_GET = 0x00000001;

		internal const string CryptProviderName = "Microsoft Base Cryptographic Provider v1.0";

		internal const Int32 CRYPT_FLAGS_NONE = 0x00000000;

		internal const Int32 PROV_RSA_FULL = 0x00000001;

		internal const UInt32 CRYPT_DELETEKEYSET = 0x00000010;

		internal const UInt32 CRYPT_NEWKEYSET = 0x00000008;

		/// <summary>
		/// Declared as UInt32 because the sign bit is set. This is also why CryptAcquireContext
		/// takes its flags parameter as UInt32.
		/// </summary>
		internal const UInt32 CRYPT_VERIFYCONTEXT = 0xF0000000;

		internal const Int32 WINDOW_STYLE_8000 = 0x00008000;

		internal const Int32 MENU_FLAGS_NONE = 0x00000000;
		internal const Int32 MENU_FLAGS_3 = 0x00000003;
		internal const Int32 MENU_FLAGS_8003 = 0x00008003;

        /// <summary>
        /// A COM boolean counts as true only when all 16 bits are set, so true is -1 and not 1.
        /// </summary>
        internal const short VARIANT_TRUE = -1;
        internal const short VARIANT_FALSE = 0;

		internal const Int32 LR_COPYRETURNORG = 0x00000004;

		internal const Int32 IMAGE_FLAG_100 = 0x00000100;
		internal const Int32 LR_LOADFROMFILE = 0x00000010;

		internal const Int32 ICON_BIG = 0x00000001;

		internal const Int32 ICON_SMALL = 0x00000000;

		internal const Int32 WS_EX_WINDOWEDGE = 0x00000100;

		internal const Int32 STGM_READWRITE = 0x00000002;
		internal const Int32 STGM_READ = 0x00000000;
		internal const Int32 STGM_FLAG_4 = 0x00000004;
		internal const Int32 STGM_WRITE = 0x00000001;

		internal const Int32 CF_DIF = 5;

		internal const Int32 CF_TEXT = 0x00000001;

        internal const Int32 GMEM_FLAG_1 = 0x0001;
		internal const Int32 GMEM_FLAG_800 = 0x0800;

		internal const Int32 OPTION_1 = 0x0001;
		internal const Int32 OPTION_2 = 0x0002;

		internal const Int32 WM_USER_MESSAGE = 0x400;
		internal const Int32 CAPTION_MESSAGE_BASE = 0x400;

		#region Static Variables
		internal static Int32 StaticValue1;
		internal static Int32 StaticValue2;
		internal static Int32 StaticValue3;
		internal static Int32 StaticValue4;
		internal static Int32 StaticValue5;
		internal static Int32 StaticValue6;
		internal static Int32 StaticValue7;
		#endregion

		#region Interface IDs
		internal static readonly Guid IID_IOleObject = new Guid("00000112-0000-0000-C000-000000000046");
		internal static readonly Guid IID_ILockBytes = new Guid("0000000A-0000-0000-C000-000000000046");
		internal static readonly Guid IID_ShellExtension = new Guid("C38A22E0-E288-11d0-8291-00C04FD7035B");
		internal static readonly Guid IID_IExternalConnection = new Guid("00000019-0000-0000-C000-000000000046");
		internal static readonly Guid IID_IDropTarget = new Guid("00000122-0000-0000-C000-000000000046");
		/// <summary>
		/// Unlike the GUIDs above it, this field is neither readonly nor initialised here, so its
		/// value depends on whichever code assigns it.
		/// </summary>
		internal static Guid IID_Current;
		#endregion

		/// <summary>
		/// Cache fields in which -1 means "not computed yet". WindowsVersion, IsLegacyVersion and
		/// IsRunningInSpecificHost replace the -1 on their first read, and later reads return the
		/// stored value.
		/// </summary>
		internal static Int32 cachedShellVersion = -1;
		internal static Int32 cachedLegacyFlag = -1;
		internal static Int32 cachedHostFlag = -1;

		#region Guids used for Data Definitions
		/// <summary>
		/// Many of the GUID fields below hold exactly the same value under different names.
		/// Comparing a GUID against one of these fields therefore does not tell which named field
		/// it came from.
		/// </summary>
		internal static readonly Guid FileInfoGuid = new Guid("B725F130-47EF-101A-A5F1-02608C9EEBAC");
		internal static readonly Guid FileInfoGuid2 = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");

		internal static readonly Guid FileAttributesGuid = new Guid("B725F130-47EF-101A-A5F1-02608C9EEBAC");
		/// <summary>
		/// Not readonly and not initialised here, so it keeps the default Guid until other code
		/// assigns it.
		/// </summary>
		internal static Guid FileAttributesGuid2;

		internal static readonly Guid NameGuid = new Guid("B725F130-47EF-101A-A5F1-02608C9EEBAC");
		internal static readonly Guid NameGuid2 = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");
		internal static readonly Guid NameGuid3 = new Guid("00020370-0000-0000-C000-000000000046");

		internal static readonly Guid VersionGuid = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");
		internal static readonly Guid VersionGuid2 = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");

		internal static readonly Guid PictureGuid = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");

		internal static readonly Guid CompatibilityCommentsGuid = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");

		internal static readonly Guid CompanyNameGuid = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");

		internal static readonly Guid CopyrightGuid = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");

		internal static readonly Guid CommentsGuid = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");

		internal static readonly Guid HtmlDataGuid = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");

		internal static readonly Guid PertinentInfoGuid = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");
		internal static readonly Guid IID_IShellFolder = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");

		internal static readonly Guid WebViewGuid = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");

		internal static readonly Guid TileInfoGuid = new Guid("49691C90-7E17-101A-A91C-08002B2ECDA9");

		internal static readonly Guid KeywordsGuid = new Guid("B725F130-47EF-101A-A5F1-02608C9EEBAC");

		internal static readonly Guid FileClassId = new Guid("0AFACED1-E828-11D1-9187-B532F1E9575D");
		internal static readonly Guid FileClassId2 = new Guid("0AFACED1-E828-11D1-9187-B532F1E9575D");
		#endregion

		internal static Int32 DefaultPropertyIndex = 1;

		#region GetProcAddress/LoadLibrary
        /// <summary>
        /// Fixed handle values used in place of real module handles. CurrentModuleHandle is the
        /// value IsRunningInSpecificHost passes to GetModuleFileName.
        /// </summary>
        internal static IntPtr ProcessModuleHandle = new IntPtr(-1);
        internal static IntPtr ThreadModuleHandle = new IntPtr(-2);
        internal static IntPtr CurrentModuleHandle = new IntPtr(-4);
		#endregion


		internal static Int32 SharedCounter;
		internal static Int32 SharedState;

		/// <summary>
		/// Every other member is static, so instances of this class carry no state of their own.
		/// </summary>
		public NativeMethods() { }

		#region GetFocus
		[DllImportAttribute("user32.dll")]
		internal static extern IntPtr GetFocus();
		#endregion

		#region IsChild
		[DllImportAttribute("user32.dll")]
		internal static extern int IsChild(IntPtr hWndParent, IntPtr hWnd);
		#endregion

		#region GetClientRect
		[DllImportAttribute("user32.dll")]
		internal static extern Int32 GetClientRect(IntPtr hWnd, ref NativeRect lpRect);
		#endregion

		/// <summary>
		/// This overload passes the point by ref. The unsafe overload further down takes a raw
		/// POINTL pointer for the same call.
		/// </summary>
		[DllImportAttribute("User32.DLL")]
		internal static extern int ScreenToClient(IntPtr hWnd, ref LogicNP.EZNamespaceExtensions.POINTL lpPoint);

		#region GetModuleFileName
		[DllImportAttribute("Kernel32.dll", CharSet = CharSet.Auto)]
		internal static extern uint GetModuleFileName(IntPtr hModule, IntPtr lpFilename, int nSize);
		#endregion

		#region DllGetVersion
		/// <summary>
		/// The caller must set the size field of the struct before calling. GetShellVersion does
		/// this by storing Marshal.SizeOf in the Left field.
		/// </summary>
		[DllImportAttribute("Shell32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		internal static extern Int32 DllGetVersion(ref BoundsData pdvi);
		#endregion

		#region SHGetSpecialFolderLocation
		[DllImport("shell32.dll", ExactSpelling = true)]
		internal static extern int SHGetSpecialFolderLocation(IntPtr hwndOwner, int nFolder, ref IntPtr ppidl);
		#endregion

		#region ReleaseStgMedium
		[DllImport("ole32.dll")]
		internal static extern void ReleaseStgMedium(ref ColumnSpec pmedium);
		#endregion

		#region OleGetClipboard
		[DllImport("ole32.dll", ExactSpelling = true, CharSet = CharSet.Auto)]
		internal static extern int OleGetClipboard(ref IntPtr ppDataObj);
		#endregion

		#region GetWindowsDirectory
		[DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		internal static extern int GetWindowsDirectory(StringBuilder lpBuffer, int uSize);
		#endregion

		#region GetVersionEx
        /// <summary>
        /// The caller must store the struct size in Id before calling, as IsVistaOrLater and
        /// IsWindows7OrLater do.
        /// </summary>
        [DllImportAttribute("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		internal static extern bool GetVersionEx(ref DeviceInfo lpVersionInfo);
		#endregion

		#region CopyImage
		[DllImportAttribute("user32.dll")]
		internal static extern IntPtr CopyImage(IntPtr hImage, Int32 uType, Int32 cxDesired, Int32 cyDesired, Int32 fuFlags);
		#endregion

		#region CreateMenu
		[DllImportAttribute("user32.dll")]
		internal static extern IntPtr CreateMenu();
		#endregion

		#region EnumChildWindows
		/// <summary>
		/// The callback delegate must stay referenced for the whole call, because the marshaller
		/// only keeps it alive while managed code holds a reference to it.
		/// </summary>
		[DllImportAttribute("user32.dll")]
		internal static extern int EnumChildWindows(IntPtr hWndParent, WindowProcedure lpEnumFunc, IntPtr lParam);
		#endregion

		#region GetClassName
		[DllImportAttribute("user32.dll", CharSet = CharSet.Auto)]
		internal static extern int GetClassName(IntPtr hWnd, IntPtr lpClassName, int nMaxCount);
		#endregion

		#region IsMenu
		[DllImportAttribute("user32.dll")]
		internal static extern Int32 IsMenu(IntPtr hMenu);
		#endregion

		#region GetParent
		[DllImportAttribute("user32.dll")]
		internal static extern IntPtr GetParent(IntPtr handle);
		#endregion

		#region GetCursorPos
		[DllImport("User32")]
		internal static extern unsafe int GetCursorPos(LogicNP.EZNamespaceExtensions.POINTL* point);
		#endregion

		#region ScreenToClient
        [DllImportAttribute("User32.dll")]
        internal static extern unsafe int ScreenToClient(IntPtr hWnd, LogicNP.EZNamespaceExtensions.POINTL* point);
		#endregion

		#region WindowFromPoint
		[DllImportAttribute("user32.dll")]
		internal static extern IntPtr WindowFromPoint(LogicNP.EZNamespaceExtensions.POINTL point);
		#endregion

		#region ClientToScreen
		[DllImport("User32")]
		internal static extern unsafe int ClientToScreen(IntPtr hWnd, LogicNP.EZNamespaceExtensions.POINTL* point);
		#endregion

		#region ShellExecuteEx
		[DllImportAttribute("shell32.dll", SetLastError = true)]
		internal static extern int ShellExecuteEx(ref ComponentInfo lpExecInfo);
		#endregion

		#region GetMenuItemCount
		[DllImportAttribute("user32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern Int32 GetMenuItemCount(IntPtr hMenu);
		#endregion

		#region GetMenuInfo
		[DllImport("User32")]
		internal static extern int GetMenuInfo(IntPtr hmenu, ref StatInfo lpcmi);
		#endregion

		#region SetMenuInfo
		[DllImport("User32")]
		internal static extern int SetMenuInfo(IntPtr hmenu, ref StatInfo lpcmi);
		#endregion

		#region GetMenuString
		[DllImport("user32.dll", CharSet = CharSet.Auto)]
		internal static extern int GetMenuString(IntPtr hMenu, int uIDItem, IntPtr lpString, int nMaxCount, int uFlag);
		#endregion

		#region GetSubMenu
		[DllImportAttribute("user32.dll", EntryPoint = "GetSubMenu", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern IntPtr GetSubMenu(IntPtr hMenu, int nPos);
		#endregion

		#region DestroyMenu
		[DllImportAttribute("user32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern int DestroyMenu(IntPtr hMenu);
		#endregion

		#region RemoveMenu
		[DllImport("user32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern int RemoveMenu(IntPtr hMenu, Int32 uPosition, int uFlags);
		#endregion

		#region AppendMenu
		[DllImport("user32.dll", CharSet = CharSet.Auto)]
		internal static extern Int32 AppendMenu(IntPtr hMenu, Int32 uFlags, IntPtr uIDNewItem, IntPtr lpNewItem);
		#endregion

		#region SHGetMalloc
		[DllImportAttribute("shell32.dll")]
		internal static extern Int32 SHGetMalloc(out IntPtr ppMalloc);
		#endregion

		#region SHCreateShellFolderView
		/// <summary>
		/// Imported by ordinal 256 rather than by name, as set by the EntryPoint "#256" string.
		/// </summary>
		[DllImportAttribute("shell32.dll", EntryPoint = "#256")]
		internal static extern Int32 SHCreateShellFolderView(ref ShellFlagState pcsfv, out IntPtr ppsv);
		#endregion

		#region SHChangeNotify
		[DllImport("shell32.dll")]
		internal static extern void SHChangeNotify(ShellItemFlags wEventId, StatusCode uFlags, IntPtr dwItem1, IntPtr dwItem2);
		#endregion

		#region SHShellFolderView_Message
		[DllImportAttribute("shell32.dll")]
		internal static extern unsafe IntPtr SHShellFolderView_Message(IntPtr handle, Int32 uMsg, IntPtr** lParam);
		#endregion

		#region SHGetDesktopFolder
		[DllImportAttribute("shell32.dll", ExactSpelling = true)]
		internal static extern Int32 SHGetDesktopFolder(out IntPtr ppshf);
		#endregion

		#region SHGetFileInfo
		/// <summary>
		/// This overload takes a file system path string and UInt32 arguments. The overload below
		/// takes a PIDL and is only valid when SHGFI_PIDL is set in the flags.
		/// </summary>
		[DllImport("shell32.dll", CharSet = CharSet.Auto)]
		internal static extern IntPtr SHGetFileInfo(string pszPath, UInt32 dwFileAttributes, ref NativeFindData psfi, UInt32 cbFileInfo, UInt32 uFlags);
		[DllImport("shell32.dll", CharSet = CharSet.Auto)]
		internal static extern IntPtr SHGetFileInfo(IntPtr pidl, Int32 dwFileAttributes, ref NativeFindData psfi, Int32 cbFileInfo, Int32 uFlags);
		#endregion

		#region SetWindowsHookEx
		/// <summary>
		/// The hook delegate must stay referenced for as long as the hook is installed. Otherwise
		/// the garbage collector can collect the thunk while native code still calls it.
		/// </summary>
		[DllImportAttribute("user32.Dll")]
		internal static extern IntPtr SetWindowsHookEx(int idHook, HookProcedure lpfn, IntPtr hMod, UInt32 dwThreadId);
		#endregion

		#region UnhookWindowsHookEx
		[DllImportAttribute("user32.Dll")]
		internal static extern bool UnhookWindowsHookEx(IntPtr hhk);
		#endregion

		#region GetDlgItem
		[DllImportAttribute("user32.Dll")]
		internal static extern IntPtr GetDlgItem(IntPtr hDlg, int nIDDlgItem);
		#endregion

		#region MultiByteToWideChar
		[DllImport("Kernel32.dll", SetLastError = true, CharSet = CharSet.Unicode, ExactSpelling = true)]
		internal static extern int MultiByteToWideChar(Int32 codePage, int dwFlags, IntPtr lpMultiByteStr, Int32 cbMultiByte, IntPtr lpWideCharStr, Int32 cchWideChar);
		#endregion

		#region CallNextHookEx
		[DllImportAttribute("user32.Dll")]
		internal static extern IntPtr CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);
		#endregion

		#region GetCurrentThreadId
		[DllImport("kernel32.dll")]
		internal static extern uint GetCurrentThreadId();
		#endregion

		#region GetWindowText
		[DllImportAttribute("user32.dll", CharSet = CharSet.Auto)]
		internal static extern Int32 GetWindowText(IntPtr hWnd, IntPtr lpString, int nMaxCount);
		#endregion

		#region GetWindowLongPtr
		/// <summary>
		/// Private. Callers go through GetWindowLongPtrSafe, which picks this import or
		/// GetWindowLong depending on the process bitness.
		/// </summary>
		[DllImportAttribute("user32.dll", CharSet = CharSet.Auto)]
		private static extern System.IntPtr GetWindowLongPtr(IntPtr hWnd, int nIndex);
		#endregion

		#region RegisterWindowMessage
		[DllImportAttribute("User32.dll")]
		internal static extern uint RegisterWindowMessage(string lpString);
		#endregion

		#region  SetFocus
		[DllImport("user32.dll")]
		internal static extern System.IntPtr SetFocus(System.IntPtr handle);
		#endregion

		#region GetDlgCtrlID
		[DllImport("user32.dll")]
		internal static extern int GetDlgCtrlID(System.IntPtr hwndCtl);
		#endregion

		#region IsWindowVisible
		[DllImport("user32.dll")]
		internal static extern int IsWindowVisible(System.IntPtr hwndCtl);
		#endregion

        #region InsertMenuItem
        [DllImport("User32")]
        internal static extern Int32 InsertMenuItem(IntPtr hMenu, uint uItem, Int32 fByPosition, ref ProcessEntry lpmii);

        /// <summary>
        /// Returns Int64 and takes the item text as a String marshalled with CharSet.Auto, so no
        /// manual text conversion is needed here.
        /// </summary>
        [DllImport("User32", CharSet = CharSet.Auto, ExactSpelling = false)]
        internal static extern Int64 InsertMenu(IntPtr hMenu, Int32 uPosition, ViewFlags uFlags, Int32 uIDNewItem, String lpNewItem);

        [DllImport("User32")]
        internal static extern IntPtr CreatePopupMenu();
		#endregion

		#region SetMenuItemInfo
		[DllImport("User32")]
		internal static extern Int32 SetMenuItemInfo(IntPtr hMenu, uint uItem, int fByPosition, ref ProcessEntry lpmii);
		#endregion

		#region SetMenuItemBitmaps
		[DllImport("user32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern Int32 SetMenuItemBitmaps(IntPtr hMenu, UInt32 uPosition, UInt32 uFlags, IntPtr hBitmapUnchecked, IntPtr hBitmapChecked);
		#endregion

		#region GetMenuItemInfo
		[DllImport("User32")]
		internal static extern Int32 GetMenuItemInfo(IntPtr hMenu, uint uItem, Int32 fByPosition, ref ProcessEntry lpmii);

		#endregion

		#region GetMenuItemID
		[DllImport("user32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern Int32 GetMenuItemID(IntPtr hMenu, Int32 nPos);
		#endregion

		#region GetDC
		[DllImport("user32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern IntPtr GetDC(IntPtr hWnd);
		#endregion

		#region ReleaseDC
		[DllImportAttribute("user32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern int ReleaseDC(IntPtr hWnd, IntPtr hDC);
		#endregion

		#region SetWindowLong
		[DllImport("user32.dll", CharSet = CharSet.Auto)]
		internal static extern int SetWindowLong(IntPtr hWnd, Int32 nIndex, Int32 dwNewLong);
		#endregion  

		#region GetWindowLong
		/// <summary>
		/// Private, like GetWindowLongPtr. It is only reached through GetWindowLongPtrSafe in a
		/// 32-bit process.
		/// </summary>
		[DllImportAttribute("user32.dll")]
		private static extern Int32 GetWindowLong(IntPtr hWnd, Int32 nIndex);
		#endregion

		#region SetWindowPos
		[DllImport("user32.dll")]
		internal static extern bool SetWindowPos(IntPtr hWnd, int hWndInsertAfter, int x, int y, int cx, int cy, UInt32 uFlags);
		#endregion

		#region SetParent
		[DllImport("user32.dll")]
		internal static extern IntPtr SetParent(IntPtr hWndChild, IntPtr hWndNewParent);
		#endregion

		#region LoadImage
		[DllImportAttribute("User32.dll")]
		internal static extern IntPtr LoadImage(IntPtr hInst, String name, UInt32 uType, Int32 cxDesired, int cyDesired, UInt32 fuLoad);
		#endregion

		#region GetTickCount
		[DllImport("kernel32.dll")]
		internal static extern uint GetTickCount();
		#endregion

		#region CreateStreamOnHGlobal
		[DllImportAttribute("ole32.dll")]
		internal static extern int CreateStreamOnHGlobal(IntPtr hGlobal, bool fDeleteOnRelease, ref IntPtr ppstm);
		#endregion

		#region SendMessage
		[DllImport("user32.dll")]
		internal static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);
		/// <summary>
		/// This overload passes an ItemRecord struct by ref as wParam, so the receiving window gets
		/// a pointer to a pinned copy of it.
		/// </summary>
		[DllImport("user32.dll")]
		internal static extern IntPtr SendMessage(IntPtr hWnd, int msg, ref ItemRecord wParam, IntPtr lParam);
		#endregion

		#region SHGetIconOverlayIndex
		[DllImport("shell32.dll")]
		internal static extern Int32 SHGetIconOverlayIndex(String path, Int32 iconIndex);
		#endregion

		#region SHGetPathFromIDList
		[DllImportAttribute("shell32.dll")]
		internal static extern Int32 SHGetPathFromIDList(IntPtr pidl, StringBuilder path);
		[DllImportAttribute("shell32.dll", CharSet = CharSet.Auto)]
		internal static extern Int32 SHGetPathFromIDList(IntPtr pidl, IntPtr pszPath);
		#endregion

		#region GlobalReAlloc
		[DllImport("kernel32.dll", ExactSpelling = true, CharSet = CharSet.Auto)]
		internal static extern IntPtr GlobalReAlloc(System.Runtime.InteropServices.HandleRef handle, Int32 bytes, Int32 flags);
		#endregion

		#region GlobalLock
		[DllImport("kernel32.dll", ExactSpelling = true, CharSet = CharSet.Auto)]
		internal static extern IntPtr GlobalLock(System.Runtime.InteropServices.HandleRef handle);

		[DllImport("kernel32.dll", ExactSpelling = true, CharSet = CharSet.Auto)]
		internal static extern IntPtr GlobalLock(IntPtr handle);
		#endregion

		#region GlobalSize
		[DllImport("kernel32.dll", ExactSpelling = true, CharSet = CharSet.Auto)]
		internal static extern int GlobalSize(System.Runtime.InteropServices.HandleRef handle);
		#endregion

		#region GlobalUnlock
		[DllImport("kernel32.dll", ExactSpelling = true, CharSet = CharSet.Auto)]
		internal static extern bool GlobalUnlock(IntPtr handle);
		#endregion

		#region CreateILockBytesOnHGlobal
		[DllImportAttribute("ole32.dll", CharSet = CharSet.Auto)]
		internal static extern Int32 CreateILockBytesOnHGlobal(IntPtr hGlobal, int fDeleteOnRelease, out IntPtr ppLkbyt);
		#endregion

		#region StgCreateDocfileOnILockBytes
		[DllImportAttribute("ole32.dll", CharSet = CharSet.Auto)]
		internal static extern Int32 StgCreateDocfileOnILockBytes(IntPtr plkbyt, uint grfMode, uint reserved, out IntPtr ppstgOpen);
		#endregion

		#region GetHGlobalFromILockBytes
		[DllImportAttribute("ole32.dll", CharSet = CharSet.Auto)]
		internal static extern Int32 GetHGlobalFromILockBytes(IntPtr plkbyt, out IntPtr phglobal);
		#endregion

		#region RtlMoveMemory
        /// <summary>
        /// Several RtlMoveMemory overloads differ only in the source type: a char array, an ANSI
        /// string, a byte array, and an IntPtr. The length argument is always a byte count.
        /// </summary>
        [DllImport("kernel32.dll", ExactSpelling = true, CharSet = CharSet.Unicode)]
		internal static extern void RtlMoveMemory(IntPtr destination, [MarshalAs(UnmanagedType.LPArray)] Char[] source, int length);

        [DllImport("kernel32.dll", ExactSpelling = true, CharSet = CharSet.Ansi)]
        internal static extern void RtlMoveMemory(IntPtr destination, String source, int length);

		[DllImportAttribute("kernel32.dll", ExactSpelling = true)]
		internal static extern void RtlMoveMemory(IntPtr destination, [MarshalAs(UnmanagedType.LPArray)] Byte[] source, int length);

        /// <summary>
        /// The Unicode string copy has the same C# parameter list as the ANSI overload above, so it
        /// needs its own method name and maps back to RtlMoveMemory through EntryPoint.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "RtlMoveMemory", ExactSpelling = true, CharSet = CharSet.Unicode)]
        internal static extern void RtlMoveMemoryUnicode(IntPtr destination, String source, int length);
		#endregion

		#region WideCharToMultiByte
		/// <summary>
		/// SizeParamIndex = 5 points at bufferBytes (parameters are counted from zero), so the
		/// marshaller copies back that many bytes of pOutBytes.
		/// </summary>
		[DllImport("Kernel32.dll", ExactSpelling = true, CharSet = CharSet.Unicode)]
		internal static extern int WideCharToMultiByte(int codePage, Int32 flags, [In]
		[MarshalAs(UnmanagedType.LPWStr)]
		String wideStr, int chars, [In] [Out]
		[MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 5)]
		Byte[] pOutBytes, int bufferBytes, IntPtr defaultChar, IntPtr pDefaultUsed);
		#endregion

		#region GlobalUnlock
		[DllImport("kernel32.dll", ExactSpelling = true, CharSet = CharSet.Auto)]
		internal static extern bool GlobalUnlock(System.Runtime.InteropServices.HandleRef handle);
		#endregion

		#region GlobalAlloc
		[DllImport("kernel32.dll", ExactSpelling = true, CharSet = CharSet.Auto)]
		internal static extern IntPtr GlobalAlloc(int uFlags, int dwBytes);
		#endregion

		#region GlobalFree
		[DllImport("kernel32.dll", ExactSpelling = true, CharSet = CharSet.Auto)]
		internal static extern IntPtr GlobalFree(System.Runtime.InteropServices.HandleRef handle);
		#endregion

		#region lstrlen
		[DllImport("kernel32.dll", CharSet = CharSet.Auto)]
		internal static extern int lstrlen(String text);
		#endregion

		#region AssocCreate
		[DllImport("shlwapi.dll")]
		internal static extern int AssocCreate(Guid clsid, ref Guid riid, out IElementFactory ppv);
		#endregion

		#region CopyMemory
		/// <summary>
		/// Raw pointer-to-pointer copy of length bytes. The caller must make sure both ranges are
		/// valid for that many bytes.
		/// </summary>
		[DllImportAttribute("kernel32.dll")]
		internal static extern void RtlMoveMemory(IntPtr destination, IntPtr source, int length);
		#endregion

		#region OleSetClipboard
		[DllImport("ole32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern int OleSetClipboard(IMonikerBinder pDataObj);
		#endregion

		#region Registry

		#region RegEnumKeyEx
		[DllImport("advapi32.dll", CharSet = CharSet.Auto)]
		internal static extern int RegEnumKeyEx(IntPtr hKey, int dwIndex, IntPtr lpName, ref int lpcchName, IntPtr lpReserved, IntPtr lpClass, IntPtr lpcchClass, ref FileTimeValue lpftLastWriteTime);
		#endregion

		#region RegOpenKeyEx
		[DllImport("advapi32.dll", CharSet = CharSet.Auto)]
		internal static extern int RegOpenKeyEx(IntPtr hKey, string lpSubKey, int ulOptions, int samDesired, ref IntPtr phkResult);
		[DllImport("advapi32.dll", CharSet = CharSet.Auto)]
		internal static extern int RegOpenKeyEx(IntPtr hKey, IntPtr lpSubKey, int ulOptions, int samDesired, ref IntPtr phkResult);
		#endregion

		#region RegCloseKey
		[DllImport("advapi32.dll")]
		internal static extern int RegCloseKey(IntPtr hKey);
		#endregion

		#region RegQueryValueEx
		[DllImport("advapi32.dll", CharSet = CharSet.Auto)]
		internal static extern int RegQueryValueEx(IntPtr hKey, IntPtr lpValueName, IntPtr lpReserved, IntPtr lpType, IntPtr lpData, ref int lpcbData);
		[DllImport("advapi32.dll", CharSet = CharSet.Auto)]
		internal static extern int RegQueryValueEx(IntPtr hKey, string lpValueName, IntPtr lpReserved, ref int lpType, IntPtr lpData, ref int lpcbData);
		#endregion

		#region CryptReleaseContext
		[DllImport("advapi32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern bool CryptReleaseContext(IntPtr hProv, int dwFlags);
		#endregion

		#region CryptVerifySignature
		[DllImport("advapi32.dll", CharSet = CharSet.Auto)]
		internal static extern bool CryptVerifySignature(IntPtr hHash, IntPtr pbSignature, int dwSigLen, IntPtr hPubKey, IntPtr sDescription, int dwFlags);
		#endregion

		#region CryptDestroyKey
		[DllImport("advapi32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern bool CryptDestroyKey(IntPtr hKey);
		#endregion

		#region CryptImportKey
		[DllImport("advapi32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern bool CryptImportKey(IntPtr hProv, IntPtr pbData, int dwDataLen, IntPtr hPubKey, int dwFlags, ref IntPtr phKey);
		#endregion

		#region CryptHashData
		[DllImport("advapi32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern bool CryptHashData(IntPtr hHash, IntPtr pbData, int dwDataLen, int dwFlags);
		#endregion

		#region CryptDestroyHash
		[DllImport("advapi32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern bool CryptDestroyHash(IntPtr hHash);
		#endregion

		#region CryptCreateHash
		[DllImport("advapi32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern bool CryptCreateHash(IntPtr hProv, int algId, IntPtr hKey, int dwFlags, ref IntPtr phHash);
		#endregion

		#region CryptAcquireContext
		/// <summary>
		/// dwFlags is UInt32 so that CRYPT_VERIFYCONTEXT (0xF0000000) can be passed without a cast.
		/// </summary>
		[DllImport("advapi32.dll", CharSet = CharSet.Auto)]
		internal static extern bool CryptAcquireContext(ref IntPtr phProv, string pszContainer, string pszProvider, int dwProvType, UInt32 dwFlags);
		#endregion
		#endregion

		#region GetMenuDefaultItem
		[DllImport("user32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern Int32 GetMenuDefaultItem(IntPtr hMenu, UInt32 fByPos, UInt32 flags);
		#endregion

		#region GetMenuState
		[DllImport("user32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern int GetMenuState(IntPtr hMenu, Int32 uId, int uFlags);
		#endregion

		#region GetModuleHandle
		/// <summary>
		/// Retrieves a module handle for the specified module.
		/// </summary>
		[DllImport("kernel32", CharSet = CharSet.Auto)]
	    public static extern IntPtr GetModuleHandle(string moduleName);
		#endregion

		#region  Loads the specified module into the address space of the calling process
		/// <summary> 
		/// Loads the specified module into the address space of the calling process
		/// </summary>
		[DllImport("kernel32", CharSet=CharSet.Auto, SetLastError=true)]
		public static extern IntPtr LoadLibrary(string fileName);
		#endregion

		#region Retrieves the address of an exported function or variable from the specified dynamic-link library (DLL)
		/// <summary>
		/// Retrieves the address of an exported function or variable from the specified dynamic-link library (DLL).
		/// </summary>
		[DllImport("kernel32", CharSet=CharSet.Ansi, ExactSpelling=true)]
		public static extern IntPtr GetProcAddress(IntPtr hModule, string procName);
		#endregion

		#region DoDragDrop
		[DllImport("ole32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
		internal static extern Int32 DoDragDrop(IMonikerBinder pDataObj, IOrderedCollection pDropSource, Int32 dwOKEffects, ref Int32 pdwEffect);
		#endregion

		#region SHCreateShellItemArray
		/// <summary>
		/// Uses native-sized nint for the PIDL and folder pointers, and pointers to nint for the
		/// PIDL array and the output array.
		/// </summary>
		[DllImport("shell32.dll", CharSet = CharSet.Ansi, ExactSpelling = true, CallingConvention = CallingConvention.StdCall)]
		public static extern unsafe int SHCreateShellItemArray(nint pidlParent, nint psf, uint cidl, nint* ppidl, nint* ppsiItemArray);
		#endregion

		#region GetDriveType
		[DllImport("Kernel32.dll", CharSet = CharSet.Auto)]
		internal static extern int GetDriveType(string lpRootPathName);
		#endregion

		#region PropertySheet
		[DllImport("comctl32.dll", CharSet = CharSet.Auto)]
        internal static extern IntPtr PropertySheet(ref CreateStructData lppsph);
		#endregion

        #region SysAllocString
        [DllImport("Oleaut32.dll", CharSet = CharSet.Auto)]
        internal static extern IntPtr SysAllocString([MarshalAs(UnmanagedType.LPWStr), In] String text);
        #endregion

        #region SysFreeString
        [DllImport("Oleaut32.dll", CharSet = CharSet.Auto)]
        internal static extern void SysFreeString(IntPtr bstrString);
        #endregion

        #region FileTimeToSystemTime
        /// <summary>
        /// Converts a FILETIME to SYSTEMTIME and returns non-zero on success. It is often paired
        /// with FileTimeToLocalFileTime and SystemTimeToVariantTime to reach an OLE date value.
        /// </summary>
        [DllImport("kernel32.dll", CharSet=CharSet.Auto)]
        internal static extern Int32 FileTimeToSystemTime(ref FileTimeValue lpFileTime, out SystemTime lpSystemTime);
        #endregion

        #region FileTimeToLocalFileTime
        [DllImport("kernel32.dll", CharSet=CharSet.Auto)]
        internal static extern Int32 FileTimeToLocalFileTime(ref FileTimeValue lpFileTime, out FileTimeValue lpLocalFileTime);
        #endregion

        #region SystemTimeToVariantTime
        [DllImport("oleaut32.dll", CharSet=CharSet.Auto)]
        internal static extern Int32 SystemTimeToVariantTime(ref SystemTime lpSystemTime, out Int64 pvtime);
        #endregion

        #region VariantInit
        [DllImport("oleaut32.dll", CharSet = CharSet.Auto)]
        internal static extern void VariantInit(ref LogicNP.EZNamespaceExtensions.VARIANT pvarg);
        #endregion

        #region VariantChangeType
        [DllImport("oleaut32.Dll", CharSet = CharSet.Auto)]
        internal static extern Int32 VariantChangeType(ref LogicNP.EZNamespaceExtensions.VARIANT pvargDest, ref LogicNP.EZNamespaceExtensions.VARIANT pvarSrc, Int16 wFlags, LogicNP.EZNamespaceExtensions.VarType vt);
        #endregion

        #region VariantClear
        [DllImportAttribute("oleaut32.dll", CharSet = CharSet.Auto)]
        internal static extern int VariantClear(ref LogicNP.EZNamespaceExtensions.VARIANT pvarg);
        #endregion

        #region VarCmp
        [DllImport("oleaut32.dll", CharSet = CharSet.Auto)]
        internal static extern int VarCmp(ref LogicNP.EZNamespaceExtensions.VARIANT pvarLeft, ref LogicNP.EZNamespaceExtensions.VARIANT pvarRight, UInt32 lcid, UInt32 dwFlags);
        #endregion

        #region Methods
        #region AddOffsetToPtr
        /// <summary>
        /// Adds a byte offset through a byte pointer, so no scaling by element size happens: 0x1000
        /// + 8 gives 0x1008. Negative offsets move backwards, and no bounds check is made.
        /// </summary>
        internal static unsafe IntPtr AddOffset(IntPtr pointer, int offset)
        {
            return (IntPtr)((byte*)(void*)pointer + offset);
        }
		#endregion

		#region IsVistaOrLater
		/// <summary>
		/// Calls GetVersionEx on every read (nothing is cached) and reports true when the Version
		/// field is 6 or more. The boolean the call returns is not checked.
		/// </summary>
		internal static Boolean IsVistaOrLater
		{
			get 
			{
				DeviceInfo osvi;
				osvi = new DeviceInfo();
				// GetVersionEx reads the struct size from this field to decide which layout to
				// fill, so it must be set before the call.
				osvi.Id = (UInt32)Marshal.SizeOf(osvi);
				bool b = GetVersionEx(ref osvi);
				return (osvi.Version >= 6);
			}
		}
		#endregion

		#region IsWindows7
		/// <summary>
		/// Version 6 counts only when Flags is at least 1, and anything above 6 always counts. So
		/// 6/0 gives false, 6/1 gives true, and 10/0 gives true.
		/// </summary>
		internal static Boolean IsWindows7OrLater
		{
			get 
			{
				DeviceInfo osvi;
				osvi = new DeviceInfo();
				osvi.Id = (UInt32)Marshal.SizeOf(osvi);
				bool b = GetVersionEx(ref osvi);

				if(osvi.Version == 6)
					return osvi.Flags >= 1;
				else if(osvi.Version > 6)
					return true;

				return false;
			}
		}
		#endregion

        #region WindowsVersion
        /// <summary>
        /// Despite its name, this returns the packed result of GetShellVersion, which has the high
        /// word from the Top field and the low word from Right. On failure that method returns 0,
        /// which is then cached, so the native call is not retried.
        /// </summary>
        internal static Int32 WindowsVersion
		{
			get 
			{
				if (cachedShellVersion == -1)
					cachedShellVersion = GetShellVersion();

				return 	cachedShellVersion;
			}
		}
		#endregion

		#region MakeLong
		/// <summary>
		/// Puts low in bits 0-15 and high in bits 16-31. For example, MakeLong(0, 6) = 0x00060000 =
		/// 393216, and MakeLong(1, 6) = 0x00060001.
		/// </summary>
		internal static Int32 MakeLong(UInt16 low, UInt16 high)
		{
			return (Int32)(((UInt16)(low)) | ((UInt32)((UInt16)(high))) << 16);
		}
		#endregion

		#region IsLegacyVersion
		/// <summary>
		/// True only when the packed shell version is at least MakeLong(0, 6) while IsVistaOrLater
		/// is false. The answer is stored as 1 or 0 on the first read.
		/// </summary>
		internal static Boolean IsLegacyVersion
		{
			get 
			{
				if (cachedLegacyFlag == -1)
				{
					// The comparison works because MakeLong puts the value from Top in the high
					// word. A packed value of 0x00050000 stays below 0x00060000 whatever its low
					// word holds.
					if (WindowsVersion >= MakeLong(0, 6) &&
						!IsVistaOrLater)
						cachedLegacyFlag = 1;
					else
						cachedLegacyFlag = 0;
				}
				return cachedLegacyFlag == 1;
			}
		}
		#endregion

        #region SUCCEEDED
        /// <summary>
        /// HRESULT rule: any non-negative value counts as success, including S_FALSE (1). Error
        /// codes have the sign bit set, so as an int they are negative.
        /// </summary>
        internal static Boolean IsSuccess(int hr)
        {
            return hr >= 0;
        }
        #endregion

        #region GetShellVersion
        /// <summary>
        /// Returns the shell DLL version packed by MakeLong, or 0 when the call reports failure or
        /// throws, for example because the entry point cannot be found.
        /// </summary>
        internal static Int32 GetShellVersion()
		{
			try
			{
				BoundsData dvi = new BoundsData();
				// DllGetVersion checks the size stored in the first field before filling the
				// struct.
				dvi.Left = Marshal.SizeOf(dvi);
				Int32 hr = NativeMethods.DllGetVersion(ref dvi);
		
				if (NativeMethods.IsSuccess(hr))
				{
					// Right becomes the low word and Top the high word. So Top = 6 and Right = 0
					// give 0x00060000.
					return NativeMethods.MakeLong((UInt16)dvi.Right, (UInt16)dvi.Top);
				}
			}
			catch(Exception)
			{
			}
			return 0;
		}
		#endregion

        #region IsRunningInSpecificHost
        /// <summary>
        /// Compares the lower-cased file path of the module behind CurrentModuleHandle with a
        /// suffix from LicenseKeyStore.GetString(6968). The outcome is stored as 1 or 0 on the
        /// first read.
        /// </summary>
        internal static Boolean IsRunningInSpecificHost
		{
			get 
			{
				if (cachedHostFlag == -1)
				{
					String hostSuffix = LicenseKeyStore.GetString(6968);

					// The size is in bytes: MAX_PATH characters times the platform character size,
					// which is 520 bytes when characters are two bytes wide.
					IntPtr buffer = Marshal.AllocCoTaskMem(MAX_PATH * Marshal.SystemDefaultCharSize);
			
					// nSize is given in characters, which matches the buffer size chosen above.
					// The returned length is not used, so the string is read up to its terminator
					// instead.
					UInt32 length = GetModuleFileName(CurrentModuleHandle, buffer, MAX_PATH);

					String modulePath = Marshal.PtrToStringAuto(buffer);
					// The unmanaged buffer is released right after the string is copied out, so
					// nothing below touches native memory.
					Marshal.FreeCoTaskMem(buffer);

					// Only the path is lower-cased, so the suffix has to be lower-case already for
					// EndsWith to match. EndsWith with no comparison argument uses the current
					// culture.
					modulePath = modulePath.ToLower();
					if (modulePath.EndsWith(hostSuffix))
						cachedHostFlag = 1;
					else
						cachedHostFlag = 0;
				}
				return cachedHostFlag == 1;
			}
		}
		#endregion

		#region HIWORD
		/// <summary>
		/// Bits 16-31 as an unsigned value: 0x12345678 gives 0x1234. The mask removes any sign bits
		/// left by the signed shift, so 0xFFFF0000 gives 0xFFFF.
		/// </summary>
		internal static UInt32 HiWord(UInt32 value)
		{
			Int32 val = (Int32)value;
			return (UInt16)((val >> 16) & 0xffff);
		}
		#endregion

		#region LOWORD
		/// <summary>
		/// Bits 0-15 as an unsigned value: 0x12345678 gives 0x5678.
		/// </summary>
		internal static UInt32 LoWord(UInt32 value)
		{
			Int32 val = (Int32)value;
			return (UInt16)(val & 0xffff);
		}
		#endregion

		#region HIWORD
		/// <summary>
		/// Reads bits 16-31 of the pointer value and returns them sign-extended through Int16. So
		/// 0xFFFE0000 gives -2, which keeps negative coordinates packed into a message parameter
		/// intact. On 64-bit, bits above 31 are ignored.
		/// </summary>
		internal static Int32 HiWord(IntPtr value)
		{
            return (Int16)((((UInt64)((Int64)value)) >> 16) & 0xffff);
		}
		#endregion

		#region LOWORD
		/// <summary>
		/// Signed low word of the pointer value: 0x0000FFFF gives -1, and 0x00010005 gives 5.
		/// </summary>
		internal static Int32 LoWord(IntPtr value)
		{
            return (Int16)(((UInt64)((Int64)value)) & 0xffff);
		}
		#endregion

        #region LOWORD
        /// <summary>
        /// Same signed low-word rule for an Int32: 0x1234FFFF gives -1, and 0x00000007 gives 7.
        /// </summary>
        internal static Int32 LoWordOfInt(Int32 value)
        {
            return (Int16)(value & 0xffff);
        }
        #endregion

		#region FillMemory
		/// <summary>
		/// Writes fill into length consecutive bytes. A length of zero or less writes nothing, and
		/// the caller must make sure the destination holds at least length bytes.
		/// </summary>
		internal static unsafe void FillMemory(IntPtr destination, int length, Byte fill)
		{
			byte* ptr = (byte*)(void*)destination;
			for (int i = 0; i < length; i++)
				ptr[i] = fill;
		}
		#endregion

		#region CopyBitmap
		/// <summary>
		/// Uses the IMAGE_ICON type together with LR_DEFAULTCOLOR. CopyImage returns a new handle
		/// sized cx by cy, which the caller must later destroy.
		/// </summary>
		internal static IntPtr CopyBitmap(IntPtr image, int cx, int cy)
		{
			return CopyImage(image, NativeMethods.IMAGE_ICON, cx, cy, NativeMethods.LR_DEFAULTCOLOR);
		}
		#endregion

		#region MAKELPARAM
		/// <summary>
		/// Unlike MakeLong, the high word comes first here: MakeDword(2, 3) = 0x00020003. Each
		/// argument is cut to 16 bits, so MakeDword(0, -1) = 0x0000FFFF.
		/// </summary>
		internal static Int32 MakeDword(Int32 high, Int32 low)
		{
			return (Int32)(((UInt32)((UInt16)(high)) << 16) | ((UInt32)((UInt16)(low))));
		}
		#endregion

        #region GetDisplayName
        /// <summary>
        /// Calls SHGetFileInfo with SHGFI_TYPENAME and returns whatever the call left in the
        /// AlternateFileName field of the struct. The returned handle is not used.
        /// </summary>
        internal static String GetDisplayName(String path)
        {
            NativeFindData fi = new NativeFindData();
			IntPtr hImgSmall = SHGetFileInfo(path, 0, ref fi, (UInt32)Marshal.SizeOf(fi), NativeMethods.SHGFI_TYPENAME);
			return fi.AlternateFileName;
        }
        #endregion

        #region GetIconIndex
        /// <summary>
        /// Adds SHGFI_SYSICONINDEX and SHGFI_SHELLICONSIZE to the caller's flags, so passing
        /// SHGFI_SMALLICON (1) sends 0x4005. The result is read from the FileAttributes field after
        /// the call.
        /// </summary>
        internal static Int32 GetIconIndex(String path, UInt32 flags)
		{
			NativeFindData fi = new NativeFindData();
            SHGetFileInfo(path, 0, ref fi, (UInt32)Marshal.SizeOf(fi), flags | NativeMethods.SHGFI_SYSICONINDEX | NativeMethods.SHGFI_SHELLICONSIZE);
			return fi.FileAttributes;
		}
		#endregion

        #region GetIconIndex
        /// <summary>
        /// Same as GetIconIndex, but SHGFI_PIDL (8) is also set so the first argument is treated as
        /// an item id list. Flags of 0 therefore send 0x400C.
        /// </summary>
        internal static Int32 GetIconIndexFromPidl(IntPtr pidl, Int32 flags)
		{
			NativeFindData fi = new NativeFindData();
			IntPtr hImgSmall = SHGetFileInfo(pidl, 0, ref fi, Marshal.SizeOf(fi), flags | NativeMethods.SHGFI_SYSICONINDEX | NativeMethods.SHGFI_SHELLICONSIZE | NativeMethods.SHGFI_PIDL);
			return fi.FileAttributes;
		}
		#endregion

		#region SHGetExtensionIcon
		/// <summary>
		/// SHGFI_USEFILEATTRIBUTES makes the shell use the name together with FILE_ATTRIBUTE_NORMAL
		/// instead of opening a file, so a bare extension is enough. Flags of 0 send 0x4014.
		/// </summary>
		internal static Int32 GetIconIndexByExtension(String extension, UInt32 flags)
		{
			NativeFindData fi = new NativeFindData();
			IntPtr hImgSmall = SHGetFileInfo(extension, NativeMethods.FILE_ATTRIBUTE_NORMAL, ref fi, (UInt32)Marshal.SizeOf(fi), flags | NativeMethods.SHGFI_SYSICONINDEX | NativeMethods.SHGFI_USEFILEATTRIBUTES | NativeMethods.SHGFI_SHELLICONSIZE);
			return fi.FileAttributes;
		}
		#endregion

		#region UsesWideChars
		/// <summary>
		/// SystemDefaultCharSize is 2 on Unicode platforms and 1 on ANSI platforms.
		/// </summary>
		internal static Boolean UsesWideChars
		{
			get { return Marshal.SystemDefaultCharSize != 1; }
		}
		#endregion

		#region GetWindowLongPtr
		/// <summary>
		/// In a 32-bit process user32 does not export GetWindowLongPtr, so GetWindowLong is used
		/// there and its Int32 result is widened. In a 64-bit process the real 64-bit call is used.
		/// </summary>
		internal static IntPtr GetWindowLongPtrSafe(IntPtr hWnd, Int32 nIndex)
		{
			if (IntPtr.Size == 4)
				return (IntPtr)GetWindowLong(hWnd, nIndex);
			return GetWindowLongPtr(hWnd, nIndex);
		}
        #endregion

        #region GetPathFromIdList
        /// <summary>
        /// Fills a MAX_PATH buffer. The return value of the call is not checked, so the caller gets
        /// whatever text the buffer holds afterwards.
        /// </summary>
        internal static String GetPathFromPidl(IntPtr pidl)
        {
            StringBuilder pszPath = new StringBuilder(MAX_PATH);
            Int32 hr = SHGetPathFromIDList(pidl, pszPath);
            return pszPath.ToString();
        }
		#endregion

		#region RegisterComClass
		/// <summary>
		/// Creates or opens a subkey under HKEY_LOCAL_MACHINE named by
		/// LicenseKeyStore.GetString(6995), then stores the type name under a value named by the
		/// class GUID. The GUID is formatted with the format string from GetString(3675). This
		/// needs write access to that hive, and CreateSubKey throws without it.
		/// </summary>
		internal static void RegisterComClass(Type comType)
		{
			RegistryKey regKey = Registry.LocalMachine.CreateSubKey(LicenseKeyStore.GetString(6995));
			regKey.SetValue(comType.GUID.ToString(LicenseKeyStore.GetString(3675)), comType.Name);
			regKey.Close();
		}
        #endregion

        #region UnregisterComClass
        /// <summary>
        /// Must use the same key and GUID format as RegisterComClass, or the value name will not
        /// match. CreateSubKey also creates the key if it is missing, and passing false to
        /// DeleteValue means a missing value is ignored.
        /// </summary>
        internal static void UnregisterComClass(Type comType)
        {
            RegistryKey regKey = Registry.LocalMachine.CreateSubKey(LicenseKeyStore.GetString(6995));
            regKey.DeleteValue(comType.GUID.ToString(LicenseKeyStore.GetString(3675)), false);
            regKey.Close();
        }
		#endregion

		#region SetInt
		/// <summary>
		/// Writes value as 4 little-endian bytes: 0x11223344 becomes 44 33 22 11. offset + 3 must
		/// be inside the array, or an index exception is thrown.
		/// </summary>
		internal static void WriteInt32(Byte[] buffer, int offset, int value)
		{
			buffer[offset] = (byte)value;
			buffer[offset + 1] = (byte)(value >> 8);
			buffer[offset + 2] = (byte)(value >> 16);
			buffer[offset + 3] = (byte)(value >> 24);
		}
		#endregion

		#region SetShort
		/// <summary>
		/// Little-endian 16-bit write: 0x1234 becomes 34 12 at offset and offset + 1.
		/// </summary>
		internal static void WriteInt16(Byte[] buffer, int offset, Int16 value)
		{
			buffer[offset] = (byte)value;
			buffer[offset + 1] = (byte)(value >> 8);
		}
		#endregion

		#region WriteAnsiString
		/// <summary>
		/// ASCII encoding turns any character above 127 into '?'. Text longer than maxBytes - 1
		/// bytes is cut so the terminating zero still fits: "hello" with maxBytes 4 writes "hel"
		/// and a 0. maxBytes must be at least 1.
		/// </summary>
		internal static void WriteAnsiString(String text, IntPtr destination, UInt32 maxBytes)
		{
			byte[] bytes = Encoding.ASCII.GetBytes(text);

			int cbMaxLen = bytes.Length;
			if (cbMaxLen + 1 > maxBytes)
				cbMaxLen = (int)maxBytes - 1;

			Marshal.Copy(bytes, 0, destination, cbMaxLen);
			Marshal.WriteByte(destination, cbMaxLen, 0);
		}
		#endregion

		#region WriteUnicodeString
		/// <summary>
		/// Writes UTF-16LE, which is 2 bytes per character, and reserves 2 bytes for a wide
		/// terminator. It returns the bytes written including that terminator. "abc" with maxBytes
		/// 100 returns 8, and with maxBytes 6 it writes "a", "b" and the terminator and returns 6.
		/// </summary>
		internal static Int32 WriteUnicodeString(String text, IntPtr destination, UInt32 maxBytes)
		{
			byte[] bytes = Encoding.Unicode.GetBytes(text);

			int cbMaxLen = bytes.Length;
			if (cbMaxLen + 2 > maxBytes) 
				cbMaxLen = (int)maxBytes - 2;

			Marshal.Copy(bytes, 0, destination, cbMaxLen);
			Marshal.WriteByte(destination, cbMaxLen, 0);
			Marshal.WriteByte(destination, cbMaxLen + 1, 0);

			return cbMaxLen + 2;
		}
		#endregion

		#region WriteUnicodeStringCopy
		/// <summary>
		/// Uses exactly the same truncation and terminator rules as WriteUnicodeString. For
		/// example, "ab" with maxBytes 4 writes "a" plus a two-byte zero and returns 4.
		/// </summary>
		internal static Int32 WriteUnicodeStringCopy(String text, IntPtr destination, UInt32 maxBytes)
		{
			byte[] bytes = Encoding.Unicode.GetBytes(text);

			int cbMaxLen = bytes.Length;
			if (cbMaxLen + 2 > maxBytes)
				cbMaxLen = (int)maxBytes - 2;

			Marshal.Copy(bytes, 0, destination, cbMaxLen);
			Marshal.WriteByte(destination, cbMaxLen, 0);
			Marshal.WriteByte(destination, cbMaxLen + 1, 0);

			return cbMaxLen + 2;
		}
		#endregion

		#region SHGetDesktopFolder
		/// <summary>
		/// Wraps the desktop folder pointer in a runtime callable wrapper, which takes its own
		/// reference. It then releases the reference SHGetDesktopFolder handed out, leaving the
		/// wrapper as the only owner. The as cast yields null if the object does not implement
		/// IGraphicsDevice, and the HRESULT is not checked.
		/// </summary>
		internal static IGraphicsDevice GetDesktopFolder()
		{
			IntPtr psfDesktop;
			Int32 hr = SHGetDesktopFolder(out psfDesktop);
			IGraphicsDevice shellDesktop = Marshal.GetObjectForIUnknown(psfDesktop) as IGraphicsDevice;
			// Skipping this Release would leave one extra reference on the desktop folder for the
			// life of the process.
			int count = Marshal.Release(psfDesktop);
			return shellDesktop;
		}
		#endregion

		#region ToSignedShortPtr
		/// <summary>
		/// Cuts the value to 16 bits and sign-extends it: 0xFFFF becomes -1, and 0x18000 becomes
		/// -32768 because only 0x8000 survives.
		/// </summary>
		internal static IntPtr ToSignedShortPtr(Int32 value)
		{
			return new IntPtr((int)((short)value));
		}
		#endregion

		#region GetAddress
		/// <summary>
		/// Returns IntPtr.Zero when the module can neither be found nor loaded, or when it has no
		/// export named procName. A module loaded here is not freed, so it stays loaded in the
		/// process.
		/// </summary>
		internal static IntPtr GetProcAddressFromModule(String moduleName, String procName)
		{
			IntPtr hModule = GetModuleHandle(moduleName);
			// either GetModuleHandle succeeds, or LoadLibrary will succeed if module is unloaded.
			if (hModule == System.IntPtr.Zero)
				hModule = LoadLibrary(moduleName);

			if (hModule == System.IntPtr.Zero)
				return System.IntPtr.Zero;

			// procName is marshalled as ANSI to match the GetProcAddress import.
			return GetProcAddress(hModule, procName);
		}
		#endregion
		#endregion
	}
	#endregion
#endregion
}
