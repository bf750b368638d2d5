/*
 * Numbers twelve shell commands 0 to 11, with Open first and Default last.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum ShellCommand : int
	{
		Open = 0,
		Explore,
		Properties,
		Cut, 
		Copy,
		Paste, 
		Delete,
		Link,
		Find,
		Print,
		Rename,
		Default
	}
}
