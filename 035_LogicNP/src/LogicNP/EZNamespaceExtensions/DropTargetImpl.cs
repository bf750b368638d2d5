/*
 * Receives native drop-target callbacks for one NSEItem and forwards them as NSEDragEventArgs to
 * that item's DragEnter, DragOver, DragLeave and DragDrop. DragEnterImpl wraps the incoming COM
 * data object and keeps it in data for the DragOverImpl calls that follow, while DropImpl wraps
 * the object passed to it separately. Each callback passes the top-level window under the point as
 * HWnd and writes the handler's chosen Effect back through pdwEffect. lastEffect carries the
 * previous choice into the next event's starting Effect and is reset to None after a drop.
 */
using System;
using System.Runtime.InteropServices;
using NativeInterop;
using System.Windows.Forms;

namespace LogicNP.EZNamespaceExtensions {

    public class DropTargetImpl : IViewRenderer {
        private const int S_OK = 0;
        private const int S_FALSE = 1;
        private const int MK_LBUTTON = 0x1;
        private const int MK_RBUTTON = 0x2;
        private const int MK_MBUTTON = 0x10;

        /// <summary>
        /// Starts with no data object, no remembered effect and no window; DropImpl uses the zero
        /// window to tell that it must look one up itself.
        /// </summary>
        protected internal DropTargetImpl(NSEItem item) {
            this.TargetItem = item;
            lastEffect = DragDropEffects.None;
            data = null;
            autoScrollPt = IntPtr.Zero;
        }

        internal NSEItem TargetItem;
        DragDropEffects lastEffect;
        NSEDataObject data;
        /// <summary>
        /// Mouse-button bits saved by the last enter or over call; DropImpl ORs them into its own
        /// key state so the drop handler still sees the buttons held during the drag.
        /// </summary>
        int keyState;
        IntPtr autoScrollPt;

        public virtual unsafe int DragEnterImpl(IntPtr data, uint grfKeyState, IntPtr ptp, uint* pdwEffect) {
            POINTL* ptl = (POINTL*)ptp;

            autoScrollPt = NativeMethods  .WindowFromPoint(*ptl);
            autoScrollPt = DialogWatcher  .GetTopLevelWindow(autoScrollPt);
            string path = NativeMethods  .GetWindowPath(autoScrollPt);

            // Keeps only the left, middle and right button bits; for example 0x9 becomes 0x1.
            keyState = (int)grfKeyState & (MK_LBUTTON | MK_MBUTTON | MK_RBUTTON);

            // Marshal dataobject
            object dataObject = Marshal.GetObjectForIUnknown(data);

			// A managed NSEDataObject is used as it is and the other two kinds are wrapped; any
			// other object makes the call return S_FALSE without raising DragEnter.
			if (dataObject is NSEDataObject)
				this.data = dataObject as NSEDataObject;
			else if (dataObject is IMonikerBinder )
				this.data = new NSEDataObject(dataObject as IMonikerBinder );
			else if (dataObject is IDataObject )
				this.data = new NSEDataObject(dataObject as IDataObject );
			else
				return S_FALSE;

            // The event gets the full grfKeyState rather than the masked copy, and lastEffect as
            // its starting Effect.
            NSEDragEventArgs args = new NSEDragEventArgs(this.data, (int)grfKeyState, ptl->x, ptl->y, (DragDropEffects)(int)*pdwEffect, lastEffect, autoScrollPt);
            TargetItem.DragEnter(args);

            *pdwEffect = (uint)args.Effect;
            lastEffect = args.Effect;

            return S_OK;
        }

        public virtual unsafe int DragOverImpl(uint grfKeyState, IntPtr ptp, uint* pdwEffect) {
            POINTL* ptl = (POINTL*)ptp;
            autoScrollPt = NativeMethods  .WindowFromPoint(*ptl);
            autoScrollPt = DialogWatcher  .GetTopLevelWindow(autoScrollPt);
            string path = NativeMethods  .GetWindowPath(autoScrollPt);

            keyState = (int)grfKeyState & (MK_LBUTTON | MK_MBUTTON | MK_RBUTTON);

            // Reuses the data object stored by DragEnterImpl, because this callback receives none.
            NSEDragEventArgs args = new NSEDragEventArgs(data, (int)grfKeyState, ptl->x, ptl->y, (DragDropEffects)(int)*pdwEffect, lastEffect, autoScrollPt);
            TargetItem.DragOver(args);

            *pdwEffect = (uint)args.Effect;
            lastEffect = args.Effect;

            return S_OK;
        }

        /// <summary>
        /// Resume is routed to the leave handling.
        /// </summary>
        int IViewRenderer .Resume() {
            return DragLeaveImpl();
        }
        public virtual int DragLeaveImpl() {
            // Raises DragLeave first, then releases the COM object wrapped inside the stored data
            // object, if there is one.
            TargetItem.DragLeave(EventArgs.Empty);
            if (data != null)
                if (data.innerData != null)
                    Marshal.ReleaseComObject(data.innerData);
            return 0;
        }

        public virtual unsafe int DropImpl(IntPtr data, uint grfKeyState, IntPtr ptp, uint* pdwEffect) {
            POINTL* ptl = (POINTL*)ptp;
            // Releases the object kept since DragEnterImpl before the drop, because the drop works
            // on the object passed to this call instead.
            if (this.data != null) {
                if (this.data.innerData != null) {
                    Marshal.ReleaseComObject(this.data.innerData);
                    this.data = null;
                }
            }
            
            NSEDataObject dataObject=null;
            object dataObj = Marshal.GetObjectForIUnknown(data);

			if (dataObj is NSEDataObject)
				dataObject = dataObj as NSEDataObject;
			else if (dataObj is IMonikerBinder )
				dataObject = new NSEDataObject(dataObj as IMonikerBinder );
			else if (dataObj is IDataObject )
				dataObject = new NSEDataObject(dataObj as IDataObject );
			else
				return S_FALSE;


            // Looks up the window only when no enter or over call has already set one.
            if (autoScrollPt == IntPtr.Zero) {
                autoScrollPt = NativeMethods  .WindowFromPoint(*ptl);
                autoScrollPt = DialogWatcher  .GetTopLevelWindow(autoScrollPt);
            }
            
            string path = NativeMethods  .GetWindowPath(autoScrollPt);

            // Combines the native key state with the buttons saved during the drag; for example
            // 0x0 at drop with saved 0x1 gives 0x1.
            NSEDragEventArgs args = new NSEDragEventArgs(dataObject, (int)grfKeyState | keyState, ptl->x, ptl->y, (DragDropEffects)(int)*pdwEffect, lastEffect, autoScrollPt);
            TargetItem.DragDrop(args);

            *pdwEffect = (uint)args.Effect;
            // Clears the remembered effect and the data, so the next drag starts with None and no
            // stored object.
            lastEffect = DragDropEffects.None;
            this.data = null;

            if (!(dataObj is IDataObject))
                Marshal.ReleaseComObject(dataObj);

            // A managed NSEDataObject frees its own resources once the drop handler has run.
            if (dataObj is NSEDataObject)
                dataObject.ReleaseResources();

            return S_OK;
        }
    }
}
