using System.Net;
using System.Security;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// The Windows credential prompt provider: asks for a user name and password with the system
    /// credential dialog (CredentialPromptV6).
    /// </summary>
    public class CredentialPrompt : ICredentialProvider
    {
        public ICookieProvider CookieProvider { get; set; }

        /// <summary>
        /// Null when the user cancels the dialog.
        /// </summary>
        public static NetworkCredential GetCredential(string serverPath)
        {
            string userName = null;
            SecureString password = null;
            if (!CredentialPromptV6.PromptForCredentials(serverPath, serverPath, ref userName, ref password))
            {
                return null;
            }
            return new NetworkCredential(userName, password);
        }

        public object GetCredentials(IWebResource resource) => GetCredential(resource.BasePath.ToString());

        public ICredentials GetDefaultCredentials(IWebResource resource) => System.Net.CredentialCache.DefaultNetworkCredentials;
    }
}
