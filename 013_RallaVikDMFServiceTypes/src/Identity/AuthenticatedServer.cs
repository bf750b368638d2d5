/*
 * Wraps a Server with its authentication state and raises PropertyChanged whenever the AAD flag or
 * the authentication result is set.
 */
using RallaVik.DMF.Extensibility;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace RallaVik.DMF.ServiceTypes.Identity
{
    public class AuthenticatedServer : INotifyPropertyChanged
    {
        public AuthenticatedServer(Server server)
        {
            Server = server;
        }

        public Server Server { get; }

        /// <summary>
        /// Returns the same Server object, typed as IServer.
        /// </summary>
        public IServer IServer => Server;

        bool _isAadAuth;
        public bool IsAadAuth
        {
            get => _isAadAuth;
            // Raises PropertyChanged on every set, even when the new value equals the old one.
            set
            {
                _isAadAuth = value;
                OnPropertyChanged();
            }
        }

        AuthenticationResult _authenticationResult;
        public AuthenticationResult AuthenticationResult
        {
            get => _authenticationResult;
            set
            {
                _authenticationResult = value;
                OnPropertyChanged();
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so setting IsAadAuth raises the
        /// event with "IsAadAuth"; with no subscribers nothing is raised.
        /// </summary>
        void OnPropertyChanged([CallerMemberName] string propertyName = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
