using System.Linq;
using System.Windows.Controls;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// Placing plug-in item commands in the file list's context menu.
    /// </summary>
    public static class FileListMenuExtensions
    {
        /// <summary>
        /// Removes the entries (also in sub-menus) whose command is a T, e.g. the plug-in commands
        /// added when the menu was last opened.
        /// </summary>
        public static void RemoveExternalCommands<T>(this ItemCollection items)
        {
            foreach (MenuItem item in items.OfType<MenuItem>().ToList())
            {
                if (item.Command is T)
                {
                    items.Remove(item);
                }
                else
                {
                    item.Items.RemoveExternalCommands<T>();
                }
            }
        }

        /// <summary>
        /// The entries of the sub-menu with this header (searched at every level); the items
        /// themselves when there is none.
        /// </summary>
        public static ItemCollection FindSubMenuItems(this ItemCollection items, string header)
        {
            foreach (MenuItem item in items.OfType<MenuItem>())
            {
                if (item.Header?.ToString() == header)
                {
                    return item.Items;
                }

                ItemCollection found = item.Items.FindSubMenuItems(header);
                if (found != item.Items)
                {
                    return found;
                }
            }

            return items;
        }

        /// <summary>
        /// Inserts the entry before (or, with InsertPosition.After, after) the entry whose header is
        /// the definition's InsertBefore, else InsertAt; at the end when there is no such entry.
        /// </summary>
        public static void InsertNewItemCommandMenuItem(this ItemCollection items, IExternalItemCommandDefinition definition, MenuItem menuItem)
        {
            string anchor = !string.IsNullOrEmpty(definition.InsertBefore) ? definition.InsertBefore : definition.InsertAt;
            MenuItem anchorItem = string.IsNullOrEmpty(anchor)
                ? null
                : items.OfType<MenuItem>().LastOrDefault(i => i.Header?.ToString() == anchor);
            if (anchorItem == null)
            {
                items.Add(menuItem);
                return;
            }

            int index = items.IndexOf(anchorItem);
            items.Insert(definition.InsertPosition == InsertPosition.After ? index + 1 : index, menuItem);
        }
    }
}
