/*
 * COM-visible choice for Word's ShowInsertDialog: Hyperlink 0, Picture 1, Text 2.
 */
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Office
{
	[ComVisible(true)]
	[Guid("267894E0-2C50-4f8a-8092-C83F135D4C1E")]
	public enum InsertType
	{
		Hyperlink,
		Picture,
		Text
	}
}
