using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over one file property (RallaVik.SharePoint.Types.miveRenFileProperty).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(ImvSpFileProperty))]
    public class miveRenFileProperty : ProxyObject, ImvSpFileProperty
    {
        public miveRenFileProperty() : base(new SharePoint.Types.miveRenFileProperty())
        { }

        internal SharePoint.Types.miveRenFileProperty Object => Unwrap<SharePoint.Types.miveRenFileProperty>();

        #region ImvSpFileProperty Members

        public string Name
        {
            get => Object.Name;
            set => Object.Name = value;
        }
        public string Type
        {
            get => Object.Type;
            set => Object.Type = value;
        }
        public string Value
        {
            get => Object.Value;
            set => Object.Value = value;
        }

        #endregion
    }
}
