using System;
using RallaVik.DMF.CommandExtensions.NewSiteCollection.Configurations;
using RallaVik.DMF.Interop;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Shared;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.Utilities
{
    internal static class CommandUtility
    {
        /// <summary>
        /// The provisioning library's client (037) with this extension's context and HTTP client factories; false
        /// when the library cannot be loaded.
        /// </summary>
        internal static bool TryCreateClient(out IProvisioningClient client)
        {
            try
            {
                client = new ProvisioningClient(new ClientContextFactory(), new HttpClientFactory(), new ProvisioningSettings());
                return true;
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                client = null;
                return false;
            }
        }
    }
}
