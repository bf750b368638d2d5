/*
 * Names two scopes: LocalMachine is 0 and CurrentUser is 1.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum NSEVisibility
	{
		LocalMachine,
		CurrentUser
	}
}
