using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over a file's place in SharePoint (RallaVik.DMF.ServiceTypes.miveRenFileLocation).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(ImvSpFileLocation))]
    public class miveRenFileLocation : ProxyObject, ImvSpFileLocation
    {
        public miveRenFileLocation() : base(new ServiceTypes.miveRenFileLocation())
        { }

        internal ServiceTypes.miveRenFileLocation Object => Unwrap<ServiceTypes.miveRenFileLocation>();

        #region ImvSpFileLocation Members

        public string FileName
        {
            get => Object.FileName;
            set => Object.FileName = value;
        }
        public string FullUrl
        {
            get => Object.FullUrl;
            set => Object.FullUrl = value;
        }
        public string ListFullUrl
        {
            get => Object.ListFullUrl;
            set => Object.ListFullUrl = value;
        }
        public string ListName
        {
            get => Object.ListName;
            set => Object.ListName = value;
        }
        public Server Server
        {
            get => WrapObject<Server>(Object.Server);
            set => Object.Server = value?.Object;
        }
        public string Site
        {
            get => Object.Site;
            set => Object.Site = value;
        }

        #endregion
    }
}
