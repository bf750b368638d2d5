using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Input;
using DMF.Tests.CommandExtensions;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.PnpCore;
using RallaVik.DMF.PnpCore.Domain.Data;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.Solutions.Provisioning;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.TreeCommands;
using Xunit;

namespace DMF.Tests.Provisioning
{
    /// <summary>
    /// The plug-in's façade to the engine (036 → 029) on the in-memory farm, with signed master files.
    /// </summary>
    public class BusinessProcessorTests : IDisposable
    {
        private const string Menus =
            "<Menus>" +
            "<Menu Key=\"ADD_SITE_FEATURES\" Title=\"Add Site Components\" OptionType=\"Add\" SpScope=\"Site\">" +
            "<Option Key=\"NEWS\" PackageKey=\"TEST\" Title=\"News\" IsFiltered=\"false\"><Description>News pages</Description></Option>" +
            "<Option Key=\"ARCHIVE\" PackageKey=\"TEST\" Title=\"Archive\" Enabled=\"false\" IsFiltered=\"false\" />" +
            "</Menu>" +
            "<Menu Key=\"ADD_LIBRARY_FEATURES\" Title=\"Add Library Components\" OptionType=\"Add\" SpScope=\"SiteList\">" +
            "<Option Key=\"COLUMNS\" PackageKey=\"TEST\" Title=\"Project columns\" IsFiltered=\"false\" />" +
            "<Option Key=\"CLASSIC\" PackageKey=\"TEST\" Title=\"Classic team site only\" SiteTemplate=\"STS#0\" IsFiltered=\"false\" />" +
            "</Menu>" +
            "</Menus>";

        private static string MasterFile(string parameterName)
        {
            switch (parameterName.Replace("_FilePath", string.Empty))
            {
                case "packages":
                    return "<Catalogue><Package Key=\"TEST\">" + string.Concat(new[] { "NEWS", "ARCHIVE", "COLUMNS", "CLASSIC" }.Select(key => $"<Option Key=\"{key}\"><Component Key=\"TEST_SITES\" /></Option>")) + "</Package></Catalogue>";
                case "sites": return "<RallaVik><Component Key=\"TEST_SITES\"><Site Title=\"Projects\" UrlSegment=\"work\" BaseSiteTemplate=\"STS#3\" /></Component></RallaVik>";
                case "siteColumns": case "siteContentTypes": case "siteCollectionFeatures": case "siteLists": case "termSets":
                    return "<pnp:Provisioning xmlns:pnp=\"http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema\" />";
                case "searchConfigurations": return "<Search />";
                case "ui": return Menus;
                default: return "<RallaVik />";
            }
        }

        private readonly string _folder = ProgramRunner.NewFolder() + Path.DirectorySeparatorChar;
        private readonly Site _department;

        public BusinessProcessorTests()
        {
            var constructor = typeof(FilePathData).GetConstructors().Single();
            var builtIn = (FilePathData)constructor.Invoke(constructor.GetParameters().Select(p =>
            {
                string file = _folder + p.Name + ".xml";
                System.IO.File.WriteAllText(file, ProvisioningTestKey.Sign(MasterFile(p.Name)));
                return (object)file;
            }).ToArray());
            var custom = (FilePathData)constructor.Invoke(constructor.GetParameters().Select(p => (object)(_folder + "custom_" + p.Name + ".xml")).ToArray());

            InMemoryFarm.Clear();
            InMemoryFarm.AddSite("http://sp.test", "Home", "STS#0");
            _department = InMemoryFarm.AddSite("http://sp.test/sites/dept", "Department", "STS#3");
            _department.RootWeb.Lists.Add(new ListCreationInformation { Title = "Documents", Url = "Shared Documents", TemplateType = 101 });

            Directory.CreateDirectory(_folder + "licence");
            var factories = new ProvisioningStepTests.Factories();
            BusinessProcessor.Initialise(new PackageProcessor(false, null, "Tests", "1.0", null, null, null, builtIn, custom, "3.19.2003.0", null,
                _folder + "export", _folder + "output", _folder + "licence", _folder, _folder + "payload", _folder + "destination", _folder + "configuration",
                factories, factories), factories, factories);
        }

        public void Dispose()
        {
            InMemoryFarm.Clear();
            Directory.Delete(_folder, true);
        }

