using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;


namespace RallaVik.DMF.Extensibility.Commands
{
    /// <summary>
    /// Used by the installer utility and final product consumption.
    /// </summary>
    [ComVisible(true)]
    [Guid("DE853B0A-DD0B-448C-B699-F94BC10D6996")]
    public interface IExternalTreeCommandDefinition
    {
        /// <summary>
        /// Gets or sets the command to initialize.
        /// </summary>
        IExternalTreeCommand Command { get; }
        /// <summary>
        /// Points to the executed event handler.
        /// </summary>
        ExecutedRoutedEventHandler CommandExecuted { get; }
        /// <summary>
        /// Points to the canexecute event handler.
        /// </summary>
        CanExecuteRoutedEventHandler CommandCanExecute { get; }
        /// <summary>
        /// Gets the command name this command will occur before on a toolbar.
        /// </summary>
        string InsertBefore { get; }
        /// <summary>
        /// Get the command name this command will follow on a toolbar.
        /// </summary>
        string InsertAt { get; }
        /// <summary>
        /// Get whether to insert before or after the InsertAt command.
        /// </summary>
        InsertPosition InsertPosition { get; }

        /// <summary>
        /// Gets the icon for this command to use.
        /// </summary>
        Image Icon { get; }
        /// <summary>
        /// Gets the list of child commands.
        /// </summary>
        IEnumerable<IExternalTreeCommandDefinition> Children { get; }
        /// <summary>
        /// Get the command name this command will be placed under.
        /// </summary>
        string InsertParent { get; }
    }

}
