using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Commands
{
    /// <summary>
    /// A command that acts on tree view items.
    /// </summary>
    [ComVisible(true)]
    [Guid("A5BD3B45-2199-4331-A707-7952A8FBD8B5")]
    public interface IDMFTreeCommand : IDMFCommand
    {
        /// <summary>
        /// Gets the tree modes the command is available in.
        /// </summary>
        TreeModes AvailableInModes { get; }

        /// <summary>
        /// Gets the tree item types the command supports.
        /// </summary>
        TreeItemTypes SupportedItemTypes { get; }
    }
}
