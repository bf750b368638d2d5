/*
 * Builds a fresh NSEDataObject for a folder and its child items, recording both, and turns a null
 * child array into an empty one so it reaches Children and the data object as an empty array.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;

namespace LogicNP.EZNamespaceExtensions {
	public class GetDataObjectEventArgs : EventArgs {
        internal NSEItem[] ChildItems;
        internal NSEDataObject DataObjectStore;

        public GetDataObjectEventArgs(NSEFolder parent, NSEItem[] children) {
            this.ChildItems = children;
            if (this.ChildItems == null)
                this.ChildItems = new NSEItem[0];

            this.DataObjectStore = new NSEDataObject();
            this.DataObjectStore.children = this.ChildItems;
            this.DataObjectStore.parent = parent;
        }
        
        public NSEDataObject DataObject { get { return this.DataObjectStore; } }
        public NSEItem[] Children { get { return this.ChildItems; } }
	}
}
