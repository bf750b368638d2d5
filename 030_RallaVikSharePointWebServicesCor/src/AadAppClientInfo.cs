/*
 * Immutable bundle of the authority, scopes and app identity that
 * AadAuthentication.AuthenticateAadAppProxy hands to the provider's GetTokenAsync.
 */
namespace RallaVik.SharePoint.WebServices.Core
{
    public class AadAppClientInfo
    {
        public AadAppInfo AppInfo { get; }
        public string Authority { get; }
        public string[] Scopes { get; }
        public AadAppClientInfo(string authority, string[] scopes, AadAppInfo appInfo)
        {
            Authority = authority;
            Scopes = scopes;
            AppInfo = appInfo;
        }
    }
}
