using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over one version of a file (RallaVik.SharePoint.Types.miveRenFileVersion).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(ImvSpFileVersion))]
    public class miveRenFileVersion : ProxyObject, ImvSpFileVersion
    {
        public miveRenFileVersion() : base(null)
        { }

        internal SharePoint.Types.miveRenFileVersion Object => Unwrap<SharePoint.Types.miveRenFileVersion>();

        #region ImvSpFileVersion Members

        public string Comments
        {
            get => Object.Comments;
            set => Object.Comments = value;
        }
        public DateTime Created
        {
            get => Object.Created;
            set => Object.Created = value;
        }
        public string CreatedBy
        {
            get => Object.CreatedBy;
            set => Object.CreatedBy = value;
        }
        public bool IsLatestVersion => Object.IsLatestVersion;
        public string Number
        {
            get => Object.Number;
            set => Object.Number = value;
        }
        public int Size
        {
            get => Object.Size;
            set => Object.Size = value;
        }
        public Uri Uri
        {
            get => Object.Uri;
            set => Object.Uri = value;
        }

        #endregion
    }
}
