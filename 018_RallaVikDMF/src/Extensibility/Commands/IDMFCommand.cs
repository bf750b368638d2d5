using System.Runtime.InteropServices;
using System.Windows.Input;

namespace RallaVik.DMF.Extensibility.Commands
{
    /// <summary>
    /// Base definition for all DMF commands.
    /// </summary>
    [ComVisible(true)]
    [Guid("355866B3-CD72-4CD0-90A0-8EAC73573D22")]
    public interface IDMFCommand : ICommand
    {
        /// <summary>
        /// Gets the name of the command.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Gets or sets the command text.
        /// </summary>
        string Text { get; set; }

        /// <summary>
        /// Gets the permissions needed to use the command.
        /// </summary>
        BasePermissions RequiredPermissions { get; }

        /// <summary>
        /// True if the command is explicitly disabled, false if it's update-able.
        /// </summary>
        bool ExplicitlyDisabled { get; }

        /// <summary>
        /// Gets input gestures for this command.
        /// </summary>
        InputGestureCollection InputGestures { get; }
    }
}
