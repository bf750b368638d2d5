using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using DMFUtilities;
using RallaVik.DMF.Extensibility.ServerDiscovery;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// What SettingsWindow edits and saves, without WPF: a copy of the user options and the server list. Any change
    /// of an option or of a server's search box, and an added server, sets RequireRefreshServerTree, the flag its hosts
    /// save on.
    /// </summary>
    public class SettingsChanges
    {
        public SettingsChanges()
        {
            foreach (UserOptionCategory category in Enum.GetValues(typeof(UserOptionCategory)))
            {
                foreach (var option in Options.GetOptions(category).OfType<INotifyPropertyChanged>())
                {
                    option.PropertyChanged += (s, e) => RequireRefreshServerTree = true;
                }
            }

            foreach (var server in Servers)
            {
                server.PropertyChanged += Server_PropertyChanged;
            }
        }

        public UserOptions Options { get; } = DMFSettings.Current;

        public ObservableCollection<Server> Servers { get; } = new ObservableCollection<Server>(ServerCollection.Current.GetServers());

        public bool RequireRefreshServerTree { get; set; }

        /// <summary>
        /// Adds the discovered server (checked, new), built as the first-run wizard builds one; null when there is
        /// none or it is listed already.
        /// </summary>
        public Server AddDiscoveredServer(IDiscoveryInfo info)
        {
            if (info?.RootSiteUri == null || Servers.Any(s => s.path != null && Uri.Compare(s.path, info.RootSiteUri, UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) == 0))
            {
                return null;
            }

            bool online = info.TenantType == TenantType.SharePointOnline;
            var server = Server.GetNewServer();
            server.ServerType = ServerType.GetServerType(online ? 5 : 6);
            server.path = info.RootSiteUri;
            server.Title = online ? "SharePoint Online - " + info.OrganizationDisplayName : "SharePoint - " + info.RootSiteUri.GetComponents(UriComponents.Host, UriFormat.SafeUnescaped);
            server.FarmId = info.TenantId;
            server.IsLite = true;
            server.Is365 = online;
            server.IsFullServer = false;
            server.search = true;
            server.EnablePrivateGroups = true;
            server.BrowseResultSource = "8413cd39-2156-4e00-b54d-11efd9abdb89";
            server.SupportsCompliance = false;
            server.webServicePath = "_vti_bin/LorneLorServiceMOSS.asmx";
            server.PropertyChanged += Server_PropertyChanged;
            Servers.Add(server);
            RequireRefreshServerTree = true;
            return server;
        }

        public async Task SaveSettingsChangesAsync()
        {
            await Task.Run(() => ServiceClient.RegistryServiceNoCallBack.RunOnChannel(service => service.SaveUserOptions(Options)));
        }

        /// <summary>
        /// Brings the cached SharePoint tree in line with the checked servers.
        /// </summary>
        public void SaveSharepointTree()
        {
            var servers = Servers.Where(s => s.search).ToList();
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(service =>
            {
                var tree = service.GetSharePointTree();
                if (tree != null)
                {
                    AsyncUtility.RunSync(() => tree.UpdateServersAsync(servers));
                    service.SaveSharePointTree(tree, true, true);
                }
            });
        }

        private void Server_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(Server.search))
            {
                RequireRefreshServerTree = true;
            }
        }
    }
}
