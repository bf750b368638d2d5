/*
 * Gives two command options distinct single-bit values, 2 and 4.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum ExplorerCommandFlags : int
	{
		HasSplitButton = 2,
		HideLabel = 4,
	}
}
