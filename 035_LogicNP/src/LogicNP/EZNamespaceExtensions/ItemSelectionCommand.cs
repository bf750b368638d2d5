/*
 * Sets Deselect to 0 and EnsureVisible to 8; Rename's 3 is bit 1 plus bit 2.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum ItemSelectionCommand : int
	{
		Select = 0x00000001,
		Deselect = 0x00000000,
		EnsureVisible = 0x00000008,
		Rename = 0x00000003,
	}
}
