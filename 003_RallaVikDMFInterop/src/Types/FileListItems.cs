using System.Collections.Generic;
using System.Runtime.InteropServices;
using RallaVik.DMF.WPFExtensions;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// The items a custom command runs on, with the properties of the list they are in (empty when no list is loaded).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(IFileListItems))]
    public class FileListItems : IFileListItems
    {
        internal FileListItems(List<SpFileListItem> items, FileList fileList)
        {
            Items = items;
            Properties = fileList.GetCustomCommandProperties();
        }

        #region IFileListItems Members

        public List<SpFileListItem> Items { get; }
        public Dictionary<string, string> Properties { get; }

        #endregion
    }
}
