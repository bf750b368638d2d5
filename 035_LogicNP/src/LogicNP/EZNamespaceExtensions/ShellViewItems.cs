/*
 * Gives the two item scopes single bits: Selected is 1 and All is 2.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum ShellViewItems : int
	{
		Selected = 0x00000001,
		All = 0x00000002,
	}
}
