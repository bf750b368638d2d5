using Microsoft.SharePoint.Client;
using RallaVik.DMF.PnpCore.Helpers;

namespace RallaVik.Solutions.Provisioning.Domain
{
    /// <summary>
    /// The older names PermissionChecker calls CsomHelper's members by.
    /// </summary>
    internal static class CsomHelperNames
    {
        internal static bool Has_Effective_Permission(this CsomHelper csomHelper, string url, PermissionKind permissionKind) =>
            csomHelper.HasEffectivePermission(url, permissionKind);

        internal static bool Has_Office365_Tenant_Access(this CsomHelper csomHelper, string adminUrl) =>
            csomHelper.HasOffice365TenantAccess(adminUrl);
    }
}
