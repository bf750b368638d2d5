/*
 * Exposes a WPF TreeView together with its selected item, which may be null.
 */
using System.Runtime.InteropServices;
using System.Windows.Controls;

namespace RallaVik.DMF.Extensibility
{
	[ComImport]
	[Guid("D815D989-1FDA-48B3-9DF6-BFCFB1EE71C9")]
	public interface IDMFTreeView
	{
		IDMFTreeViewItem? SelectedItem { get; }

		TreeView TreeView { get; }
	}
}
