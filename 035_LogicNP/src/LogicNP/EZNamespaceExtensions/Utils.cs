/*
 * Wraps native shell and COM calls as static helpers: turning paths into PIDLs, reading the PIDLs
 * held in a data object, pointing an Explorer window at a folder, running shell commands and
 * drag-and-drop, and building streams over global memory. Several helpers return PIDLs the caller
 * owns and must release with PIDLFree. The BrowseTo and ExecuteShellCommand overloads that take a
 * path or an NSEFolder get a PIDL, pass it to the PIDL overload, then free it. The static
 * constructor fills both dialog word lists before any static member is first used.
 */
using System;
using System.IO;
using System.Text;
using System.Drawing;
using System.Collections;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using NativeInterop;

namespace LogicNP.EZNamespaceExtensions
{
	/// <summary>
	/// Public utility functions.
	/// </summary>
	public partial class Utils
	{
		/// <summary>
		/// Win32 LoadImage image-type values, plus the flag that makes LoadImage treat its name
		/// argument as a file path.
		/// </summary>
		private const uint IMAGE_BITMAP = 0;
		private const uint IMAGE_ICON = 1;
		private const uint LR_LOADFROMFILE = 0x10;

		/// <summary>
		/// Words used to find the open dialog.
		/// </summary>
		public static ArrayList OpenDialogWordList;
		
		/// <summary>
		/// Words used to find the save dialog.
		/// </summary>
		public static ArrayList SaveDialogWordList;

		/// <summary>
		/// Hands each packed list to ShellFolderApi.SplitWordList and appends the resulting words
		/// in order.
		/// </summary>
		static Utils()
		{
			OpenDialogWordList = new ArrayList();
			SaveDialogWordList = new ArrayList();

			string[] strs = ShellFolderApi.SplitWordList("#34002;&Open;#34512;#766");
			Utils.OpenDialogWordList.AddRange(strs);

			strs = ShellFolderApi.SplitWordList("#2;&Save;#34006;#32832;&Open;#763;&Save;#34512;#766;&Export;#34776;#32832");
			Utils.SaveDialogWordList.AddRange(strs);
		}

		public static string GetFileType(string path)
		{
			return NativeMethods.GetDisplayName(path);
		}

		public static int GetSystemIconIndexFromPath(string path, GetSystemIconIndexFlags flags)
		{
			return NativeMethods.GetIconIndex(path, (uint)flags);
		}

		/// <summary>
		/// Unlike its sibling overloads, this one passes the flags on as int rather than uint.
		/// </summary>
		public static int GetSystemIconIndexFromPIDL(IntPtr pidl, GetSystemIconIndexFlags flags)
		{
			return NativeMethods.GetIconIndexFromPidl(pidl, (int)flags);
		}

		public static int GetSystemIconIndexFromExtension(string extension, GetSystemIconIndexFlags flags)
		{
			return NativeMethods.GetIconIndexByExtension(extension, (uint)flags);
		}

		/// <summary>
		/// With a zero module handle and LR_LOADFROMFILE, LoadImage reads the file at path at the
		/// requested size. The returned handle is not freed here, and it is zero on failure.
		/// </summary>
		public static IntPtr LoadIconFromFile(string path, int cx, int cy)
		{
			IntPtr ret = NativeMethods.LoadImage(
				IntPtr.Zero, path, 
				IMAGE_ICON, 
				cx, cy, 
				LR_LOADFROMFILE);
			return ret;
		}

		public static IntPtr LoadBitmapFromFile(string path, int cx, int cy)
		{
			IntPtr ret = NativeMethods.LoadImage(
				IntPtr.Zero, path, 
				IMAGE_BITMAP, 
				cx, cy, 
				LR_LOADFROMFILE);
			return ret;
		}

		/// <summary>
		/// Returns an empty string when the native call reports 0 or throws. 260 is both the
		/// buffer's capacity and the size passed to the call.
		/// </summary>
		public static string GetWindowsDirectory()
		{
			try
			{
				StringBuilder sb = new StringBuilder(260);
				int ret = NativeMethods.GetWindowsDirectory(sb, 260);
				if (ret == 0)
				{
					return "";
				}
				else
				{
					return sb.ToString();
				}
			}
			catch 
			{
				return "";
			}
		}

		public static Rectangle GetClickedToolbarButtonBounds(NSEFolder folder)
		{
			NativeRect r = GetToolbarButtonRect(folder);
			// Converts edge coordinates to a width and height, e.g. Left 10 and Right 50 give a
			// width of 40.
			return new Rectangle(r.Left, r.Top, r.Right - r.Left, r.Bottom - r.Top);
		}

