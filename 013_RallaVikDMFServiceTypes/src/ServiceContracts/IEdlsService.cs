/*
 * Declares a WCF contract for reading and setting permissions on a file or folder URL, plus server
 * status and a readiness check, using PrincipalPermissionCollection and ServerStatusInfo.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using RallaVik.SharePoint.WebServices.DMF.EDLS;
    using System.ServiceModel;

    [ServiceContract(Namespace = "http://rallavik.com.au/localservices")]
    public interface IEdlsService
    {
        #region Methods
        [OperationContract]
        PrincipalPermissionCollection GetFileOrFolderPermissions(string url);

        [OperationContract]
        ServerStatusInfo GetStatus(string url);

        /// <summary>
        /// File and folder setters are separate operations with identical signatures; inheritance
        /// is switched by its own bool operation rather than through the collection.
        /// </summary>
        [OperationContract]
        void SetFilePermissions(string url, PrincipalPermissionCollection permissions);

        [OperationContract]
        void SetFilePermissionsInheritance(string url, bool inherit);

        [OperationContract]
        void SetFolderPermissions(string url, PrincipalPermissionCollection permissions);

        [OperationContract]
        void SetFolderPermissionsInheritance(string url, bool inherit);

        [OperationContract]
        bool CheckReady();
        #endregion Methods
    }
}
