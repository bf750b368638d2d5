using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using DMFSettings = DMFUtilities.DMFSettings;
using ServerCollection = DMFUtilities.ServerCollection;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Types;
using ServerType = RallaVik.DMF.ServiceTypes.ServerType;
using UserOptions = RallaVik.DMF.ServiceTypes.UserOptions;
using Xunit;
using Server = RallaVik.DMF.Interop.Types.Server;
using miveRenFileLocation = RallaVik.DMF.Interop.Types.miveRenFileLocation;

namespace DMF.Tests.Interop
{
    /// <summary>The third-party path of upload and versions: DMFFileUploader and DMFFileInfoRetriever through the local service.</summary>
    public class FileUploadTests : IClassFixture<VersionDataServiceStandIn>
    {
        private const string ListUrl = "http://sp.example/sites/a/Shared Documents";
        private readonly VersionDataServiceStandIn _service;
        private readonly Server _server;

        public FileUploadTests(VersionDataServiceStandIn service)
        {
            _service = service;
            var server = new RallaVik.DMF.ServiceTypes.Server
            {
                Title = "Example", path = new Uri("http://sp.example"), timeout = 30, ServerType = ServerType.GetServerType(4), IsLite = false,
            };
            var servers = new ServerCollection();
            servers.Add(server);
            ServerCollection.Current = servers;

            // A good save is not confirmed in a window: the options say so.
            var options = new UserOptions(ProgramRunner.NewFolder());
            options.InformOfGoodSave.Value = false;
            DMFSettings.Current = options;
            _server = Wrapper.Wrap<Server>(server);
        }

        private miveRenFileLocation Location(string fileName) => new miveRenFileLocation
        {
            Server = _server, Site = "http://sp.example/sites/a", ListName = "Documents", ListFullUrl = ListUrl,
            FileName = fileName, FullUrl = ListUrl + "/" + fileName,
        };

        [Fact]
        public async Task UploadFileAsync_SendsTheFileWithItsProperties_AndItsVersionsCanBeRead()
        {
            string file = Path.Combine(ProgramRunner.NewFolder(), "report.txt");
            File.WriteAllText(file, "quarterly");
            var properties = new miveRenFileProperties();
            properties.Add(new miveRenFileProperty { Name = "Title", Type = "Text", Value = "Q3 report" });

            var upload = Task.Run(() => new DMFFileUploader().UploadFileAsync(Location("report.txt"), properties, file));
            Assert.Same(upload, await Task.WhenAny(upload, Task.Delay(60000)));
            await upload;

            var job = _service.Uploads.Created.Single(j => j.UploadUrl == ListUrl + "/report.txt");
            Assert.Equal("Q3 report", job.XmlPropertyUpdates.SelectSingleNode("property[@name='Title']").InnerText);

            var versions = new DMFFileInfoRetriever(_server).GetFileVersions(new Uri(ListUrl + "/report.txt"), string.Empty, string.Empty);

            var version = Assert.Single(versions);
            Assert.Equal("1.0", version.Number);
            Assert.True(version.IsLatestVersion);
            Assert.Equal("1.0", versions.LatestVersion.Number);
            Assert.Equal("Test User", version.CreatedBy);
            Assert.Equal("Uploaded", version.Comments);
            Assert.Equal(new FileInfo(job.SourceUrlOrPath).Length, version.Size);
            Assert.Equal(new Uri(ListUrl + "/report.txt"), version.Uri);
            Assert.True(versions.VersioningEnabled);
        }

        [Fact]
        public void GetFileVersions_OfAFileTheServiceDoesNotHold_ThrowsWithTheServiceError()
        {
            var error = Assert.ThrowsAny<Exception>(() =>
                new DMFFileInfoRetriever(_server).GetFileVersions(new Uri(ListUrl + "/missing.txt"), string.Empty, string.Empty));

            Assert.Equal("Error occured in thread.", error.Message);
            Assert.IsAssignableFrom<System.ServiceModel.FaultException>(error.InnerException);
        }

        [Fact]
        public async Task UploadFilesAsync_WithoutProperties_IsRefusedBeforeAnyUpload()
        {
            int before = _service.Uploads.Created.Count;

            await Assert.ThrowsAsync<ArgumentException>(() => new DMFFileUploader().UploadFilesAsync(Location("a.txt"), null, new[] { "a.txt" }));

            Assert.Equal(before, _service.Uploads.Created.Count);
        }
    }
}
