using System.Runtime.InteropServices;
using System.Windows.Controls;
using System.Windows.Input;

namespace RallaVik.DMF.Extensibility.Commands
{
    /// <summary>
    /// A command shown in the backstage view.
    /// </summary>
    [ComVisible(true)]
    [Guid("A2053D23-EB29-47A2-9E55-81F16640682F")]
    public interface IBackstageCommand : ICommand
    {
        /// <summary>
        /// Gets the name of the command.
        /// </summary>
        string Name { get; }
        /// <summary>
        /// Points to the executed event handler.
        /// </summary>
        ExecutedRoutedEventHandler CommandExecuted { get; }
        /// <summary>
        /// Points to the canexecute event handler.
        /// </summary>
        CanExecuteRoutedEventHandler CommandCanExecute { get; }
        /// <summary>
        /// Gets the button text.
        /// </summary>
        string ButtonText { get; }
        /// <summary>
        /// Gets the button icon.
        /// </summary>
        Image ButtonIcon { get; }
        /// <summary>
        /// Gets the title.
        /// </summary>
        string Title { get; }
        /// <summary>
        /// Gets the description.
        /// </summary>
        string Description { get; }
        /// <summary>
        /// Get the command name this command will be placed next to.
        /// </summary>
        string InsertAt { get; }
        /// <summary>
        /// Get whether to insert before or after the InsertAt command.
        /// </summary>
        InsertPosition InsertPosition { get; }
    }
}
