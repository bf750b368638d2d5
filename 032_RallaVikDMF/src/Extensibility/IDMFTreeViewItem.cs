/*
 * Describes one tree node by its item kind, display name and path.
 */
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
	[ComImport]
	[Guid("71ACFB98-1DAF-4E46-8F62-90630FE7BBAE")]
	public interface IDMFTreeViewItem
	{
		TreeItemTypes BaseItemType { get; }

		string Name { get; }

		string Path { get; }
	}
}
