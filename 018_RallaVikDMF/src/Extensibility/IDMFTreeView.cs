using System;
using System.Runtime.InteropServices;
using System.Windows.Controls;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Client implemented interface for providing tree view.
    /// </summary>
    [ComVisible(true)]
    [Guid("D815D989-1FDA-48B3-9DF6-BFCFB1EE71C9")]
    public interface IDMFTreeView
    {
        /// <summary>
        /// IsFromDialog
        /// </summary>
        bool IsFromDialog { get; }

        /// <summary>
        /// Gets the current tree mode.
        /// </summary>
        TreeModes Mode { get; }

        /// <summary>
        /// Refreshes the selected item.
        /// </summary>
        void RefreshSelectedItem();

        /// <summary>
        /// Gets the currently selected item in the tree.
        /// </summary>
        IDMFTreeViewItem SelectedItem { get; }

        /// <summary>
        /// Gets the actual WPF TreeView control.
        /// </summary>
        TreeView TreeView { get; }

        /// <summary>
        /// Sets the mode of the tree.
        /// </summary>
        /// <param name="mode">Mode to set.</param>
        /// <param name="navigateLocation">The location you want to navigate to.</param>
        void SetMode(TreeModes mode, string navigateLocation ="");
    }
}
