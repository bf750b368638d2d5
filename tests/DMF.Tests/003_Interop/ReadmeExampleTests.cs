using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Types;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using Xunit;

namespace DMF.Tests.Interop
{
    /// <summary>
    /// The README's example of the integration API, as a third-party program runs it beside the real local service, with a
    /// location built for the SharePoint stand-in's library "Documents" instead of the Save dialog's. It runs in an
    /// application domain of its own whose clients take the service's ports (DMF_LOCALSERVICE_PORT while the domain starts
    /// them), so that the test's other clients keep theirs.
    /// </summary>
    [Collection("Local service")]
    public class ReadmeExampleTests : IDisposable
    {
        private readonly LocalServiceFixture _service;

        public ReadmeExampleTests(LocalServiceFixture service) => _service = service;

        public void Dispose() => _service.CloseChannels();

        private static bool Unix => Path.DirectorySeparatorChar == '/';

        /// <summary>The example, in the client domain: each file uploaded with its Title, then its versions listed.</summary>
        private static void Example()
        {
            var domain = AppDomain.CurrentDomain;
            string farm = (string)domain.GetData("farm"), library = farm + "/sites/team/Shared Documents/Reports";
            var lines = new List<string>();
            foreach (string file in (string[])domain.GetData("files"))
            {
                var location = new miveRenFileLocation
                {
                    Server = DMFUtility.GetServer(farm), Site = farm + "/sites/team", ListName = "Documents", ListFullUrl = library,
                    FileName = Path.GetFileName(file), FullUrl = library + "/" + Path.GetFileName(file),
                };
                var properties = new miveRenFileProperties();
                properties.Add(new miveRenFileProperty { Name = "Title", Type = "Text", Value = Path.GetFileNameWithoutExtension(file) });
                new DMFFileUploader().UploadFileAsync(location, properties, file).Wait();
                foreach (miveRenFileVersion v in new DMFFileInfoRetriever(location.Server).GetFileVersions(new Uri(location.FullUrl), "", ""))
                    lines.Add($"{location.FileName} {v.Number} {v.CreatedBy} {v.Size}");
            }
            domain.SetData("versions", lines.ToArray());
        }

        [Fact]
        public void TwoFilesAreUploadedWithTheirTitles_AndTheirVersionsRead()
        {
            if (!Unix) return;
            _service.RegisterSharePointStandIn();
            // Under Mono the confirmation window cannot open: the user has turned it off for good saves.
            var registry = _service.Registry();
            var options = registry.GetUserOptions();
            options.InformOfGoodSave.Value = false;
            registry.SaveUserOptions(options);
            string folder = ProgramRunner.NewFolder();
            var files = new[] { "Minutes March.txt", "Agenda April.txt" }.Select(name => Path.Combine(folder, name)).ToArray();
            foreach (string file in files)
                File.WriteAllText(file, "Notes of " + Path.GetFileNameWithoutExtension(file));

            string port = Environment.GetEnvironmentVariable("DMF_LOCALSERVICE_PORT");
            var domain = AppDomain.CreateDomain("Third-party program", null, AppDomain.CurrentDomain.SetupInformation);
            using (var serviceNamesake = ProgramRunner.StartLocalServiceNamesake())
            {
                try
                {
                    Environment.SetEnvironmentVariable("DMF_LOCALSERVICE_PORT", LocalServiceFixture.BasePort.ToString());
                    domain.SetData("farm", _service.SharePointUrl);
                    domain.SetData("files", files);
                    domain.DoCallBack(Example);
                    Assert.Equal(new[] { "Minutes March.txt 1.0 Stand-in User 22", "Agenda April.txt 1.0 Stand-in User 21" }, (string[])domain.GetData("versions"));
                }
                finally
                {
                    Environment.SetEnvironmentVariable("DMF_LOCALSERVICE_PORT", port);
                    serviceNamesake.Kill();
                    AppDomain.Unload(domain);
                }
            }

            var query = new XmlDocument();
            query.LoadXml("<QueryOptions><Folder>sites/team/Shared Documents/Reports</Folder></QueryOptions>");
            var rows = _service.Channel<IListsService>("PipeListServiceProxy").GetListItems(_service.SharePointUrl + "/sites/team/Shared Documents/Reports", "Documents", "", null, null, "",
                query.DocumentElement, "").SelectNodes("//*[local-name()='row']").Cast<XmlElement>();
            var titles = rows.ToDictionary(r => r.GetAttribute("ows_FileLeafRef").Split('#')[1], r => r.GetAttribute("ows_Title"));
            Assert.Equal("Minutes March", titles["Minutes March.txt"]);
            Assert.Equal("Agenda April", titles["Agenda April.txt"]);
        }
    }
}
