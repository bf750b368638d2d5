/*
 * Sets Enabled to 0 and gives the other command states single bits: 1, 2, 4 and 8.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum ExplorerCommandState : int
	{
		Enabled = 0,
		Disabled = 1,
		Hidden = 2,
		CheckBox = 4,
		Checked = 8,
	}
}
