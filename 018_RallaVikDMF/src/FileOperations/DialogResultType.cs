/*
 * Two outcomes a dialog can end with: confirmed or cancelled.
 */
namespace RallaVik.DMF.FileOperations
{
	public enum DialogResultType
	{
		Ok,
		Cancel
	}
}