		/// <summary>
		/// Reads the shell IDList array block: the first int is the item count, the int at offset 4
		/// locates the parent PIDL, and the ints at offsets 8, 12, … locate each child. All offsets
		/// are relative to the block start. Each result combines the parent with one child, so a
		/// count of 2 reads offsets 4, 8 and 12. If Bind fails, the method returns an empty array.
		/// </summary>
		public static IntPtr[] GetPIDLListFromDataObject(object dataObject)
		{
			IMonikerBinder ido = dataObject as IMonikerBinder;

			InputRecord formatetc = default(InputRecord);
			// Requests the registered "Shell IDList Array" clipboard format, whose id is narrowed
			// to ushort to fit Code.
			formatetc.Code = (ushort) DataFormats.GetFormat("Shell IDList Array").Id;
			formatetc.Delta = 1;
			formatetc.X = 1; 
			ColumnSpec medium = default(ColumnSpec);
			int hres = ido.Bind(ref formatetc, ref medium);
			if (hres != 0)
			{
				return new IntPtr[0];
			}

			IntPtr ptr = NativeMethods.GlobalLock(new HandleRef(null, medium.First));
			int cidl = Marshal.ReadInt32(ptr);
			IntPtr ptrMem = NativeMethods.AddOffset(ptr, Marshal.ReadInt32(ptr, 4));

			IntPtr[] pidlList = new IntPtr[cidl];
			for (int i = 0; i < cidl; i ++)
			{
				IntPtr ptrPIDL = NativeMethods.AddOffset(ptr, Marshal.ReadInt32(ptr, 4 * (i + 2)));
				pidlList[i] = ComMemory.Combine(ptrMem, ptrPIDL);
			}

			// Unlocks the memory before ReleaseStgMedium frees the medium.
			NativeMethods.GlobalUnlock(new HandleRef(null, medium.First));
			NativeMethods.ReleaseStgMedium(ref medium);

			return pidlList;
		}

		/// <summary>
		/// Parses path relative to the desktop folder and releases that COM object at once. The
		/// returned PIDL belongs to the caller.
		/// </summary>
		public static IntPtr PIDLFromPath(string path)
		{
            IGraphicsDevice isf = ShellFolderApi.GetDesktopFolder();
            IntPtr pidl = ShellFolderApi.ParseDisplayName(IntPtr.Zero, isf, path);
			Marshal.ReleaseComObject(isf);
			isf = null;
            return pidl;
		}

        public static void PIDLFree(IntPtr pidl)
        {
            Marshal.FreeCoTaskMem(pidl);
        }

		public static bool BrowseTo(string path, IntPtr explorerHWnd)
		{
			return BrowseTo(path, explorerHWnd, BrowseFlags.None);
		}

		/// <summary>
		/// Returns false when the path can't be parsed. Otherwise the PIDL is freed after the
		/// browse, whether or not the browse succeeds.
		/// </summary>
		public static bool BrowseTo(string path, IntPtr explorerHWnd, BrowseFlags flags)
		{
			IntPtr pidl = PIDLFromPath(path);
            if (pidl == IntPtr.Zero)
            {
                return false;
            }
			bool ret = BrowseTo(pidl, explorerHWnd, flags);
			Marshal.FreeCoTaskMem(pidl);
			return ret;
		}

		public static bool BrowseTo(IntPtr pidl, IntPtr explorerHWnd)
		{
			return BrowseTo(pidl, explorerHWnd, BrowseFlags.None);
		}

		public static bool BrowseTo(NSEFolder folder, IntPtr explorerHWnd)
		{
			return BrowseTo(folder, explorerHWnd, BrowseFlags.None);
		}

		/// <summary>
		/// The PIDL read from folder.PIDL is freed here, so each read of that property is treated
		/// as a fresh allocation. Any exception yields false.
		/// </summary>
		public static bool BrowseTo(NSEFolder folder, IntPtr explorerHWnd, BrowseFlags flags)
		{
			try
			{
                IntPtr pidl = folder.PIDL;
			    bool ret = Utils.BrowseTo(pidl, explorerHWnd, flags);
                Marshal.FreeCoTaskMem(pidl);
				return ret;
			}
			catch 
			{
			}

			return false;
		}