        [Fact]
        public void MenuResponse_OffersTheEnabledOptionsForASite_AndTheMatchingTemplateOnesForALibrary()
        {
            var site = new SpItem(SpScope.Site, _department.Url, _department.Url, "http://sp.test");
            var library = new SpItem(SpScope.SiteList, _department.Url + "/Shared Documents", _department.Url, "http://sp.test");

            var siteResponse = BusinessProcessor.GetMenuResponse(new UIMenuContext(MenuKeys.AddSiteFeatures, UIOptionType.Provision, SpScope.Site, "Add Site Components", "AddSite"), site);
            var libraryResponse = BusinessProcessor.GetMenuResponse(new UIMenuContext(MenuKeys.AddLibraryFeatures, UIOptionType.Provision, SpScope.List, "Add Library Components", "AddLibrary"), library);

            Assert.True(siteResponse.Successful, siteResponse.ErrorMessage);
            Assert.Equal(new[] { "NEWS" }, siteResponse.MenuItem.Options.Select(option => option.Key));
            Assert.True(libraryResponse.Successful, libraryResponse.ErrorMessage);
            Assert.Equal(new[] { "COLUMNS" }, libraryResponse.MenuItem.Options.Select(option => option.Key));
            Assert.Equal("Add Library Components", libraryResponse.GetTitle());
        }

        [Fact]
        public void MenuResponse_TakesTheCustomPackageKeyOfAnOptionThatHasNone()
        {
            System.IO.File.WriteAllText(_folder + "ui_FilePath.xml", ProvisioningTestKey.Sign(Menus.Replace("<Option Key=\"NEWS\" PackageKey=\"TEST\"", "<Option Key=\"NEWS\"")));
            System.IO.File.WriteAllText(_folder + "custom_ui_FilePath.xml", ProvisioningTestKey.Sign(
                "<Menus><Menu Key=\"ADD_SITE_FEATURES\"><Option Key=\"NEWS\" PackageKey=\"TEST\" /></Menu></Menus>"));
            var site = new SpItem(SpScope.Site, _department.Url, _department.Url, "http://sp.test");

            var response = BusinessProcessor.GetMenuResponse(new UIMenuContext(MenuKeys.AddSiteFeatures, UIOptionType.Provision, SpScope.Site, "Add Site Components", "AddSite"), site);

            Assert.True(response.Successful, response.ErrorMessage);
            Assert.Equal("TEST", response.MenuItem.Options.Single(option => option.Key == "NEWS").PackageKey);
        }

        [Fact]
        public void MenuResponse_ForAKeyUIXmlLacks_IsAnErrorWithTheFallbackTitle()
        {
            var response = BusinessProcessor.GetMenuResponse(new UIMenuContext(MenuKeys.CreateTeam, UIOptionType.Command, SpScope.WebApplication, "New Team", "NewTeam"));

            Assert.False(response.Successful);
            Assert.Contains(MenuKeys.CreateTeam, response.ErrorMessage);
            Assert.Equal("New Team", response.GetTitle());
        }

        [Fact]
        public void ExportOfALibrary_WritesTheZipAndLog_NamingThePartsThatFailed()
        {
            var library = new SpItem(SpScope.SiteList, _department.Url + "/Shared Documents", _department.Url, "http://sp.test");

            BusinessProcessor.Execute_Export_Async(library, 1).GetAwaiter().GetResult();

            string log = System.IO.File.ReadAllText(Directory.GetFiles(_folder + "export", "Export_*_Log.txt").Single());
            Assert.Single(Directory.GetFiles(_folder + "export", "Export_*.zip"));
            Assert.Contains("Site Url: " + _department.Url, log);
            Assert.Contains("PnP Get Template Export failed", log);
            Assert.Contains("Unsupported SpItem.ItemSpScope of 'SiteList'", log);
        }
    }

    /// <summary>
    /// "Add Web Application Components" on a SharePoint Online web application node, against the in-memory farm (with modern
    /// authentication off, AuthenticationManager hands out plain contexts).
    /// </summary>
    public class WebApplicationComponentsTests : IClassFixture<AadAuthServiceStandIn>, IClassFixture<RegistryServiceStandIn>, IDisposable
    {
        private const string WebApplicationUrl = "https://contoso.sharepoint.com";

