using System;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes.Identity;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs.Model;

namespace RallaVik.DMF.WPFExtensions.Windows.Dialogs.Model
{
    /// <summary>The account signed in to a Microsoft 365 server.</summary>
    public class AuthenticatedUserModel
    {
        public string Username { get; set; }

        public Guid UserId { get; set; }
    }
}

namespace RallaVik.DMF.WPFExtensions.Windows.Dialogs.ViewModel
{
    /// <summary>Who is signed in to a server, as the local service's token cache knows it (no prompt).</summary>
    public static class AuthenticatedUserViewModel
    {
        /// <summary>Null when nobody is signed in to the server or the look-up fails.</summary>
        public static AuthenticatedUserModel GetSignedInUser(IServer server)
        {
            if (server?.Path == null)
            {
                return null;
            }

            AuthenticationResult result = null;
            ServiceClient.LocalServiceAsync.RunOnChannel(proxy => result = proxy.SignInSilentAsync(server.Path.ToString()).GetAwaiter().GetResult());
            if (result?.Account == null)
            {
                return null;
            }

            return new AuthenticatedUserModel
            {
                Username = result.Account.Username,
                UserId = Guid.TryParse(result.UniqueId, out var id) ? id : Guid.Empty
            };
        }

        /// <summary>Guid.Empty when nobody is signed in to the server.</summary>
        public static Guid GetSignedInUserId(IServer server) => GetSignedInUser(server)?.UserId ?? Guid.Empty;
    }
}
