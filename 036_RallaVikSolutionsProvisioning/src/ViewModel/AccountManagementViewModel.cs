using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using RallaVik.DMF.Interop;
using RallaVik.Solutions.Provisioning.Internal;

namespace RallaVik.Solutions.Provisioning.ViewModel
{
    /// <summary>
    /// The servers whose accounts are to be aligned; each can be signed in to or switched
    /// (003's AuthenticationManager), after which its Username is read again.
    /// </summary>
    public class AccountManagementViewModel : ViewModelBase, IDisposable
    {
        private readonly AuthenticationManager _authenticationManager = new AuthenticationManager();
        private string _viewTitle;
        private RelayCommand _switchAccountCommand;
        private RelayCommand _okCommand;

        public string ViewTitle { get => _viewTitle; set { _viewTitle = value; OnPropertyChanged(nameof(ViewTitle)); } }

        public string AdminWebAppUrl { get; set; }

        public ObservableCollection<Server> Servers { get; set; } = new ObservableCollection<Server>();

        /// <summary>Signs in to the server given (switching account when one is signed in).</summary>
        public ICommand SwitchAccountCommand => _switchAccountCommand ?? (_switchAccountCommand = new RelayCommand(async x =>
        {
            var server = (Server)x;
            try
            {
                var window = Application.Current?.Windows.Count > 0 ? Application.Current.Windows[0] : null;
                var result = server.Username == null
                    ? await _authenticationManager.SignInAsync(server.Url)
                    : await _authenticationManager.SwitchAccountAsync(server.Url, window == null ? IntPtr.Zero : new WindowInteropHelper(window).Handle);
                server.Username = result?.Account?.Username;
                Servers[Servers.IndexOf(server)] = server;
            }
            catch (Exception ex)
            {
                HandleException(ex, null);
            }
        }));

        public ICommand OKCommand => _okCommand ?? (_okCommand = new RelayCommand(x => Window.GetWindow(x as DependencyObject).DialogResult = true));

        public void Dispose() => _authenticationManager.Dispose();
    }
}
