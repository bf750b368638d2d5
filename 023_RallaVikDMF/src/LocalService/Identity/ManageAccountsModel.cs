/*
 * Supplies an account-management dialog with the tray's servers and their sign-in state.
 * GetServersAsync wraps each server and refreshes all of them at once. RefreshAuthInfoAsync checks
 * whether a server uses AAD, and only then tries a silent sign-in; other servers get a null
 * result. Interactive account switching and showing the options window go straight to
 * AadAuthenticationManager and LocalServiceTray.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using RallaVik.DMF.ServiceTypes.Identity;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs.Model;
using RallaVik.SharePoint.WebServices.Core;

namespace RallaVik.DMF.LocalService.Identity
{
    internal class ManageAccountsModel : IManageAccountsModel
    {
        public async Task<IEnumerable<AuthenticatedServer>> GetServersAsync(bool aadOnly)
        {
            // Task.WhenAll keeps the order of GetServers in its results, and a fault in any single
            // refresh faults the whole call.
            var authenticatedServers = await Task.WhenAll(
                LocalServiceTray.GetServers().Select(async server =>
                {
                    var authenticatedServer = new AuthenticatedServer(server);
                    await RefreshAuthInfoAsync(authenticatedServer);

                    return authenticatedServer;
                }));

            return aadOnly
                ? authenticatedServers.Where(server => server.IsAadAuth).ToList() 
                : authenticatedServers.ToList();
        }

        public async Task<AuthenticationResult> SignInInteractiveAsync(string path, System.IntPtr parentWindow)
        {
            return await AadAuthenticationManager.SwitchAccountAsync(path, parentWindow);
        }

        public async Task RefreshAuthInfoAsync(AuthenticatedServer authenticatedServer)
        {
            var isAadAuth = ServiceAuthenticator.IsAadAuth(authenticatedServer.Server.path.ToString(), out AadAppClientInfo _);
            authenticatedServer.IsAadAuth = isAadAuth;

            authenticatedServer.AuthenticationResult = isAadAuth
                ? await AadAuthenticationManager.SignInSilentAsync(authenticatedServer.Server.path.ToString())
                : null;
        }

        public void ShowDmfOptions()
        {
            LocalServiceTray.ShowDmfOptions();
        }
    }
}
