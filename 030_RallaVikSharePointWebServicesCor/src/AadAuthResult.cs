/*
 * Holds the outcome of a token request; CreateAuthorizationHeader prefixes AccessToken with the
 * Bearer scheme, e.g. token abc gives "Bearer abc", and a null token gives "Bearer ".
 */
namespace RallaVik.SharePoint.WebServices.Core
{
    public class AadAuthResult
    {
        public string AccessToken { get; set; }
        public AadAppInfo AppInfo { get; set; }
        public string TenantId { get; set; }
        public string Authority { get; set; }
        public string[] Scopes { get; set; }

        public string CreateAuthorizationHeader()
        {
            return $"Bearer {AccessToken}";
        }
    }
}
