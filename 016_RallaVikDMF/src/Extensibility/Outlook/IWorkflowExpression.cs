/*
 * Declares an interface, hidden from COM, with one settable string property named Keywords.
 */
namespace RallaVik.DMF.Extensibility.Outlook
{
    using System.Runtime.InteropServices;

	[ComVisible(false)]
	[Guid("CAD6B1F7-861C-4F97-9BBA-2CC937F73EB6")]
	public interface IWorkflowExpression
	{
		#region Public Properties

		string Keywords { get; set; }

		#endregion
	}
}
