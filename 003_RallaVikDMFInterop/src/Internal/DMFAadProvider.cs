using System;
using Microsoft.VisualStudio.Threading;
using RallaVik.SharePoint.WebServices.Core;

namespace RallaVik.DMF.Interop.Internal
{
    /// <summary>
    /// Modern (Azure AD) sign-in for DMF: 007's AadProvider with the token cache in the user's DMF cache folder.
    /// </summary>
    internal class DMFAadProvider : AadProvider
    {
        // The product's registered application id is not in the files: a zero id (as in 005), which the tenant refuses.
        private const string ClientId = "00000000-0000-0000-0000-000000000000";
        private const string RedirectUri = "https://login.microsoftonline.com/common/oauth2/nativeclient";

        public DMFAadProvider(string tokenCachePath, bool useBroker, JoinableTaskFactory joinableTaskFactory)
            : base(ClientId, new Uri(RedirectUri), tokenCachePath, joinableTaskFactory)
        {
            UseBroker = useBroker;
        }
    }
}
