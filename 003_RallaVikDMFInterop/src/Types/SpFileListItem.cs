using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over a SharePoint item of the file list, with its path and unique id.
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(ISpFileListItem))]
    public class SpFileListItem : FileListItem, ISpFileListItem
    {
        #region ISpFileListItem Members

        public string Path => Object.FullFilePath;
        public Guid Id => Guid.TryParse(Object.UniqueID, out var id) ? id : Guid.Empty;

        #endregion
    }
}
