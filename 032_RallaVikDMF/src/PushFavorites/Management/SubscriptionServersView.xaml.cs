using System.Collections.Generic;
using System.Linq;
using System.Windows;
using DMFUtilities;
using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.PushFavorites.Management
{
    /// <summary>
    /// Chooses the server whose Subscriptions list takes the new subscription; the first one is chosen at start.
    /// </summary>
    public partial class SubscriptionServersView
    {
        public static readonly DependencyProperty SelectedServerProperty = DependencyProperty.Register("SelectedServer",
            typeof(IServer), typeof(SubscriptionServersView));

        public SubscriptionServersView()
        {
            InitializeComponent();

            var servers = GetSubscriptionServers();
            ServersComboBox.ItemsSource = servers;
            SelectedServer = servers.FirstOrDefault();
        }

        public IServer SelectedServer
        {
            get => (IServer)GetValue(SelectedServerProperty);
            set => SetValue(SelectedServerProperty, value);
        }

        /// <summary>
        /// The configured servers that have subscriptions turned on.
        /// </summary>
        public static List<IServer> GetSubscriptionServers()
        {
            return ServerCollection.Current.GetServers().Where(s => s.Subscriptions).Cast<IServer>().ToList();
        }
    }
}
