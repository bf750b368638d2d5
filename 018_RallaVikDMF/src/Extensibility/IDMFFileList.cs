using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Represents the entire file list.
    /// </summary>
    [ComVisible(true)]
    [Guid("E65B33D7-8102-4D64-991A-25920FA002D9")]
    public interface IDMFFileList
    {
        /// <summary>
        /// Gets the list of items in the document set.
        /// </summary>
        IDMFFileListItemCollection Items { get; }

        /// <summary>
        /// Gets the selected items in the list.
        /// </summary>
        System.Collections.Generic.IEnumerable<IDMFFileListItem> SelectedItems { get; }

        /// <summary>
        /// Gets or sets a value indicating whether to disable open command.
        /// </summary>
        bool DisableOpen { get; set; }


        /// <summary>
        /// Refreshes all attachment data.
        /// </summary>
        void RefreshFiles();
    }
}
