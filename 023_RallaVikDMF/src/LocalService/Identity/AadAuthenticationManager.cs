using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Identity.Client;
using AuthenticationResult = RallaVik.DMF.ServiceTypes.Identity.AuthenticationResult;
using RallaVik.SharePoint.WebServices.Core;

namespace RallaVik.DMF.LocalService.Identity
{
    /// <summary>
    /// Azure AD sign-in to SharePoint Online for the clients, through the tray's AadProvider (MSAL): the token of the
    /// server's default scope, silently from the token cache or interactively; sign-out removes the cached accounts.
    /// </summary>
    internal static class AadAuthenticationManager
    {
        private static Task<IPublicClientApplication> CreateApplicationAsync(string path) =>
            LocalServiceTray.AadProvider.CreatePublicClientApplicationAsync(path,
                AadProvider.CommonAuthorityEndpoints[AadProvider.GetSharePointOnlineCloudInstance(path)], LocalServiceTray.AadProvider.DefaultAppInfo);

        internal static async Task<AuthenticationResult> SignInAsync(string path)
        {
            var app = await CreateApplicationAsync(path);
            var result = await LocalServiceTray.AadProvider.GetTokenAsync(app, new[] { AadProvider.GetSharePointOnlineDefaultScope(path) });
            return result == null ? null : AuthenticationResult.FromMsalAuthenticationResult(result);
        }

        internal static Task<AuthenticationResult> SignInSilentAsync(string path) =>
            AcquireTokenSilentAsync(path, new[] { AadProvider.GetSharePointOnlineDefaultScope(path) });

        internal static async Task<AuthenticationResult> AcquireTokenSilentAsync(string path, string[] scopes)
        {
            var app = await CreateApplicationAsync(path);
            var account = (await app.GetAccountsAsync()).FirstOrDefault();
            try
            {
                return AuthenticationResult.FromMsalAuthenticationResult(await app.AcquireTokenSilent(scopes, account).ExecuteAsync());
            }
            catch (MsalException ex)
            {
                DMFUtilities.Trace.WriteWarning($"Silent sign-in to {path} failed: {ex.Message}");
                return null;
            }
        }

        internal static async Task SignOutAsync(string path)
        {
            var app = await CreateApplicationAsync(path);
            foreach (var account in await app.GetAccountsAsync())
                await app.RemoveAsync(account);
            LocalServiceCache.Default.InvalidateUserData();
        }

        internal static async Task<AuthenticationResult> SwitchAccountAsync(string path, IntPtr parentWindow)
        {
            await SignOutAsync(path);
            return await SignInAsync(path);
        }
    }
}
