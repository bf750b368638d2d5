/*
 * Names five dialog kinds, numbered 0 to 4 in declaration order, and hides them from COM.
 */
using System.Runtime.InteropServices;

namespace LogicNP.EZNamespaceExtensions
{
	[ComVisible(false)]
	public enum CommonDialogType : int
	{
		OpenDialog,
		SaveDialog,
		Unknown,
		NotACommonDialog,
		UnknownCommonDialog
	}
}
