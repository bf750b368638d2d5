/*
 * Sets Normal to 0 and gives the other button styles distinct single bits.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum ShellToolbarButtonType : int
	{
		Normal = 0x00000000,
		Separator = 0x00000001,
		DropDown = 0x00000080,
		SplitDropDown = 0x00000008,
		ToggleButton = 0x00000002
	}
}
