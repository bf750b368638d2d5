/*
 * Carries drag-and-drop state to item handlers, and decides on the drag-source side whether a drag
 * goes on, drops or is cancelled. NSEDragEventArgs holds the data object, key state, point and
 * allowed effects, plus a writable Effect that handlers change to report their choice. HWnd stays
 * zero unless the seven-argument constructor supplies a window. DragSourceImpl answers the two
 * IOrderedCollection calls: SetSortKey turns escape and mouse-button state into drop, cancel or
 * continue codes through GetDragAction, and ApplySort returns the default-cursor code when
 * CanAcceptEffect approves the effect.
 */
using System;
using System.Windows.Forms;

namespace LogicNP.EZNamespaceExtensions {
    public class NSEDragEventArgs : EventArgs {
        readonly DragDropEffects allowedEffects;
        readonly NSEDataObject data;
        readonly int keyState;
        /// <summary>
        /// The only field that can change after construction: handlers write it through Effect, and
        /// callers read it back afterwards.
        /// </summary>
        DragDropEffects effect;
        readonly int x;
        readonly int y;
        IntPtr hWnd;

        internal NSEDragEventArgs(NSEDataObject data, int keyState, int x, int y, DragDropEffects allowedEffects, DragDropEffects effect) {
            this.data = data;
            this.keyState = keyState;
            this.x = x;
            this.y = y;
            this.allowedEffects = allowedEffects;
            this.effect = effect;
            hWnd = IntPtr.Zero;
        }
        /// <summary>
        /// Chains to the six-argument constructor, then overwrites the zero window handle that
        /// constructor set.
        /// </summary>
        internal NSEDragEventArgs(NSEDataObject data, int keyState, int x, int y, DragDropEffects allowedEffects, DragDropEffects effect, IntPtr hWnd) : this(data, keyState, x, y, allowedEffects, effect) {
            this.hWnd = hWnd;
        }

        public DragDropEffects AllowedEffect {get { return allowedEffects; }}
        public NSEDataObject Data {get { return data; }}
        public DragDropEffects Effect {
            get { return effect; }
            set {effect = value;}
        }
        public int KeyState {get { return keyState; }}
        public int X {get { return x; }}
        public int Y {get { return y; }}

        public IntPtr HWnd {get {return hWnd;}}
    }

}

namespace NativeInterop {
    class DragSourceImpl : IOrderedCollection {
        private const int MK_LBUTTON = 0x1;
        private const int MK_RBUTTON = 0x2;
        private const int MK_MBUTTON = 0x10;
        private const int DRAGDROP_S_DROP = 0x40100;
        private const int DRAGDROP_S_CANCEL = 0x40101;
        private const int DRAGDROP_S_USEDEFAULTCURSORS = 0x40102;

        internal DragSourceImpl() {
        }

        #region Virtual Methods 

        /// <summary>
        /// Always accepts in this base class; an override that returns false makes ApplySort return
        /// 0 instead of the default-cursor code.
        /// </summary>
        internal virtual bool CanAcceptEffect(DragDropEffects effect) {
            return true;
        }
        #endregion
        #region IOrderedCollection Members

        int IOrderedCollection.ApplySort (int effect)
        {
            if(CanAcceptEffect((DragDropEffects)effect))
                return DRAGDROP_S_USEDEFAULTCURSORS;
            else
                return 0 ;
        }

        /// <summary>
        /// Decide whether the drag goes on, drops or is cancelled
        /// </summary>
        /// <param name="keyState">Current mouse button state</param>
        /// <param name="escapePressed">Whether escape was pressed</param>
        /// <returns></returns>
        internal DragAction GetDragAction(int keyState, bool escapePressed)
        {
            DragAction action = DragAction.Continue;
            // Escape takes precedence over button state, so the result is Cancel even while a
            // button is still held.
            if(escapePressed) action = DragAction.Cancel;
            else if ((keyState & MK_LBUTTON) == 0  && (keyState & MK_RBUTTON) == 0  && (keyState & MK_MBUTTON) == 0)  action = DragAction.Drop;
            return action;
        }

        int IOrderedCollection.SetSortKey (int escapePressed, int keyState)
        {
            switch(GetDragAction(keyState, (escapePressed!=0))) {
                case DragAction.Drop:
                    return DRAGDROP_S_DROP;

                case DragAction.Cancel:
                    return DRAGDROP_S_CANCEL;

                // Continue maps to 0, which lets the drag go on.
                default:
                    return 0;
            }
        }
        #endregion
    }
}
