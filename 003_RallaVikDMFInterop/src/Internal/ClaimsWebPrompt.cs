using System.Net;
using RallaVik.SharePoint.WebServices.Core;

namespace RallaVik.DMF.Interop.Internal
{
    /// <summary>
    /// The claims (web sign-in) provider: the sign-in cookies for the server come from its cookie provider
    /// (WindowsCookieProvider, the cookies of the user's browser session); null when there are none.
    /// </summary>
    internal class ClaimsWebPrompt : ICredentialProvider
    {
        public ICookieProvider CookieProvider { get; set; }

        public object GetCredentials(IWebResource resource) => CookieProvider?.GetCookieContainer(resource.BasePath.ToString());

        public ICredentials GetDefaultCredentials(IWebResource resource) => CredentialCache.DefaultNetworkCredentials;
    }
}
