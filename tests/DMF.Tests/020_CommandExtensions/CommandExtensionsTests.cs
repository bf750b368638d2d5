using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using DMF.Tests.WPFExtensions;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.CommandExtensions.MergeFiles.ExtensionCache;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.Utilities;
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Utilities;
using Xunit;

namespace DMF.Tests.CommandExtensions
{
    /// <summary>
    /// The plug-in pack as the host finds it (bin/Extensions, the licences asked of the local service, which grants none), and
    /// its new-library configuration. Under Mono its commands load through the PresentationCore stand-in.
    /// </summary>
    public class CommandExtensionsTests : IClassFixture<ExtensionLicenceServiceStandIn>, IClassFixture<AadAuthServiceStandIn>, IClassFixture<RegistryServiceStandIn>
    {
        private readonly ExtensionLicenceServiceStandIn _licences;

        public CommandExtensionsTests(ExtensionLicenceServiceStandIn licences) => _licences = licences;

        [ImportMany]
        public IEnumerable<Lazy<IMetadataProvider, IDictionary<string, object>>> MetadataProviders { get; set; }

        [ImportMany]
        public IEnumerable<Lazy<IExternalItemCommandDefinition, IDictionary<string, object>>> ItemCommands { get; set; }

        [ImportMany]
        public IEnumerable<Lazy<IExternalTreeCommandDefinition, IDictionary<string, object>>> TreeCommands { get; set; }

        /// <summary>The host's file list as its item commands see it: the element their bindings sit on, with its selection.</summary>
        private sealed class FileListElement : System.Windows.UIElement, IDMFFileList
        {
            public FileListElement(params IDMFFileListItem[] selected) => SelectedItems = selected;
            public IDMFFileListItemCollection Items => null;
            public IEnumerable<IDMFFileListItem> SelectedItems { get; }
            public bool DisableOpen { get; set; }
            public void RefreshFiles() { }
        }

        private static string[] Names<T>(IEnumerable<T> commands) =>
            commands.Where(c => c.GetType().Assembly.GetName().Name == "RallaVik.DMF.CommandExtensions").Select(c => c.GetType().Name).OrderBy(n => n).ToArray();

        /// <summary>
        /// The unlicensed commands load (the licensed ones are refused), and "Merge Files / Add files to merge", bound on the
        /// file list as the host binds it, downloads the selected file from the farm into the merge list.
        /// </summary>
        [Fact]
        public async Task TheHost_LoadsTheUnlicensedCommands_AndAddToMergeFetchesTheSelectedFile()
        {
            DMFApplication.InitialiseStrings();
            ExtensibilityUtility.SatisfyImportsOnce(this);

            var itemCommands = ItemCommands.GetSupportedImports().ToList();
            Assert.Equal(new[] { "ContentApprovalCommand", "MergeCommand", "SendAsPdfCommand" }, Names(itemCommands));
            Assert.Equal(new[] { "CreateDocSetMenuCommand" }, Names(TreeCommands.GetSupportedImports()));
            Assert.Contains(_licences.Asked, t => t.StartsWith("RallaVik.DMF.CommandExtensions.NewLibrary.TreeCommands.NewLibraryCommand,"));

            string cacheFolder = RallaVik.DMF.CommandExtensions.MergeFiles.Internal.FilePaths.TempDirectory;
            if (Directory.Exists(cacheFolder)) Directory.Delete(cacheFolder, true);
            Site site = InMemoryFarm.AddSite("http://merge.test", "Home", "STS#3");
            site.RootWeb.Lists.Add(new ListCreationInformation { Title = "Documents", TemplateType = 101 })
                .RootFolder.Files.Add(new FileCreationInformation { Url = "Lease.docx", Content = new byte[] { 1, 2, 3 } });
            try
            {
                var add = Assert.Single(itemCommands.Single(c => c is RallaVik.DMF.CommandExtensions.MergeFiles.FileListCommands.MergeCommand).Children,
                    c => c.Command.Name == "AddToMergeCommand");
                var fileList = new FileListElement(new RallaVik.DMF.Types.FileListItem { FullFilePath = "http://merge.test/Documents/Lease.docx", SitePath = "http://merge.test" });
                fileList.CommandBindings.Add(new CommandBinding(add.Command, add.CommandExecuted, add.CommandCanExecute));

                Assert.True(((RoutedCommand)add.Command).CanExecute(null, fileList));
                ((RoutedCommand)add.Command).Execute(null, fileList);

                var merged = new List<RallaVik.DMF.CommandExtensions.MergeFiles.Model.LocalFile>();
                for (int i = 0; i < 300 && merged.Count == 0; i++)
                {
                    await Task.Delay(100);
                    merged = await MergeFilesCache.GetLocalFilesAsync();
                }
                var file = Assert.Single(merged);
                Assert.Equal("Lease.docx", file.Name);
                Assert.Equal(new byte[] { 1, 2, 3 }, System.IO.File.ReadAllBytes(file.FilePath));
            }
            finally
            {
                InMemoryFarm.Clear();
                if (Directory.Exists(cacheFolder)) Directory.Delete(cacheFolder, true);
            }
        }