		/// <summary>
		/// Walks up the parent chain from explorerHWnd until a window caption matches or the handle
		/// equals CurrentModuleHandle. The caption looked for differs between Vista-or-later and
		/// earlier systems; for example, on an earlier system a starting window titled "Explorer"
		/// stops the walk at once. Success means Advise on the browser for that window returned 0.
		/// A missing browser or any exception gives false.
		/// </summary>
		public static bool BrowseTo(IntPtr pidl, IntPtr explorerHWnd, BrowseFlags flags)
		{
			try
			{
				if (NativeMethods.IsVistaOrLater)
				{
					while (explorerHWnd != NativeMethods.CurrentModuleHandle)
					{
						string text = NativeMethods.GetWindowText(explorerHWnd);
						if (text == "Go to Folder")
						{
							break;
						}
						explorerHWnd = NativeMethods.GetParent(explorerHWnd);
					}
				}
				else
				{
					while (explorerHWnd != NativeMethods.CurrentModuleHandle)
					{
						string text = NativeMethods.GetWindowText(explorerHWnd);
						if (text == "Computer" || text == "Explorer")
						{
							break;
						}
						explorerHWnd = NativeMethods.GetParent(explorerHWnd);
					}
				}

				IFileLink isb = ShellFolderApi.GetShellBrowser(explorerHWnd);
				if (isb != null)
				{
					if (isb.Advise(pidl, (uint)flags) == 0)
						return true;
				}
			}
			catch
			{
			}
			return false;
        }

        public static IntPtr PIDLCopy(IntPtr pidl)
        {
            return ComMemory.Clone(pidl);
        }

        public static IntPtr GetSpecialFolderPIDL(SpecialFolders specialFolder)
        {
            // This member is answered with IntPtr.Zero without calling the shell.
            if (specialFolder == SpecialFolders.Office_MyDocuments_11)
                return IntPtr.Zero;

            IntPtr pidl = IntPtr.Zero;
            // The call's result is ignored, so if it leaves pidl unset the method returns
            // IntPtr.Zero.
            int Result = NativeMethods.SHGetSpecialFolderLocation(IntPtr.Zero, (int)specialFolder, ref pidl);
            return pidl;
        }

		/// <summary>
		/// Two zero PIDLs compare equal without touching COM. Otherwise the low 16 bits of the
		/// result of SetValue on the desktop folder are read as a signed short, e.g. a low word of
		/// 0xFFFF gives -1 and 0x0001 gives 1.
		/// </summary>
		public static int PIDLCompare(IntPtr pidl1, IntPtr pidl2)
		{
			if (pidl1 == IntPtr.Zero && pidl2 == IntPtr.Zero)
			{
				return 0;
			}

            IGraphicsDevice isf = ShellFolderApi.GetDesktopFolder();
			int e = isf.SetValue(0, pidl1, pidl2);
			Marshal.ReleaseComObject(isf);
			isf = null;
			return (short) NativeMethods.LoWordOfInt(e);
        }

		/// <summary>
		/// Folder id 0 is the desktop. The buffer must hold a MAX_PATH wide path. If the location
		/// can't be obtained, two zero bytes are written so the buffer reads as an empty wide
		/// string.
		/// </summary>
		internal static void GetDesktopPath(IntPtr buffer)
		{
			IntPtr pidl = IntPtr.Zero;
			int Result = NativeMethods.SHGetSpecialFolderLocation(IntPtr.Zero, 0, ref pidl);
			if (Result == 0)
			{
				if (NativeMethods.SHGetPathFromIDList(pidl, buffer) != 0)
				{
					Marshal.FreeCoTaskMem(pidl);
				}
			}
			else
			{
				NativeMethods.FillMemory(buffer, 2, 0);
			}
		}

		/// <summary>
		/// Returns IntPtr.Zero when no shell browser is found for explorerHWnd. Otherwise
		/// Disconnect fills ret for the requested window.
		/// </summary>
		public static IntPtr GetControlWindow(IntPtr explorerHWnd, ControlWindow window)
		{
			IntPtr ret = IntPtr.Zero;
			IFileLink iWindow = ShellFolderApi.GetShellBrowser(explorerHWnd);
			if (iWindow != null)
				iWindow.Disconnect((uint)window, ref ret);
			return ret;
		}

        /// <summary>
        /// Returns the raw pointer the window answers to message WM_USER + 7, or zero if sending
        /// throws.
        /// </summary>
        public static IntPtr GetShellBrowser(IntPtr explorerHWnd)
        {
            IntPtr pIShellBrowser = IntPtr.Zero;

            try
            {
                const int WM_USER = 0x400;
                const int VM_GETSHELLBROWSER = WM_USER + 7;
                pIShellBrowser = NativeMethods.SendMessage(explorerHWnd, VM_GETSHELLBROWSER, IntPtr.Zero, IntPtr.Zero);
            }
            catch
            {
                pIShellBrowser = IntPtr.Zero;
            }

            return pIShellBrowser;
        }

        public static void GlobalFree(HandleRef hGlobal)
        {
            // The return value of GlobalFree is discarded.
            IntPtr Result = NativeMethods.GlobalFree(hGlobal);
        }

