/*
 * Builds SharePoint client contexts for the provisioning interfaces by blocking on the
 * asynchronous authenticated-context lookup, then turns on form digest handling before handing the
 * context back.
 */
using System;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.Interop;
using Microsoft.SharePoint.Client;
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.Utilities
{
	[Serializable]
    public class ClientContextFactory : IClientContextFactory
	{
        public ClientContext CreateClient(string url)
        {
            var context = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(url));
            context.FormDigestHandlingEnabled = true;
            return context;
        }
    }
}
