using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using RallaVik.DMF.Extensibility.ServerDiscovery;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions;
using Xunit;
using DMFSettings = DMFUtilities.DMFSettings;
using ServerCollection = DMFUtilities.ServerCollection;

namespace DMF.Tests
{
    /// <summary>
    /// What the options window (SettingsWindow, 008's and 015's) edits, without the window: its SettingsChanges, saved as
    /// its hosts save them (ServerCollection.Save's SaveServersAsync, SaveSettingsChangesAsync's SaveUserOptions) through
    /// the real local service.
    /// </summary>
    [Collection("Local service")]
    public class SettingsChangesTests : IDisposable
    {
        private readonly LocalServiceFixture _service;

        public SettingsChangesTests(LocalServiceFixture service)
        {
            _service = service;
            var servers = new ServerCollection();
            var existing = Server.GetNewServer();
            existing.Title = "Intranet";
            existing.path = new Uri("http://intranet.example/");
            existing.search = true;
            existing.BrowseResultSource = "";
            servers.Add(existing);
            ServerCollection.Current = servers;
            DMFSettings.Current = new UserOptions(ProgramRunner.NewFolder());
        }

        public void Dispose() => _service.CloseChannels();

        private static bool Unix => Path.DirectorySeparatorChar == '/';

        [Fact]
        public async Task AServerAddedThroughDiscoveryIsSavedAndListedBack()
        {
            if (!Unix) return;
            var changes = new SettingsChanges();

            var added = changes.AddDiscoveredServer(new DiscoveryInfo { TenantType = TenantType.SharePointServer, RootSiteUri = new Uri("http://farm.example/") });
            Assert.True(changes.RequireRefreshServerTree);
            await _service.Registry().SaveServersAsync(changes.Servers.ToList());

            var saved = _service.Registry().GetServers().Single(s => s.path == new Uri("http://farm.example/"));
            Assert.Equal(added.Title, saved.Title, ignoreCase: true); // Mono's registry keeps key names in lower case
            Assert.True(saved.search);
            Assert.Equal(2, _service.Registry().GetServers().Count);
        }

        [Fact]
        public void AChangedOptionIsReportedAndSaved()
        {
            if (!Unix) return;
            var changes = new SettingsChanges();
            Assert.False(changes.RequireRefreshServerTree);

            // As the save-on-send rules window's OK writes the rules back.
            changes.Options.SaveOnSendRules.Value = "<rules/>";
            Assert.True(changes.RequireRefreshServerTree);
            _service.Registry().SaveUserOptions(changes.Options);

            Assert.Equal("<rules/>", _service.Registry().GetUserOptions().SaveOnSendRules.Value);
        }

        private sealed class DiscoveryInfo : IDiscoveryInfo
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
