/*
 * Immutable app identity: a client ID plus the redirect URI used with it, with a fixed
 * native-client URI filled in when the one-argument constructor is used.
 */
using System;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// <see cref="https://docs.microsoft.com/en-us/azure/active-directory-domain-services/powershell-create-instance#install-the-azure-ad-powershell-module"/>
    /// <see cref="https://docs.microsoft.com/en-us/microsoft-365/enterprise/connect-to-microsoft-365-powershell?view=o365-worldwide"/>
    /// </summary>
    public class AadAppInfo
    {
        private const string DefaultRedirectUri = @"https://login.microsoftonline.com/common/oauth2/nativeclient";

        public string ClientId  { get; }
        public Uri RedirectUri { get; }

        /// <summary>
        /// Chains to the two-argument constructor, so an instance built from a client ID alone
        /// still has a non-null RedirectUri.
        /// </summary>
        public AadAppInfo(string clientId) : this(clientId, new Uri(DefaultRedirectUri)) { }
        public AadAppInfo(string clientId, Uri redirectUri)
        {
            ClientId = clientId;
            RedirectUri = redirectUri;
        }
    }
}