        [Fact]
        public void TheHostCatalog_FindsTheMetadataProvider_WithItsMetadata()
        {
            ExtensibilityUtility.SatisfyImportsOnce(this);

            var provider = Assert.Single(MetadataProviders, i => (string)i.Metadata["Name"] == "Map Folder Name to Field Value").Metadata;
            Assert.Equal("1.0.14.0", provider["Version"]);
            Assert.Equal(false, provider["RequiresLicence"]);
            Assert.Equal(new[] { "Extensions\\MapFolderNameToFieldValue\\configuration.json.config" }, provider["ConfigurationFiles"]);
        }

        private const string Configuration = @"<NewLibraryConfiguration>
  <MenuLabel>New matter library</MenuLabel>
  <LibraryConfigurations>
    <LibraryConfiguration>
      <Name>Matters</Name>
      <SiteCollectionUrl>http://sp.test/sites/matters/</SiteCollectionUrl>
      <LibraryTypes>
        <LibraryType>
          <Name>Litigation</Name>
          <Label>Litigation matter</Label>
          <LibraryConfigurationType>LibraryNameSpecified</LibraryConfigurationType>
          <ExtendedProperties>
            {0}
            <Properties>
              <Property><Label>Partner</Label><SourceColumn>mvPartner</SourceColumn><DestinationColumn>mvLibraryPartner</DestinationColumn><Required>true</Required></Property>
            </Properties>
          </ExtendedProperties>
        </LibraryType>
      </LibraryTypes>
    </LibraryConfiguration>
  </LibraryConfigurations>
</NewLibraryConfiguration>";

        private static LibraryConfiguration Read(string listDisplayName)
        {
            var configuration = Serializer.DeserialiseString<NewLibraryConfiguration>(string.Format(Configuration, listDisplayName), false, "test", false);
            Assert.Equal("New matter library", configuration.MenuLabel);
            return Assert.Single(configuration.LibraryConfigurations);
        }

        [Fact]
        public void LibraryConfiguration_WithItsSettingsList_IsValid_AndNamesTheListAndTheUserProperty()
        {
            var library = Read("<ListDisplayName>Matter Settings</ListDisplayName>");
            var type = Assert.Single(library.LibraryTypes);
            Assert.Equal(RallaVik.DMF.CommandExtensions.Configurations.LibraryConfigurationType.LibraryNameSpecified, type.LibraryConfigurationType);

            Assert.True(CreateCommandUtility.IsValidLibraryConfiguration(library, out string listTitle, out var properties));

            Assert.Equal("matter settings", listTitle);
            var property = Assert.Single(properties);
            Assert.Equal("mvPartner", property.SourceColumn);
            Assert.True(property.Required);
        }

        [Fact]
        public void LibraryConfiguration_WithoutTheSettingsListName_IsInvalid()
        {
            var library = Read(string.Empty);

            Assert.False(CreateCommandUtility.IsValidLibraryConfiguration(library, out string listTitle, out var properties));

            Assert.Null(listTitle);
            Assert.Null(properties);
        }
    }
}
