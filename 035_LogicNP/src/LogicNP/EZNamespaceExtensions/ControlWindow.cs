/*
 * Numbers window parts with explicit values that skip numbers: 1, 2, 3, 6 and 8.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum ControlWindow : int
	{
		StatusBar = 1,
		ToolBar = 2,
		Tree = 3,
		InternetBar = 6,
		ProgressBar = 8,
	}
}
