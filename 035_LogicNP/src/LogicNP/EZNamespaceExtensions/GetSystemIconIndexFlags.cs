/*
 * Gives None and LargeIcon the same value, 0, so a value of 0 reads as either name.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum GetSystemIconIndexFlags
	{
		None = 0,
		OpenIcon = 2,
		LargeIcon = 0,
		SmallIcon = 1,
	}
}
