namespace RallaVik.DMF.Extensibility.Commands
{
	using System.Collections.Generic;
	using System.Runtime.InteropServices;
	using System.Windows.Controls;
	using System.Windows.Input;

	/// <summary>
	/// The Insert* properties position the command relative to other commands by name, so those
	/// names must match IDMFCommand.Name values. The handlers are WPF routed-event delegates, and
	/// Children allows nested definitions.
	/// </summary>
	[ComVisible(true)]
	[Guid("DE853B0A-DD0B-448C-B699-F94BC10D6996")]
	public interface IExternalTreeCommandDefinition
	{
		#region Properties (9) 

		/// <summary>
		/// Gets optional non-default children definitions for this command.
		/// </summary>
		IEnumerable<IExternalTreeCommandDefinition> Children { get; }

		/// <summary>
		/// Gets an external tree command.
		/// </summary>
		IExternalTreeCommand Command { get; }

		/// <summary>
		/// Gets an event handler to be called when the command is executed.
		/// </summary>
		ExecutedRoutedEventHandler CommandExecuted { get; }

		/// <summary>
		/// Gets an event handler to be called when the command is dynamically enabled/disabled.
		/// </summary>
		CanExecuteRoutedEventHandler CommandCanExecute { get; }

		/// <summary>
		/// Gets the optional image to display for this command.
		/// </summary>
		Image Icon { get; }

		/// <summary>
		/// Gets the optional name of the command before which this command should
		/// be inserted.
		/// </summary>
		string InsertBefore { get; }

		/// <summary>
		/// Gets a parent for these tree command definitions that do not have a
		/// remote parent such as favorites or send to.
		/// </summary>
		string InsertParent { get; }

		/// <summary>
		/// Gets the optional name of the command under which (relative position)
		/// to insert this command.
		/// </summary>
		string InsertAt { get; }

		/// <summary>
		/// Gets the optional relative position (beginning, end, after) relative
		/// to the insertLocation name property where this command should be inserted.
		/// </summary>
		InsertPosition InsertPosition { get; }

		#endregion Properties 
	}
}
