/*
 * Watches a common file dialog that hosts a shell view so the folder can learn when the user
 * confirms the dialog. Attach finds the dialog's top-level window and installs thread-local
 * call-window and mouse hooks. The mouse hook records whether a click landed in a fixed
 * bottom-right button area. The call-window hook tracks cancel signals, captures the file-name
 * edit control, and raises the folder's OK-clicked event with the chosen name when the dialog is
 * destroyed without a cancel. After that it removes both hooks.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using LogicNP.EZNamespaceExtensions;

namespace NativeInterop
{
	internal partial class DialogWatcher
	{
		/// <summary>
		/// Value of code_setcursel_result that suppresses the OK event; any other value lets it
		/// fire on destroy.
		/// </summary>
		internal const int CancelState = 2;

		private const int GWL_STYLE = -16;
		private const uint WS_CHILD = 0x40000000;
		private const int WH_CALLWNDPROC = 4;
		private const int WH_MOUSE = 7;
		private const int WM_LBUTTONDOWN = 0x0201;
		private const int WM_LBUTTONUP = 0x0202;
		private const uint WM_CREATE = 0x0001;
		private const uint WM_DESTROY = 0x0002;
		private const uint WM_CLOSE = 0x0010;
		private const uint WM_COMMAND = 0x0111;

		#region class members

		internal ShellViewHost listener;
		internal IntPtr MessageHookHandle;
		internal ShellMenu ContextMenu;
		internal int ToolbarSize;
		internal ShellToolbarButton[] ToolbarButtons;
		internal Timer PollTimer;
		internal IntPtr CallWndHookHandle;
		internal IntPtr MouseHookHandle;
		internal HookProcedure CallWndHookProc;
		internal HookProcedure MouseHookProc;
		internal CommonDialogType DialogType;
		// Event driven commondialog support
		private NSEFolder _nseFolder;
		internal IntPtr OwnerWindow;
		private string _commonDialogFileName;
		internal IntPtr WatchedWindow;
		/// <summary>
		/// Set once the OK event is raised, so the event fires at most once per watcher.
		/// </summary>
		private bool _lastMessageWasBtnClick = false;
		internal IntPtr FileNameEditHandle = IntPtr.Zero;
		/// <summary>
		/// IsPointerInRegion comes from the press and WasPointerInRegion from the release; both
		/// must be in the area to count as a click there.
		/// </summary>
		internal bool IsPointerInRegion = false;
		internal bool WasPointerInRegion = false;
		/// <summary>
		/// Starts at 1 and drops to 0 when the watched window is destroyed, after which the next
		/// WM_CREATE unhooks.
		/// </summary>
		internal int WindowState = 1;
		internal uint CustomMessageId = NativeMethods.RegisterWindowMessage(LicenseKeyStore.GetString(6403));
		private int code_setcursel_result = CancelState;
		internal IntPtr DialogWindowHandle = IntPtr.Zero;
		#endregion

		#region Constructor

		internal DialogWatcher(NSEFolder nf)
		{
			_nseFolder = nf;
			DialogType = CommonDialogType.Unknown;
		}
		#endregion

		/// <summary>
		/// Holds every installed hook delegate so the garbage collector cannot reclaim it while
		/// native code still calls it.
		/// </summary>
		internal static ArrayList HookedDelegates = new ArrayList();

		#region Always-on Messageloop(events driven) support

		/// <summary>
		/// Does nothing unless the call-window hook is set, so repeated calls are harmless; the
		/// mouse hook is assumed to be installed alongside it.
		/// </summary>
		internal void UnhookAll()
		{
			if (CallWndHookHandle != IntPtr.Zero)
			{
				bool bdummy = NativeMethods.UnhookWindowsHookEx(CallWndHookHandle);
				CallWndHookHandle = IntPtr.Zero;
				bool bdummy2 = NativeMethods.UnhookWindowsHookEx(MouseHookHandle);
				MouseHookHandle = IntPtr.Zero;

				HookedDelegates.Remove(CallWndHookProc);
				HookedDelegates.Remove(MouseHookProc);
			}
		}

		/// <summary>
		/// Only left-button presses and releases on the dialog window itself are examined; every
		/// message is still passed down the hook chain.
		/// </summary>
		private unsafe IntPtr MouseHookCallback(int nCode, IntPtr wPar, IntPtr lPar)
		{

			IntPtr ret = lPar;
			WindowPlacementData* mhs = (WindowPlacementData*)(void*)ret;

			switch ((int)wPar)
			{
				case WM_LBUTTONDOWN:
					if (mhs->Handle == DialogWindowHandle)
					{
						int x = NativeMethods.ScreenToClient(DialogWindowHandle, ref mhs->Position);
						int mouseX = mhs->Position.x;
						int mouseY = mhs->Position.y;
						NativeRect cwpRect = new NativeRect();
						int x1 = NativeMethods.GetClientRect(DialogWindowHandle, ref cwpRect);
						// The area is 75 by 23 pixels, inset 8 from the bottom-right of the client
						// area; for a 400x300 client it spans x 317..392 and y 269..292.
						cwpRect.Right -= 8;
						cwpRect.Left = cwpRect.Right - 75;
						cwpRect.Bottom -= 8;
						cwpRect.Top = cwpRect.Bottom - 23;
						if (mouseX >= cwpRect.Left && mouseX <= cwpRect.Right && mouseY >= cwpRect.Top && mouseY <= cwpRect.Bottom)
							IsPointerInRegion = true;
						else IsPointerInRegion = false;
					}

					break;
				case WM_LBUTTONUP:
					if (mhs->Handle == DialogWindowHandle)
					{
						// A release counts only if the press also started inside the area.
						if (IsPointerInRegion)
						{
							int x = NativeMethods.ScreenToClient(DialogWindowHandle, ref mhs->Position);
							int mouseX = mhs->Position.x;
							int mouseY = mhs->Position.y;
							NativeRect cwpRect = new NativeRect();
							int x1 = NativeMethods.GetClientRect(DialogWindowHandle, ref cwpRect);
							cwpRect.Right -= 8;
							cwpRect.Left = cwpRect.Right - 75;
							cwpRect.Bottom -= 8;
							cwpRect.Top = cwpRect.Bottom - 23;
							if (mouseX >= cwpRect.Left && mouseX <= cwpRect.Right && mouseY >= cwpRect.Top && mouseY <= cwpRect.Bottom)
								WasPointerInRegion = true;
							else WasPointerInRegion = false;
						}
					}
					break;

			}
			return NativeMethods.CallNextHookEx(MouseHookHandle, nCode, wPar, lPar);
		}
		private IntPtr CallWndHookCallback(int nCode, IntPtr wPar, IntPtr lPar)
		{

			IntPtr ret = lPar;

			// Kind is the message number and Data the target window; Owner and Handle carry the
			// two message parameters.
			EventRecord msg = (EventRecord)Marshal.PtrToStructure(ret, typeof(EventRecord));
			switch (msg.Kind)
			{
				case WM_DESTROY:
					if (msg.Data == DialogWindowHandle)
					{
						// A click that ended in the bottom-right area turns a pending result into
						// a cancel before the event is considered.
						if (code_setcursel_result != CancelState && WasPointerInRegion)
							code_setcursel_result = CancelState;
						if (code_setcursel_result != CancelState && !_lastMessageWasBtnClick)
						{
							// The captured edit control's text is preferred; otherwise the name is
							// read from the dialog window.
							if (FileNameEditHandle != IntPtr.Zero) _commonDialogFileName = NativeMethods.GetEditText(FileNameEditHandle);
							else _commonDialogFileName = GetFileNameFromCommonDialog(DialogWindowHandle);
							_nseFolder.OnCommonDialogOKButtonClicked(new CommonDialogOKButtonClickedEventArgs(_commonDialogFileName));
							_lastMessageWasBtnClick = true;
						}
						// The dialog is gone, so both hooks are removed whether or not the event
						// fired.
						UnhookAll();
					}
					else if (msg.Data == WatchedWindow)
					{
						WatchedWindow = IntPtr.Zero;
						WindowState = 0;
					}
					break;
				case WM_CLOSE:
					if (msg.Data == DialogWindowHandle)
					{
						code_setcursel_result = CancelState;
					}
					break;
				// The first visible window that receives this message is taken as the file-name
				// edit control; later ones are ignored.
				case 1118:
					if (FileNameEditHandle == IntPtr.Zero)
					{
						if (NativeMethods.IsWindowVisible(msg.Data) == 1)
							FileNameEditHandle = msg.Data;
					}
					break;
				case WM_CREATE:
					if (WindowState == 0) UnhookAll();
					break;
				default:
					// The registered custom message supplies a new result in its last parameter,
					// which may set or clear the cancel state.
					if (msg.Kind == CustomMessageId)
					{
						code_setcursel_result = (int)msg.Handle;
					}
					else if (msg.Kind == WM_COMMAND && msg.Data == DialogWindowHandle)
					{
						uint notifyCode = (uint)NativeMethods.HiWord(msg.Owner);
						uint controlId = (uint)NativeMethods.LoWord(msg.Owner);
						// The low word is the control id and the high word the notification code;
						// id 2 with code 0 marks a cancel.
						if (notifyCode == 0 && controlId == 2) code_setcursel_result = CancelState; //when click cancel button
					}
					break;
			}

			return NativeMethods.CallNextHookEx(CallWndHookHandle, nCode, wPar, lPar);
		}
		private int CommandLineChanged(IntPtr wPar, IntPtr lPar)
		{
			// Returns 0 and writes the window handle to the memory at lPar only when the window
			// caption, its parent's caption and the low two style bits all match; otherwise it
			// returns 1.
			string Args = NativeMethods.GetWindowCaption(wPar);
			if (Args.ToLower() == LicenseKeyStore.GetString(6355))
			{
				IntPtr cb = NativeMethods.GetParent(wPar);
				Args = NativeMethods.GetWindowCaption(cb);
				if (Args.ToLower() == LicenseKeyStore.GetString(6372))
				{
					int style = (int)(System.IntPtr)NativeMethods.GetWindowLongPtrSafe(wPar, GWL_STYLE);
					style &= 3;

					if (style == 2)
					{
						System.Runtime.InteropServices.Marshal.WriteIntPtr(lPar, wPar);
						return (int)0;
					}
				}
			}
			return (int)1;
		}
		/// <summary>
		/// Climbs the parent chain until a window without WS_CHILD is found; returns zero if the
		/// chain ends first.
		/// </summary>
		internal static IntPtr GetTopLevelWindow(IntPtr cb)
		{
			while (cb != IntPtr.Zero)
			{
				uint style = (uint)(long)NativeMethods.GetWindowLongPtrSafe(cb, GWL_STYLE);

				if ((style & WS_CHILD) == 0)
					return cb;

				cb = NativeMethods.GetParent(cb);
			}
			return IntPtr.Zero;
		}

		/// <summary>
		/// Open words are checked before save words, so a title matching both lists counts as an
		/// open dialog. The title is lowercased first, so list entries with capitals never match.
		/// </summary>
		internal static CommonDialogType GetDialogType(string sWindowTitle)
		{
			sWindowTitle = sWindowTitle.ToLower();
			foreach (string openWord in Utils.OpenDialogWordList)
				if (sWindowTitle.IndexOf(openWord) != -1)
				{
					return CommonDialogType.OpenDialog;
				}

			foreach (string saveAsWord in Utils.SaveDialogWordList)
				if (sWindowTitle.IndexOf(saveAsWord) != -1)
					return CommonDialogType.SaveDialog;
			return CommonDialogType.UnknownCommonDialog;
		}

		/// <summary>
		/// If no folder window matches the handle, DialogType is left unchanged.
		/// </summary>
		internal void UpdateDialogType(IntPtr lib)
		{
			IFileLink win = _nseFolder.FindWindowForHandle(lib);
			if (win != null)
			{
				IItemEnumerator b = win as IItemEnumerator;
				if (b != null)
				{
					string sWindowTitle = NativeMethods.GetWindowText(lib);
					DialogType = GetDialogType(sWindowTitle);
					System.Runtime.InteropServices.Marshal.ReleaseComObject(b);
					b = null;
				}
				else DialogType = CommonDialogType.NotACommonDialog;
				System.Runtime.InteropServices.Marshal.ReleaseComObject(win);
				win = null;
			}
		}

		internal void Attach(IntPtr lib)
		{
			WatchedWindow = lib;
			IntPtr shellExplorerControlHwnd = NativeMethods.GetParent(WatchedWindow);
			// The dialog window is the top-level ancestor of the watched window's parent; the
			// mouse and destroy checks compare against it.
			DialogWindowHandle = GetTopLevelWindow(shellExplorerControlHwnd);

			if (DialogType != CommonDialogType.NotACommonDialog)
			{
				CallWndHookProc = new HookProcedure(this.CallWndHookCallback);
				MouseHookProc = new HookProcedure(this.MouseHookCallback);
				// Both hooks are bound to the current thread only, so Attach must run on the
				// dialog's UI thread.
				CallWndHookHandle = NativeMethods.SetWindowsHookEx(WH_CALLWNDPROC, CallWndHookProc, IntPtr.Zero, NativeMethods.GetCurrentThreadId());
				MouseHookHandle = NativeMethods.SetWindowsHookEx(WH_MOUSE, MouseHookProc, IntPtr.Zero, NativeMethods.GetCurrentThreadId());
				HookedDelegates.Add(CallWndHookProc);
				HookedDelegates.Add(MouseHookProc);
				// Any non-cancel value arms the OK event for when the dialog is destroyed.
				code_setcursel_result = 5;
			}
		}

		/// <summary>
		/// Stops and releases the poll timer and clears the message hook handle and listener; the
		/// call-window and mouse hooks are removed only by UnhookAll.
		/// </summary>
		internal void Detach()
		{
			if (PollTimer != null)
			{
				PollTimer.Stop();
				PollTimer.Dispose();
				PollTimer = null;
			}
			MessageHookHandle = IntPtr.Zero;
			listener = null;
		}

		#endregion Always-on Messageloop(events driven) support
	}
}
