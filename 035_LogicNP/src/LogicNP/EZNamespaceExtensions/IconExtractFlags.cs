/*
 * Holds two icon extraction bits: OpenIcon is 1 and ForShell is 2.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum IconExtractFlags : int
	{
		ForShell = 0x00000002,
		OpenIcon = 0x00000001,
	}
}
