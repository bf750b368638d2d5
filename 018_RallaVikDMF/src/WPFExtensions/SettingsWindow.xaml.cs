using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Xml.Linq;
using DMFUtilities;
using RallaVik.DMF.Extensibility.ServerDiscovery;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Controls.ServerDiscovery;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// The options: the servers (each checked one is used; a new one is found through server discovery)
    /// with their licence status, and the save-on-send rules. Changes are made on a copy of
    /// the user options and the server list (SettingsChanges); the host saves them (SaveSettingsChangesAsync,
    /// SaveSharepointTree) and refreshes what the Require* flags name.
    /// </summary>
    public partial class SettingsWindow : ChildWindow
    {
        private readonly SettingsChanges _changes = new SettingsChanges();

        public SettingsWindow()
        {
            InitializeComponent();
            Title = DMFLanguageCentre._Options();
            OkButton.Content = DMFLanguageCentre.P80_OKAccept();
            CancelButton.Content = DMFLanguageCentre.P81_Cancel();
            tabServers.Header = DMFLanguageCentre._Servers();
            tabRules.Header = DMFLanguageCentre._SaveOnSendRules();
            AddServerButton.Content = DMFLanguageCentre._AddServer();
            RemoveServerButton.Content = DMFLanguageCentre._Remove();
            SaveOnSendRulesButton.Content = DMFLanguageCentre._SaveOnSendRules();
            ServerList.ItemsSource = _changes.Servers;
        }

        public SettingsWindow(bool addNewServer) : this()
        {
            AddServerOnInit = addNewServer;
        }

        public bool AddServerOnInit { get; }

        public bool RequireRefreshServerTree => _changes.RequireRefreshServerTree;

        public bool RequireRecentRefresh { get; }

        public bool RequireMapiFolderRefresh { get; }

        public bool RequireSyncedFavoriteTreeRefresh { get; }

        public bool RequirePreviewPaneRefresh { get; }

        public IEnumerable<Server> Servers => _changes.Servers;

        /// <summary>
        /// Finds a server through server discovery and adds it (checked, new). With
        /// <paramref name="closeWhenDone"/> the settings window closes once discovery ends.
        /// </summary>
        public void ShowServerDiscoveryDialog(bool closeWhenDone)
        {
            var view = new ServerDiscoveryView();
            var dialog = new ChildWindow { Title = DMFLanguageCentre._AddServer(), Content = view, Width = 480, Height = 360, Owner = IsVisible ? this : null };
            view.CompleteAction = () =>
            {
                AddDiscoveredServer(view.DiscoveryInfo);
                dialog.DialogResult = true;
                return Task.CompletedTask;
            };
            view.ErrorAction = ex =>
            {
                DMFMessageBox.ShowError(ex.Message);
                return Task.CompletedTask;
            };
            dialog.ShowDialog();
            if (closeWhenDone && IsVisible)
            {
                Close();
            }
        }

        private void AddDiscoveredServer(IDiscoveryInfo info)
        {
            var server = _changes.AddDiscoveredServer(info);
            if (server != null)
            {
                ServerList.SelectedItem = server;
            }
        }

        public Task SaveSettingsChangesAsync() => _changes.SaveSettingsChangesAsync();

        public void SaveSharepointTree() => _changes.SaveSharepointTree();

        public void SaveExcludedSiteCollections(string serverPath, string siteCollections)
        {
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(service => service.SetExcludedSiteCollections(serverPath, siteCollections));
        }

        public void SaveSearchSiteTreeConfig(string serverPath, XDocument config)
        {
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(service => service.SetSearchSiteTreeConfig(serverPath, config?.ToString()));
        }

        private void OkButton_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }

        private void AddServerButton_Click(object sender, RoutedEventArgs e)
        {
            ShowServerDiscoveryDialog(false);
        }

        /// <summary>
        /// Removing unchecks the server: the host then takes it out of the server collection.
        /// </summary>
        private void RemoveServerButton_Click(object sender, RoutedEventArgs e)
        {
            if (ServerList.SelectedItem is Server server)
            {
                server.search = false;
            }
        }

        private void ServerList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            RemoveServerButton.IsEnabled = ServerList.SelectedItem != null;
        }

        private void SaveOnSendRulesButton_Click(object sender, RoutedEventArgs e)
        {
            new SaveOnSendRulesWindow(_changes.Options) { Owner = this }.ShowDialog();
        }
    }
}
