namespace RallaVik.DMF.Extensibility.Commands
{
	using System.Runtime.InteropServices;
	using System.Windows.Input;

	/// <summary>
	/// Exposed to COM with a fixed GUID, so renaming, reordering or adding members changes the
	/// vtable that COM clients bind to. It extends the WPF ICommand contract rather than replacing
	/// it.
	/// </summary>
	[ComVisible(true)]
	[Guid("355866B3-CD72-4CD0-90A0-8EAC73573D22")]
	public interface IDMFCommand : ICommand
	{
		#region Properties (5) 

		/// <summary>
		/// Gets the unique name for the command.
		/// </summary>
		string Name { get; }

		/// <summary>
		/// Gets the required permission level for this command, i.e. browse, edit, etc.
		/// </summary>
		Types.BasePermissions RequiredPermissions { get; }

		/// <summary>
		/// Gets a value indicating whether the command has been explicitly disabled.
		/// </summary>
		bool ExplicitlyDisabled { get; }

		/// <summary>
		/// Gets the shortcut keys for the command, if any.
		/// </summary>
		InputGestureCollection InputGestures { get; }

		/// <summary>
		/// Gets or sets the text (name) that will appear in the UI.
		/// </summary>
		string Text { get; set; }

		#endregion Properties 
	}
}
