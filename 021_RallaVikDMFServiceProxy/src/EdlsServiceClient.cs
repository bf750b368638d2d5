using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.SharePoint.WebServices.DMF.EDLS;

namespace RallaVik.DMF.ServiceProxy
{
    public class EdlsServiceClient
    {
        public const string Caption = "Enhanced Document Level Security";
        public const string Version = "4.0.1";

        /// <summary>
        /// This is the version required by the service.
        /// This version should be identical to the above version, but may differ if the server has its own custom changes.
        /// If these two versions differ, the EDLS feature should not be enabled.
        /// </summary>
        public const string RequiredServerVersion = "4.0.1";

        /// <summary>
        /// webUrl is not sent; only itemUrl reaches the service. Returns null if the operation
        /// assigns nothing.
        /// </summary>
        public static PrincipalPermissionCollection GetPermissions(string webUrl, string itemUrl)
        {
            PrincipalPermissionCollection permissions = null;
            ServiceClient.EdlsService.RunOnChannel(
                proxy => permissions = proxy.GetFileOrFolderPermissions(itemUrl));
            return permissions;
        }

        /// <summary>
        /// Uses the folder URL as both web and item URL.
        /// </summary>
        public static PrincipalPermissionCollection GetPermissions(string folderUrl)
        {
            return GetPermissions(folderUrl, folderUrl);
        }

        /// <summary>
        /// The flag picks the folder or file operation; both send webUrl with the same permissions.
        /// </summary>
        public static void SetPermissions(string webUrl, PrincipalPermissionCollection permissions, bool isFolderOrDocSet)
        {
            if (isFolderOrDocSet)
            {
                ServiceClient.EdlsService.RunOnChannel(proxy => proxy.SetFolderPermissions(webUrl, permissions));
            }
            else
            {
                ServiceClient.EdlsService.RunOnChannel(proxy => proxy.SetFilePermissions(webUrl, permissions));
            }
        }

        /// <summary>
        /// webUrl is not sent; itemUrl and inherit go to the folder or file operation chosen by the
        /// flag.
        /// </summary>
        public static void SetPermissionsInheritance(string webUrl, string itemUrl, bool inherit, bool isFolderOrDocSet)
        {
            if (isFolderOrDocSet)
            {
                ServiceClient.EdlsService.RunOnChannel(proxy => proxy.SetFolderPermissionsInheritance(itemUrl, inherit));
            }
            else
            {
                ServiceClient.EdlsService.RunOnChannel(proxy => proxy.SetFilePermissionsInheritance(itemUrl, inherit));
            }
        }
    }
}