        public static Stream GetStreamFromHGLOBAL(HandleRef hGlobal)
        {
            IntPtr ppstm = IntPtr.Zero;
            // With fDeleteOnRelease set to true, the global block is freed when the stream is
            // released, so the caller must not free hGlobal itself afterwards.
            int Result = NativeMethods.CreateStreamOnHGlobal(hGlobal.Handle, true, ref ppstm);
            return new ComStream(ppstm);
        }

        /// <summary>
        /// Builds a compound file on a new, empty movable global block and copies pStorage into it.
        /// It then opens a stream over the block and releases the temporary COM references.
        /// </summary>
        public static Stream GetStreamFromStorage(IntPtr pStorage)
        {
            IntPtr pHGLOBALStorage = NativeMethods.GlobalAlloc(2, 0);
            IntPtr pStorageOnHGLOBAL;
            // fDeleteOnRelease is false here, so releasing the lock bytes at the end leaves the
            // block alive for the returned stream, which then owns it.
            int hresult1 = NativeMethods.CreateILockBytesOnHGlobal(pHGLOBALStorage, 0, out pStorageOnHGLOBAL);
            IntPtr pILockBytes;
            int hresult2 = NativeMethods.StgCreateDocfileOnILockBytes(
                pStorageOnHGLOBAL,
                0x1012u,
                0,
                out pILockBytes);

            IStreamAccess storage1 = Marshal.GetObjectForIUnknown(pStorage) as IStreamAccess;
            IStreamAccess storage2 = Marshal.GetObjectForIUnknown(pILockBytes) as IStreamAccess;

            int hresult3 = storage1.Seek(0, NativeMethods.CurrentModuleHandle, NativeMethods.CurrentModuleHandle, pILockBytes);
            storage2.SetSize(0);

            // The handle is read back from the lock bytes because the block may have been
            // reallocated as the storage grew.
            int hresult4 = NativeMethods.GetHGlobalFromILockBytes(pStorageOnHGLOBAL, out pHGLOBALStorage);
            IntPtr ppstm = IntPtr.Zero;
            NativeMethods.CreateStreamOnHGlobal(pHGLOBALStorage, true, ref ppstm);

            int nRefCount1 = Marshal.ReleaseComObject(storage1);
            int nRefCount2 = Marshal.ReleaseComObject(storage2);
            int nRefCount3 = Marshal.Release(pILockBytes);
            int nRefCount4 = Marshal.Release(pStorageOnHGLOBAL);

            return new ComStream(ppstm);
        }

        public static bool ExecuteShellCommand(IntPtr pidl, ShellCommand command, IntPtr hWnd)
		{
            return ShellFolderApi.ExecuteCommand(hWnd, pidl, (int)command);
		}

		public static bool ExecuteShellCommand(IntPtr pidl, ShellCommand command)
		{
			return ExecuteShellCommand(pidl, command, IntPtr.Zero);
		}

		/// <summary>
		/// Frees the PIDL read from nseFolder.PIDL once the command has run, as the other NSEFolder
		/// overloads do.
		/// </summary>
		public static bool ExecuteShellCommand(NSEFolder nseFolder, ShellCommand command, IntPtr hWnd)
		{
            IntPtr pidl = nseFolder.PIDL;
            bool bResult = ExecuteShellCommand(pidl,command,hWnd);
            Marshal.FreeCoTaskMem(pidl);
            return bResult;
		}

        public static bool ExecuteShellCommand(NSEFolder nseFolder, ShellCommand command)
        {
            IntPtr pidl = nseFolder.PIDL;
            bool bResult = ExecuteShellCommand(pidl, command, IntPtr.Zero);
            Marshal.FreeCoTaskMem(pidl);
            return bResult;
        }

	    public static DriveType GetDriveType(string rootPath)
		{
            DriveType driveType = (DriveType)NativeMethods.GetDriveType(rootPath);
			return driveType;
		}

        public static IntPtr PIDLConcat(IntPtr pidl1, IntPtr pidl2)
        {
            return ComMemory.Combine(pidl1, pidl2);
        }

        /// <summary>
        /// Runs the native drag loop with a new DragSourceImpl. If the call throws, pdwEffect stays
        /// 0, which is DragDropEffects.None. The HRESULT is ignored, and the effect the call wrote
        /// is returned.
        /// </summary>
        public static DragDropEffects DoDragDrop(NSEDataObject dataObject, DragDropEffects allowedEffects)
        {
            int pdwEffect = 0;
            try
            {
                DragSourceImpl dropSource = new DragSourceImpl();
                IMonikerBinder ido = dataObject as IMonikerBinder;
                int hres = NativeMethods.DoDragDrop(ido, dropSource, (int)allowedEffects, ref pdwEffect);
            }
            catch {}
		    return (DragDropEffects)pdwEffect;
        }
	}
}