        private sealed class WebApplication : IDMFTreeViewItem
        {
            public TreeItemTypes BaseItemType => TreeItemTypes.WebApplication;
            public string Path => WebApplicationUrl;
            public string WebUrl => Path;
            public string WebAppUrl => Path;
            public Guid ID { get; } = Guid.NewGuid();
            public bool CanNavigate => true;
            public string Description => null;
            public RallaVik.DMF.Extensibility.BasePermissions EffectiveBasePermissions => RallaVik.DMF.Extensibility.BasePermissions.EmptyMask;
            public bool HasChildren => true;
            public bool HasNewContent => false;
            public bool IsExpanded => false;
            public bool IsFiltered => false;
            public bool IsPushFavourite => false;
            public bool IsSelected => true;
            public System.Windows.Controls.TreeViewItem Item => null;
            public DateTime LastAccessed => DateTime.Now;
            public bool LimitedAccess => false;
            public string Name => "contoso";
            public IDMFTreeViewItem Parent => null;
            public IServer Server => null;
            public IEnumerable<IDMFTreeViewItem> Children => Enumerable.Empty<IDMFTreeViewItem>();
            public IDMFTreeViewItem Copy() => this;
        }

        /// <summary>The tree with a web application node selected (a new one each time, so no earlier answer is cached for it).</summary>
        private sealed class TreeElement : System.Windows.UIElement, IDMFTreeView
        {
            public bool IsFromDialog => false;
            public TreeModes Mode => TreeModes.SharePoint;
            public void RefreshSelectedItem() { }
            public IDMFTreeViewItem SelectedItem { get; } = new WebApplication();
            public System.Windows.Controls.TreeView TreeView => null;
            public void SetMode(TreeModes mode, string navigateLocation = "") { }
        }

        public WebApplicationComponentsTests(RegistryServiceStandIn registry)
        {
            registry.Options.EnableModernAuthentication.Value = false;
            // pack: URIs (the commands' icons) are known once the host's application type is, as in WPF
            _ = System.IO.Packaging.PackUriHelper.UriSchemePack;
            InMemoryFarm.Clear();
            InMemoryFarm.AddSite(WebApplicationUrl, "Contoso", "STS#3");
        }

        public void Dispose()
        {
            InMemoryFarm.CurrentUserPermissions = Microsoft.SharePoint.Client.BasePermissions.Full();
            InMemoryFarm.Clear();
        }

        private static void ReadOnlyUser()
        {
            var read = new Microsoft.SharePoint.Client.BasePermissions();
            read.Set(PermissionKind.Open);
            read.Set(PermissionKind.ViewListItems);
            InMemoryFarm.CurrentUserPermissions = read;
        }

        /// <summary>
        /// The command's check, which it runs in the background and keeps through the dispatcher (Dispatcher.BeginInvoke,
        /// which Mono does not implement, so the tree never sees its answer here): it is asked directly.
        /// </summary>
        private static bool CanAddWebApplicationComponents() =>
            (bool)typeof(AddWebApplicationComponentsCommand).GetMethod("CanAddWebApplicationComponents", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                .Invoke(new AddWebApplicationComponentsCommand(), new object[] { WebApplicationUrl });

        [Fact]
        public void AddWebApplicationComponentsCommand_IsAllowedOnlyToAUserWhoMayManagePermissionsThere()
        {
            Assert.True(CanAddWebApplicationComponents());
            ReadOnlyUser();
            Assert.False(CanAddWebApplicationComponents());
        }

        /// <summary>The older entry (the Provision menu's child), bound on the tree as the tree binds a plug-in command.</summary>
        private static bool AddWebApplicationFeaturesIsEnabled()
        {
            var command = new AddWebApplicationFeatures();
            var tree = new TreeElement();
            tree.CommandBindings.Add(new CommandBinding(command, command.CommandExecuted, command.CommandCanExecute));
            return command.CanExecute(null, tree);
        }

        [Fact]
        public void AddWebApplicationFeatures_IsEnabledOnlyForAUserWhoMayManageListsThere()
        {
            Assert.True(AddWebApplicationFeaturesIsEnabled());
            ReadOnlyUser();
            Assert.False(AddWebApplicationFeaturesIsEnabled());
        }
    }
}
