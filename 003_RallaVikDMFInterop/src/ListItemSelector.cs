using RallaVik.DMF.Extensibility;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
using System;
using System.Collections.Generic;
using System.Windows;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Wraps a ListItemSelectionDialog as its proxied object. Members use null-conditional access
    /// and return null instead of throwing when nothing is wrapped.
    /// </summary>
    public sealed class ListItemSelector : ProxyObject, IDisposable
    {
        private ListItemSelectionDialog Dialog
        {
            get { return Unwrap<ListItemSelectionDialog>(); }
        }

        /// <summary>
        /// Meaningful after ShowDialog, since it reads the wrapped dialog's selection.
        /// </summary>
        public IList<IDMFFileListItem> SelectedItems
        {
            get { return Dialog?.SelectedItems; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ListItemSelector"/> class.
        /// </summary>
        /// <param name="listUrl">The list URL. May be left as <see cref="String.Empty"/> if the view URL is specified.</param>
        /// <param name="viewTitle">The view title.</param>
        /// <param name="allowMultipleSelection">if set to <c>true</c> the dialog will allow multiple items to be selected.</param>
        public ListItemSelector(string listUrl, string viewTitle, bool allowMultipleSelection) : base(new ListItemSelectionDialog(listUrl, viewTitle, allowMultipleSelection)) { }

        public bool? ShowDialog()
        {
            return Dialog?.ShowDialog();
        }

        public void Dispose()
        {
            // Disposal goes straight to the wrapped dialog.
            Dialog?.Dispose();
        }
    }
}
