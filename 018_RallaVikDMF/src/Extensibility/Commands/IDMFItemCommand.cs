using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Commands
{
    /// <summary>
    /// A command that acts on items in the file list.
    /// </summary>
    [ComVisible(true)]
    [Guid("BD732F98-2FD2-4B4D-9BE5-A462CB49E204")]
    public interface IDMFItemCommand : IDMFCommand
    {
        /// <summary>
        /// Gets whether the command can act on several selected items.
        /// </summary>
        bool SupportsMultipleSelection { get; }

        /// <summary>
        /// Gets whether the command needs a selected item.
        /// </summary>
        bool RequiresItemSelection { get; }

        /// <summary>
        /// Gets the item types the command supports.
        /// </summary>
        ItemTypes SupportedItemTypes { get; }
    }
}
