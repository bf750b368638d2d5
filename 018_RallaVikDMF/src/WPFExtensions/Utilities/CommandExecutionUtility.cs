using System;
using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.Types;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    public static class CommandExecutionUtility
    {
        /// <summary>
        /// Whether the items sit in more than one folder (their container paths differ, ignoring case
        /// and a trailing "/").
        /// </summary>
        public static bool AreFileListItemsSelectedFromDifferentFolders(IEnumerable<FileListItem> items) =>
            items != null && items
                .Select(i => (i.ContainerPath ?? string.Empty).TrimEnd('/'))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .Skip(1)
                .Any();
    }
}
