using System;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using DMFUtilities;
using RallaVik.DMF.Extensibility.ServerDiscovery;
using RallaVik.DMF.ServiceProxy;

namespace RallaVik.DMF.WPFExtensions.Controls.ServerDiscovery
{
    /// <summary>
    /// Finds a server from the address the user types: SharePoint Online (*.sharepoint.com, tenant id from the
    /// local service) or SharePoint Server. Calls CompleteAction with DiscoveryInfo set, or ErrorAction.
    /// </summary>
    public class ServerDiscoveryView : UserControl
    {
        private const string OnlineHostSuffix = ".sharepoint.com";

        private readonly TextBox _address = new TextBox { Margin = new Thickness(0, 4, 0, 8) };
        private readonly TextBlock _footer = new TextBlock { TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 8, 0, 0) };

        public ServerDiscoveryView()
        {
            var signIn = new Button { Content = Application.Current?.TryFindResource("_DMF_SignIn"), IsDefault = true, HorizontalAlignment = HorizontalAlignment.Left, MinWidth = 80 };
            signIn.Click += async (s, e) => await DiscoverAsync();
            var advanced = new Button { Content = DMFLanguageCentre._Options(), HorizontalAlignment = HorizontalAlignment.Left, MinWidth = 80, Margin = new Thickness(0, 8, 0, 0) };
            advanced.Click += async (s, e) => { if (AdvancedOptionsAction != null) await AdvancedOptionsAction(); };

            var panel = new StackPanel { Margin = new Thickness(12) };
            panel.Children.Add(new TextBlock { Text = DMFLanguageCentre._URL() });
            panel.Children.Add(_address);
            panel.Children.Add(signIn);
            panel.Children.Add(advanced);
            panel.Children.Add(_footer);
            Content = panel;
        }

        public IDiscoveryInfo DiscoveryInfo { get; private set; }

        public string WelcomeFooterText
        {
            get => _footer.Text;
            set => _footer.Text = value;
        }

        public Func<Task> CompleteAction { get; set; }

        public Func<Exception, Task> ErrorAction { get; set; }

        public Func<Task> AdvancedOptionsAction { get; set; }

        private async Task DiscoverAsync()
        {
            try
            {
                string text = _address.Text.Trim();
                var address = new Uri(text.Contains("://") ? text : "https://" + text);
                var root = new Uri(address.GetLeftPart(UriPartial.Authority));
                bool online = root.Host.EndsWith(OnlineHostSuffix, StringComparison.OrdinalIgnoreCase);
                string tenant = root.Host.Split('.')[0];
                Guid tenantId = Guid.Empty;
                if (online)
                {
                    await Task.Run(() => LocalServiceClient.LocalServiceNoCallback.RunOnChannel(service => tenantId = service.GetTenantId(root.ToString())));
                }

                DiscoveryInfo = new Info
                {
                    TenantId = tenantId,
                    TenantType = online ? TenantType.SharePointOnline : TenantType.SharePointServer,
                    RootSiteUri = root,
                    MySiteHostUri = online ? new Uri($"{root.Scheme}://{tenant}-my{OnlineHostSuffix}") : null,
                    TokenCacheFilePath = Path.Combine(WindowsUtils.CacheLocation(), "TokenCache"),
                    OrganizationDisplayName = tenant,
                };
                if (CompleteAction != null) await CompleteAction();
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Server discovery failed: {ex}");
                if (ErrorAction != null) await ErrorAction(ex);
            }
        }

        private sealed class Info : IDiscoveryInfo
        {
            public Guid TenantId { get; set; }
            public TenantType TenantType { get; set; }
            public Uri RootSiteUri { get; set; }
            public Uri MySiteHostUri { get; set; }
            public Uri PersonalUri { get; set; }
            public string TokenCacheFilePath { get; set; }
            public string OrganizationDisplayName { get; set; }
        }
    }
}
