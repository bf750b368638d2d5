/*
 * Hosts a Windows Forms view control inside a native shell browser window and answers the
 * browser's COM calls for it. Fetch creates the view hidden, reparents it into the browser's
 * window, marks it as a child window, sizes and shows it, and binds an event sink. SetStyle and
 * DestroyViewWindow tear the view down, Commit saves its state, and the browser references are
 * dropped only after both destroy and commit have run. Query builds a data object from the view's
 * items, and Locate exposes IDisplayManager, most of whose members return E_NOTIMPL.
 */
using System;
using System.Runtime.InteropServices;
using System.IO;
using System.Windows.Forms;
using Microsoft.Win32;

using System.Drawing;

namespace NativeInterop {
	internal partial class ShellViewHost : 
		IStreamCursor, 
		IPropertyBag, 
		IDisplayManager, 
		IClassLocator {

		private const uint GET_CUR_FOLDER_S_OK = 0x00000001;
		private const uint GET_CUR_FOLDER_S_FALSE = 0x00000002;
		private const uint SET_DEFAULT_EMPTY_TEXT_S_OK = 0x00000003;

		private const int GWL_STYLE = -16;
		private const int WS_CHILD = 0x40000000;
		private const uint SWP_NOSIZE = 0x0001;
		private const uint SWP_NOMOVE = 0x0002;
		private const uint SWP_NOZORDER = 0x0004;
		private const uint SWP_NOACTIVATE = 0x0010;

		/// <summary>
		/// The shell passes these as Query's uItem to choose between all items (background) and
		/// only the selected items.
		/// </summary>
		private const uint SVGIO_BACKGROUND = 0;
		private const uint SVGIO_SELECTION = 1;

		internal LogicNP.EZNamespaceExtensions.NSEFolder Folder;
		internal ICommandContext EventSink;
		/// <summary>
		/// Filled by EventSink.Bind in Fetch and handed back to EventSink.SetFlags during teardown.
		/// </summary>
		internal uint AdviseCookie;

		/// <summary>
		/// Bit 1 is set by DestroyViewWindow and bit 2 by Commit; whichever runs second sees the
		/// value 3 and clears ShellBrowser and BrowserHandle.
		/// </summary>
		uint m_uViewFlags;
		IntPtr m_lpODText;
		/// <summary>
		/// Last state accepted by SetStyle; 0 is the inactive state that destroys the view.
		/// </summary>
		uint m_uUIState;

		internal LogicNP.EZNamespaceExtensions.NSEShellView View = null;

		internal IFileLink ShellBrowser = null;

		internal System.IntPtr BrowserHandle = System.IntPtr.Zero;

		/// <summary>
		/// Only Width and Height are taken from the settings in Fetch; Pull returns this whole
		/// value.
		/// </summary>
		internal Extent CurrentViewState = default(Extent);

		/// <summary>
		/// Links the view back to this host through ShellViewImpl.
		/// </summary>
		internal ShellViewHost(
			LogicNP.EZNamespaceExtensions.NSEFolder folder, LogicNP.EZNamespaceExtensions.NSEShellView view) {
			this.View = view;
			this.View.ShellViewImpl = this;
			this.Folder = folder;
			m_uViewFlags = 0;
		}

		internal static int ArrowCursorId = 32512;

		void IStreamCursor.GetHandle(
			out System.IntPtr phwnd) {
			// Returns a zero handle after teardown instead of reading Handle from a disposed
			// control.
			if (this.View.IsDisposed) {
				phwnd = IntPtr.Zero;
			}
			else {
				phwnd = this.View.Handle;
			}
		}

		void IStreamCursor.SetVisible(
			bool fEnterMode) {
		}

		int IStreamCursor.Connect(
			System.IntPtr pmsg) {
			return this.View.TranslateAcceleratorAImpl(pmsg);
		}

		void IStreamCursor.SetEnabled(
			bool fActive) {
		}

		void IStreamCursor.SetStyle(
			uint uState) {
			// A repeated state is ignored. Otherwise the view is first reset through
			// OnActivate(0). Moving from 1 to 2 calls OnActivate(0) then OnActivate(2); moving
			// from 2 to 0 calls OnActivate(0) and then destroys the view.
			if (uState == m_uUIState) return;

			this.ResetViewMode();

			if (uState != 0)
				this.OnActivate(uState);

			if (uState == 0)
				this.DestroyViewWindow();

			m_uUIState = uState;
		}

		internal void ResetViewMode() {
			m_uUIState = 0;
			this.OnActivate(m_uUIState);
		}

		internal void DestroyViewWindow() {
			// A deactivation (SetStyle with state 0) has already torn the view down when the shell then
			// destroys it; the teardown runs once.
			if (this.View.IsDisposed) return;

			// Unbinds with the cookie from Fetch, and nulls the sink so a later call cannot unbind
			// twice.
			if (EventSink != null) {
				int hr = EventSink.SetFlags(AdviseCookie);
				EventSink = null;
			}

			m_uViewFlags |= 1;

			this.View.OnDestroyView();
			this.View.Dispose();

			// Reaches 3 only if Commit already ran; otherwise Commit clears the browser references
			// later.
			if (m_uViewFlags == 3) {
				this.ShellBrowser = null;
				BrowserHandle = System.IntPtr.Zero;
			}
			// Runs on every teardown, whether or not the browser references were cleared.
			this.Folder.TheShellFolder.UpdateSiblings();

		}

		void IStreamCursor.Flush() {
			this.View.OnRefresh();
		}

		int IStreamCursor.Fetch(
			System.IntPtr psvPrevious, 
			ref Extent pfvSettings, 
			System.IntPtr pshellBrowser, 
			ref NativeRect prcView, 
			ref System.IntPtr phWnd) {

			// Only the size fields of the folder settings are kept.
			CurrentViewState.Width = pfvSettings.Width;
			CurrentViewState.Height = pfvSettings.Height;
			phWnd = IntPtr.Zero;

			this.BrowserHandle = pshellBrowser;
			this.ShellBrowser = Marshal.GetObjectForIUnknown(pshellBrowser) as IFileLink;

			bool prepared = OleHelper.SetControlFlags(this.View, 6);
			// The control is created hidden, so its handle exists for SetParent and styling before
			// Show makes it visible at its final place.
			this.View.Visible = false;
			this.View.CreateControl();

			System.IntPtr hwndParent = System.IntPtr.Zero;
			this.ShellBrowser.GetHandle(out hwndParent);
			// Reparents the view into the browser's window and registers its handle with the
			// folder.
			System.IntPtr hwndPrevParent = NativeMethods.SetParent(this.View.Handle, hwndParent);
			this.Folder.TheShellFolder.Add(this.View.Handle);

			// A refused creation tears down through DestroyViewWindow and returns E_FAIL with
			// phWnd still zero.
			if (this.View.OnCreateView() == false) {

				this.DestroyViewWindow();
				return NativeMethods.E_FAIL;
			}

			phWnd = this.View.Handle;

			int nWidth = prcView.right - prcView.left;
			int nHeight = prcView.bottom - prcView.top;

			int valueStyle = (int) NativeMethods.GetWindowLongPtrSafe(this.View.Handle, GWL_STYLE);
			// Adds WS_CHILD while keeping every other style bit already set.
			valueStyle |= WS_CHILD;
			int prevStyle = NativeMethods.SetWindowLong(this.View.Handle, GWL_STYLE, valueStyle);

			// With SWP_NOSIZE and SWP_NOMOVE, the coordinates and size passed here are ignored;
			// placement is done through Location and Size below.
			bool positioned = NativeMethods.SetWindowPos(
				this.View.Handle, 0, 0, 0, 
				nWidth, nHeight, 
				SWP_NOSIZE | SWP_NOMOVE | SWP_NOZORDER | SWP_NOACTIVATE);

			// For a rectangle of left 10, top 20, right 410 and bottom 320, the view lands at
			// (10,20) with size 400×300.
			this.View.Location = new System.Drawing.Point(
				prcView.left, 
				prcView.top);
			this.View.Size = new System.Drawing.Size(
				prcView.right - prcView.left, 
				prcView.bottom - prcView.top);

			this.View.Show();

			SetDefaultEmptyText(1);

			// The sink exists only if the browser object also implements ICommandContext; the
			// cookie is zeroed before Bind fills it.
			this.EventSink = (object) this.ShellBrowser as ICommandContext;
			if (this.EventSink != null) {
				this.AdviseCookie = 0;
				int hr = this.EventSink.Bind(ref NativeMethods.ViewEventSinkGuid, this, out this.AdviseCookie);
			}

			return 0;
		}

		void IStreamCursor.Begin() {
			this.DestroyViewWindow();
		}
		
		void IStreamCursor.Pull(
			ref Extent pfs) {
			pfs = CurrentViewState;
		}

		int IStreamCursor.Write(
			uint dwReserved, 
			IntPtr lpfnAddPage, 
			int lParam) {
			return NativeMethods.E_NOTIMPL;
		}

		int IStreamCursor.Commit() {
			// Bit 2 is set before saving, so the flag holds even if the save throws.
			m_uViewFlags |= 2;
			System.IO.Stream s = null;
			// Any exception from getting or writing the stream is swallowed, so Commit still
			// returns 0; the finally block closes the stream on both paths.
			try {
				s = this.View.GetViewStateStream(LogicNP.EZNamespaceExtensions.StreamAccessMode.Write);
				if (s != null) {
					this.View.SaveViewState(s);
				}
			}
			catch {
			}
			finally {
				if (s != null)
					s.Close();
			}

			if (m_uViewFlags == 3) {
				this.ShellBrowser = null;
				BrowserHandle = System.IntPtr.Zero;
			}
			return 0;
		}

		void IStreamCursor.Seek(
			System.IntPtr pidlItem, 
			uint uFlags) {
		}

		int IStreamCursor.Query(
			uint uItem, 
			ref System.Guid riid, 
			ref System.IntPtr ppvOut) {
			ppvOut = System.IntPtr.Zero;
			// Only IDataObject requests are served. Any other riid or uItem leaves ppvOut zero and
			// returns E_FAIL.
			if (riid.Equals(NativeMethods.IID_IDataObject)) {
				if (uItem == SVGIO_SELECTION) {
					LogicNP.EZNamespaceExtensions.NSEItem[] items = this.View.GetItems(LogicNP.EZNamespaceExtensions.ShellViewItems.Selected);
					// Each item gets this folder as its parent before the folder builds the data
					// object, and the folder records the object with those items.
					foreach (LogicNP.EZNamespaceExtensions.NSEItem item in items)
						item.parentFolder = this.Folder;
					LogicNP.EZNamespaceExtensions.GetDataObjectEventArgs e = new LogicNP.EZNamespaceExtensions.GetDataObjectEventArgs(this.Folder, items);
					this.Folder.GetDataObject(e);
					this.Folder.SetSelectedDataObject(e.DataObjectStore, items);
					// The pointer handed back is the COM interface for IMonikerBinder on the data
					// object the folder supplied.
					ppvOut = Marshal.GetComInterfaceForObject(e.DataObjectStore, typeof(IMonikerBinder));
				}
				else if (uItem == SVGIO_BACKGROUND) {
					LogicNP.EZNamespaceExtensions.NSEItem[] items = this.View.GetItems(LogicNP.EZNamespaceExtensions.ShellViewItems.All);
					foreach (LogicNP.EZNamespaceExtensions.NSEItem item in items)
						item.parentFolder = this.Folder;
					LogicNP.EZNamespaceExtensions.GetDataObjectEventArgs e = new LogicNP.EZNamespaceExtensions.GetDataObjectEventArgs(this.Folder, items);
					this.Folder.GetDataObject(e);
					this.Folder.SetSelectedDataObject(e.DataObjectStore, items);
					ppvOut = Marshal.GetComInterfaceForObject(e.DataObjectStore, typeof(IMonikerBinder));
				}
			}

			if (ppvOut == IntPtr.Zero)
				return NativeMethods.E_FAIL;

			return 0;
		}

		int IPropertyBag.SetValue(
			IntPtr pidl) {
			return NativeMethods.E_NOTIMPL;
		}

		int IPropertyBag.GetValue(ref IntPtr pidl) {
			return this.Folder.GetCurFolderImpl(ref pidl);
		}

		int IPropertyBag.GetClassId(out Guid guid) {
			return this.Folder.GetClassIDImpl(out guid);
		}

		unsafe int IDisplayManager.GetSize(
			uint* pcItems) {
			return NativeMethods.E_NOTIMPL;
		}

		int IDisplayManager.Resize(
			uint width) {
			return NativeMethods.E_NOTIMPL;
		}

		unsafe int IDisplayManager.Open(
			ref Guid riid, 
			IntPtr* ppv) {
			if (ppv == null)
				return NativeMethods.E_FAIL;

			*ppv = IntPtr.Zero;
			IntPtr pUnknown = Marshal.GetIUnknownForObject(this.Folder);
			IntPtr pInterface = IntPtr.Zero;
			// The pUnknown reference is released on both paths. On success, the caller owns the
			// reference returned by QueryInterface.
			if (Marshal.QueryInterface(pUnknown, ref riid, out pInterface) == 0) {
				Marshal.Release(pUnknown);
				*ppv = pInterface;
				return 0;
			}
			int refCount = Marshal.Release(pUnknown);
			return NativeMethods.E_FAIL;
		}

		int IDisplayManager.SetValue(
			int mode, 
			IntPtr pidl) {
			return NativeMethods.E_NOTIMPL;
		}

		unsafe int IDisplayManager.GetValue(
			uint index, 
			int* pValue) {
			return NativeMethods.E_NOTIMPL;
		}

		unsafe int IDisplayManager.GetItem(
			uint index, 
			ref Guid riid, 
			IntPtr* ppv) {
			return unchecked((int) 0x80070490);
		}

		unsafe int IDisplayManager.GetFlags(
			int* pFlags) {
			return NativeMethods.E_NOTIMPL;
		}

		unsafe int IDisplayManager.GetState(
			int* pState) {
			return NativeMethods.E_NOTIMPL;
		}

		int IDisplayManager.Connect(
			IntPtr pidlFrom, 
			IntPtr pidl) {
			return NativeMethods.E_NOTIMPL;
		}

		int IDisplayManager.Disconnect(
			IntPtr pidl) {
			return NativeMethods.E_NOTIMPL;
		}

		int IDisplayManager.Remove(
			IntPtr pidl) {
			return NativeMethods.E_NOTIMPL;
		}

		int IDisplayManager.Refresh() {
			return NativeMethods.E_NOTIMPL;
		}

		int IDisplayManager.Configure(
			int item, 
			uint flags) {
			return NativeMethods.E_NOTIMPL;
		}

		unsafe int IDisplayManager.Scan(
			uint count, 
			IntPtr* items, 
			IntPtr point, 
			uint flags) {
			return NativeMethods.E_NOTIMPL;
		}

		int IClassLocator.Locate(
			ref Guid guidService, 
			ref Guid riid, 
			ref IntPtr ppvObject) {
			// Serves only the IDisplayManager service, and only when that same interface is
			// requested; every other pair gets E_NOINTERFACE.
			if (guidService.Equals(typeof(IDisplayManager).GUID)) {
				if (riid.Equals(typeof(IDisplayManager).GUID)) {
					ppvObject = Marshal.GetComInterfaceForObject(this, typeof(IDisplayManager));
					return 0;
				}
			}
			return NativeMethods.E_NOINTERFACE;
		}

	}
}

namespace NativeInterop {
	/// <summary>
	/// Holds only constant labels; its constructor does nothing.
	/// </summary>
	internal class BuildInfo {
		internal const string BuildLabel = "Build : 631423";
		internal const string ThreadingModel = "ThreadingModel70";
		internal const string NullLabel = null;

		public BuildInfo() {
		}
	}
}
