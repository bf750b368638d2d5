// DMF LocalService

using System;
using System.ServiceModel;
using DMFUtilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.SharePoint.WebServices.DMF;
using RallaVik.SharePoint.WebServices.DMF.EDLS;

namespace RallaVik.DMF.LocalService.Service
{
    /// <summary>
    /// WCF keeps one instance for every caller and runs calls concurrently, so the class holds no
    /// per-call state and each operation builds its own client.
    /// </summary>
    [ServiceBehavior(InstanceContextMode=InstanceContextMode.Single, IncludeExceptionDetailInFaults=true, UseSynchronizationContext=false, ConcurrencyMode=ConcurrencyMode.Multiple, Namespace="http://rallavik.com.au/localservices")]

    public class EdlsService : IEdlsService
    {
        /// <summary>
        /// This is the only instance there is, because the constructor is private.
        /// </summary>
        public static EdlsService Current { get; }

        static EdlsService()
        {
            Current = new EdlsService();
        }
        private EdlsService()
        {
        }
        #region IEdlsService Members
        /// <summary>
        /// Each operation creates a fresh EDLS client for the server part of url, as returned by
        /// GetPathAuthority, and then forwards the call. Errors from the client reach the WCF
        /// caller, with their details included in faults.
        /// </summary>
        public PrincipalPermissionCollection GetFileOrFolderPermissions(string url)
        {
            return new RallaVik.SharePoint.WebServices.DMF.EdlsService(url.GetPathAuthority()).GetFileOrFolderPermissions(url);
        }
        public ServerStatusInfo GetStatus(string url)
        {
            // Only the authority of url is used here, because the remote status call takes no
            // path.
            return new RallaVik.SharePoint.WebServices.DMF.EdlsService(url.GetPathAuthority()).GetStatus();
        }
        /// <summary>
        /// Here url only selects the server; the permissions are passed to the client without it.
        /// </summary>
        public void SetFilePermissions(string url, PrincipalPermissionCollection permissions)
        {
            new RallaVik.SharePoint.WebServices.DMF.EdlsService(url.GetPathAuthority()).SetFilePermissions(permissions);
        }
        public void SetFilePermissionsInheritance(string url, bool inherit)
        {
            new RallaVik.SharePoint.WebServices.DMF.EdlsService(url.GetPathAuthority()).SetFilePermissionsInheritance(url, inherit);
        }
        public void SetFolderPermissions(string url, PrincipalPermissionCollection permissions)
        {
            new RallaVik.SharePoint.WebServices.DMF.EdlsService(url.GetPathAuthority()).SetFolderPermissions(permissions);
        }
        public void SetFolderPermissionsInheritance(string url, bool inherit)
        {
            new RallaVik.SharePoint.WebServices.DMF.EdlsService(url.GetPathAuthority()).SetFolderPermissionsInheritance(url, inherit);
        }
        /// <summary>
        /// Reports ready without contacting any server.
        /// </summary>
        public bool CheckReady()
        {
            return true;
        }
        #endregion
    }
}
