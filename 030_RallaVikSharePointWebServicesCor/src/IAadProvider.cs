using System.Threading.Tasks;
using Microsoft.VisualStudio.Threading;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// A credential provider that can get Azure AD tokens, as needed behind the Azure AD App Proxy.
    /// </summary>
    public interface IAadProvider : ICredentialProvider
    {
        JoinableTaskFactory JoinableTaskFactory { get; }
        Task<AadAuthResult> GetTokenAsync(string path, string authority, string[] scopes, AadAppInfo appInfo);
        string GetSharePointOnlineDefaultScope(string path);
    }
}
