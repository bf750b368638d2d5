/*
 * Numbers folder themes 0 to 4 in declaration order, with None at 0.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum FolderTheme : int
	{
		None,
		Music, 
		Picture,
		Video,
		Search
	}
}
