/*
 * Two query flags: ExcludeAllUsersOnTenantClaim and IsSharing.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    public class Querysettings : RestObject
    {
        public bool ExcludeAllUsersOnTenantClaim { get; set; }
        public bool IsSharing { get; set; }
    }
}
