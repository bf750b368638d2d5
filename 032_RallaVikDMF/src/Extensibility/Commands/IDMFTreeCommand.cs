namespace RallaVik.DMF.Extensibility.Commands
{
	using System.Runtime.InteropServices;

	/// <summary>
	/// Inherits every IDMFCommand member. AvailableInModes and SupportedItemTypes narrow where the
	/// command is offered in the tree, but they do not replace CanExecute.
	/// </summary>
	[ComVisible(true)]
	[Guid("A5BD3B45-2199-4331-A707-7952A8FBD8B5")]
	public interface IDMFTreeCommand : IDMFCommand
	{
		#region Properties (2) 

		/// <summary>
		/// Gets the modes in which this command makes sense, e.g. view-only.
		/// </summary>
		TreeModes AvailableInModes { get; }

		/// <summary>
		/// Gets the locations in the tree where this command makes sense, e.g. the Site
		/// node only.
		/// </summary>
		TreeItemTypes SupportedItemTypes { get; }

		#endregion Properties 
	}
}
