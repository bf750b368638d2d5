using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over a SharePoint list (RallaVik.SharePoint.Types.ImvSpList).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(ImvSpList))]
    public class miveRenList : ProxyObject, ImvSpList
    {
        public miveRenList() : base(new SharePoint.Types.miveRenList())
        { }

        internal SharePoint.Types.ImvSpList Object => Unwrap<SharePoint.Types.ImvSpList>();

        #region ImvSpList Members

        public Guid Id => Object.Id;
        public string Title => Object.Title;
        public string Url => Object.ListUrl;
        public Guid WebId => (Object as SharePoint.Types.miveRenList)?.webID ?? Guid.Empty;

        #endregion
    }
}
