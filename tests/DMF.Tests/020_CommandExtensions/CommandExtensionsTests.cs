using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Linq;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.Utilities;
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.DMF.WPFExtensions.Utilities;
using Xunit;

namespace DMF.Tests.CommandExtensions
{
    /// <summary>
    /// The plug-in pack as the host finds it, and its new-library configuration. Its commands derive from WPF's
    /// RoutedUICommand, which Mono lacks, so the host's catalog leaves them out here; they are followed through the code.
    /// </summary>
    public class CommandExtensionsTests
    {
        [ImportMany]
        public IEnumerable<Lazy<IMetadataProvider, IDictionary<string, object>>> MetadataProviders { get; set; }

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
