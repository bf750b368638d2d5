using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over the kind of a server (RallaVik.DMF.ServiceTypes.ServerType).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(IServerType))]
    public class ServerType : ProxyObject, IServerType
    {
        public ServerType() : base(ServiceTypes.ServerType.DefaultType())
        { }

        internal ServiceTypes.ServerType Object => Unwrap<ServiceTypes.ServerType>();

        #region IServerType Members

        public bool canSearch => Object.canSearch;
        public string defaultServicePath => Object.defaultServicePath;
        public int Id => Object.Id;
        public bool IsFoundation2010 => Object.IsFoundation2010;
        public bool IsLite => Object.IsLite;
        public bool IsMoss => Object.IsMoss;
        public bool IsServer2010 => Object.IsServer2010;
        public string Title => Object.Title;

        #endregion
    }
}
