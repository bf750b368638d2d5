using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over a SharePoint list item (RallaVik.SharePoint.Types.miveRenListItem).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(ImvSpListItem))]
    public class miveRenListItem : ProxyObject, ImvSpListItem
    {
        public miveRenListItem() : base(new SharePoint.Types.miveRenListItem())
        { }

        internal SharePoint.Types.miveRenListItem Object => Unwrap<SharePoint.Types.miveRenListItem>();

        #region ImvSpListItem Members

        public string ContentType => Object.ContentType;
        public string ContentTypeId => Object.ContentTypeId;
        public int Id => int.Parse(Object.Id);

        #endregion
    }
}
