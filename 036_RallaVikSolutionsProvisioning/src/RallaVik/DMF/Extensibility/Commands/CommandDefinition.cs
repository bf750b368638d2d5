/*
 * Declares COM-visible command contracts: a base command that extends WPF's ICommand with name,
 * text, permissions, a disable flag and gestures, plus a tree variant.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Input;

namespace RallaVik.DMF.Extensibility.Commands
{
    [ComVisible(true), Guid("355866B3-CD72-4CD0-90A0-8EAC73573D22")]
    public interface IDMFCommand : System.Windows.Input.ICommand
    {
        string Name { get; }
        string Text { get; set; }
        RallaVik.DMF.Extensibility.BasePermissions RequiredPermissions { get; }
        bool ExplicitlyDisabled { get; }

        System.Windows.Input.InputGestureCollection InputGestures { get; }        
    }

    [ComVisible(true), Guid("A5BD3B45-2199-4331-A707-7952A8FBD8B5")]
    public interface IDMFTreeCommand : IDMFCommand, System.Windows.Input.ICommand
    {
        /// <summary>
        /// Both properties are flag enums, so one command can cover several modes or item types at
        /// once.
        /// </summary>
        RallaVik.DMF.Extensibility.TreeModes AvailableInModes { get; }
        RallaVik.DMF.Extensibility.TreeItemTypes SupportedItemTypes { get; }
    }
}
