/*
 * Checks the current account before provisioning: one method silently asks the authentication
 * manager for the username signed into a site, and the other proves the user can read the tenant
 * through its admin site. Both return a plain result instead of throwing.
 */
using RallaVik.DMF.Interop;
using Microsoft.SharePoint.Client;
using Microsoft.Online.SharePoint.TenantAdministration;
using System;
using System.Threading.Tasks;

namespace RallaVik.Solutions.Provisioning
{
    internal static class CommandUtility
    {
        internal static async Task<string> GetUsernameAsync(string url)
        {
            try
            {
                using (var authenticationManger = new AuthenticationManager())
                {
                    // Yields null when the silent sign-in gives no result or the result has no
                    // account.
                    return (await authenticationManger.SignInSilentAsync(url))?.Account?.Username;
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                return null;
            }
        }

        internal static bool UserCanAccessTenant(string adminWebUrl)
        {
            try
            {
                // Blocks on the async context fetch so this check can stay synchronous.
                using (var contextAdmin = Helpers.AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(adminWebUrl)))
                {
                    var tenant = new Tenant(contextAdmin);

                    contextAdmin.Load(tenant);
                    // The server round trip is the real access test; any failure goes to the catch
                    // and gives false, unlogged.
                    contextAdmin.ExecuteQuery();

                    return true;
                }
            }
            catch
            {
                return false;
            }
        }
    }
}
