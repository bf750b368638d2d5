using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading.Tasks;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.CreateDocSet;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.TreeCommands;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.Utilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using Xunit;

namespace DMF.Tests.CommandExtensions
{
    /// <summary>IDMFServiceAsync as far as its ready check and the modern-authentication question go.</summary>
    [ServiceContract(Name = "IDMFServiceAsync", Namespace = "http://rallavik.com.au/localservices")]
    public interface IAadAuthService
    {
        [OperationContract]
        void CheckReady();

        [OperationContract]
        bool IsAadAuth(string path);
    }

    /// <summary>
    /// The local service's PipeDMFServiceAsyncProxy endpoint answering that no server uses modern authentication, so
    /// AuthenticationManager hands out plain client contexts (on the in-memory farm). A process of the service's name
    /// (a copy of sh) runs while the fixture lives, so the client does not start the launcher.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public sealed class AadAuthServiceStandIn : IAadAuthService, IDisposable
    {
        private readonly ServiceHost _host;
        private readonly Process _process;

        public AadAuthServiceStandIn()
        {
            _process = ProgramRunner.StartLocalServiceNamesake();

            _host = new ServiceHost(this);
            _host.AddServiceEndpoint(typeof(IAadAuthService), LocalServiceChannel.CreateBinding("http://rallavik.com.au/localservices"),
                LocalServiceChannel.GetAddress("PipeDMFServiceAsyncProxy"));
            _host.Open();
        }

        public void CheckReady() { }
        public bool IsAadAuth(string path) => false;

        public void Dispose()
        {
            _host.Abort();
            _process.Kill();
            _process.WaitForExit();
        }
    }

    /// <summary>The doc set with folders job (CreateDocSetWithFolderCommand's work) on the in-memory farm.</summary>
    public class CreateDocSetWithFoldersTests : IClassFixture<AadAuthServiceStandIn>, IClassFixture<RegistryServiceStandIn>, IDisposable
    {
        private class TreeItem : IDMFTreeViewItem
        {
            public TreeItemTypes BaseItemType { get; set; }
            public string Path { get; set; }
            public string WebUrl { get; set; }
            public bool CanNavigate => true;
            public string Description => null;
            public RallaVik.DMF.Extensibility.BasePermissions EffectiveBasePermissions => RallaVik.DMF.Extensibility.BasePermissions.FullMask;
            public bool HasChildren => false;
            public bool HasNewContent => false;
            public Guid ID => Guid.Empty;
            public bool IsExpanded => false;
            public bool IsFiltered => false;
            public bool IsPushFavourite => false;
            public bool IsSelected => true;
            public System.Windows.Controls.TreeViewItem Item => null;
            public DateTime LastAccessed => DateTime.Now;
            public bool LimitedAccess => false;
            public string Name => System.IO.Path.GetFileName(Path);
            public IDMFTreeViewItem Parent => null;
            public string WebAppUrl => WebUrl;
            public IServer Server => null;
            public IEnumerable<IDMFTreeViewItem> Children => Enumerable.Empty<IDMFTreeViewItem>();
            public IDMFTreeViewItem Copy() => this;
        }

        private class Tree : IDMFTreeView
        {
            public int Refreshed;
            public bool IsFromDialog => false;
            public TreeModes Mode => TreeModes.SharePoint;
            public void RefreshSelectedItem() => Refreshed++;
            public IDMFTreeViewItem SelectedItem { get; set; }
            public System.Windows.Controls.TreeView TreeView => null;
            public void SetMode(TreeModes mode, string navigateLocation = "") { }
        }

        private const string Structure = "<DocSets>" +
            "<DocSet Name=\"Matter\" DisplayName=\"New matter\"><Folder Name=\"Correspondence\"><Folder Name=\"Incoming\" /><Folder Name=\"Outgoing\" /></Folder><Folder Name=\"Pleadings\" /></DocSet>" +
            "<DocSet Name=\"Project\" DisplayName=\"New project\"><Folder Name=\"Plans\" /></DocSet>" +
            "</DocSets>";

        private readonly List _library;

        public CreateDocSetWithFoldersTests()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(FilePaths.StoreDocSetWithFoldersConfigFile));
            System.IO.File.WriteAllText(FilePaths.StoreDocSetWithFoldersConfigFile, Structure);
            FoldersBuilder.Reset();
            Site site = InMemoryFarm.AddSite("http://docset.test", "Home", "STS#3");
            _library = site.RootWeb.Lists.Add(new ListCreationInformation { Title = "Matters", TemplateType = 101 });
            _library.ContentTypes.Add(new ContentTypeCreationInformation { Name = "Document Set", Id = "0x0120D520" + "00" + Guid.NewGuid().ToString("N") });
        }

        public void Dispose()
        {
            System.IO.File.Delete(FilePaths.StoreDocSetWithFoldersConfigFile);
            FoldersBuilder.Reset();
            InMemoryFarm.Clear();
        }

        [Fact]
        public async Task TheMenuEntry_CreatesTheDocumentSet_WithItsConfiguredFolders_AndRefreshesTheNode()
        {
            var library = new TreeItem { BaseItemType = TreeItemTypes.Library, Path = "http://docset.test/Matters", WebUrl = "http://docset.test" };
            var tree = new Tree { SelectedItem = library };
            var entry = Assert.Single(FoldersBuilder.GetDisplayName(), e => e.Key == "New matter");

            await SharedOnCommandExecuted.CreateDocumentSetWithFoldersAsync(tree, library, entry.Value, entry.Key);

            Folder docSet = Assert.Single(_library.RootFolder.Folders, f => f.Name == "Matter");
            Assert.StartsWith("0x0120D520", docSet.ListItemAllFields.ContentType.StringId);
            Folder correspondence = Assert.Single(docSet.Folders, f => f.Name == "Correspondence");
            Assert.Equal(new[] { "Incoming", "Outgoing" }, correspondence.Folders.Select(f => f.Name).OrderBy(n => n));
            Assert.Single(docSet.Folders, f => f.Name == "Pleadings");
            Assert.Equal(2, docSet.Folders.Count());
            Assert.Equal(1, tree.Refreshed);

            // The name is taken now, so the entry is no longer offered there.
            Assert.False(CommandUtility.CanExecute(library, entry.Value, out _));
        }
    }
}
