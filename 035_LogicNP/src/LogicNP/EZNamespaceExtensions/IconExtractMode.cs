/*
 * Numbers icon source modes 0 to 5 in declaration order, starting with None.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum IconExtractMode
	{
		None,
		IconFileAndIndex,
		Icons,
		SystemImageListIndexSpecified,
		SystemImageListIndexFromPath,
		FromManagedResource
	}
}
