/*
 * Numbers column alignments in declaration order: Left is 0, Right is 1 and Center is 2.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum ShellColumnFormat : int
	{
		Left = 0, 
		Right,
		Center,
	}
}
