/*
 * Gives overlay kinds explicit values; Shared and Shortcut sit near 0x0fffffff, and SlowFile is
 * negative.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum OverlayIconType : int
	{
		None = 0,
		Custom = 1,
		Shared = 0x0fffffff,
		Shortcut = 0x0ffffffe,
		SlowFile = -3,
	}
}
