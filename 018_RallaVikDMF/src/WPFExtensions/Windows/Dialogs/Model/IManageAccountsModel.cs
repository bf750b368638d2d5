using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using RallaVik.DMF.ServiceTypes.Identity;

namespace RallaVik.DMF.WPFExtensions.Windows.Dialogs.Model
{
    /// <summary>What the manage-accounts dialog asks of its host: the servers with their sign-in state, and signing in.</summary>
    public interface IManageAccountsModel
    {
        Task<IEnumerable<AuthenticatedServer>> GetServersAsync(bool aadOnly);

        Task<AuthenticationResult> SignInInteractiveAsync(string path, IntPtr parentWindow);

        Task RefreshAuthInfoAsync(AuthenticatedServer authenticatedServer);

        void ShowDmfOptions();
    }
}
