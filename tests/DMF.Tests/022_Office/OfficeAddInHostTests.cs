using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using Xunit;

namespace DMF.Tests
{
    /// <summary>
    /// The Office add-ins as their hosts join them: WordAddInHost.exe (stand-in Word, Excel and PowerPoint connecting the
    /// add-ins, a client calling their automation services) saving into the SharePoint stand-in's library "Documents"
    /// through the real local service.
    /// </summary>
    [Collection("Local service")]
    public class OfficeAddInHostTests : IDisposable
    {
        private static (int ExitCode, string Output)? s_run;
        private readonly LocalServiceFixture _service;

        public OfficeAddInHostTests(LocalServiceFixture service) => _service = service;

        public void Dispose() => _service.CloseChannels();

        private static bool Unix => Path.DirectorySeparatorChar == '/';

        private string Library => _service.SharePointUrl + "/sites/team/Shared Documents";

        /// <summary>One run of the host for the three add-ins, saving to the library.</summary>
        private string HostOutput()
        {
            if (s_run == null)
            {
                _service.RegisterSharePointStandIn();
                s_run = ProgramRunner.Run(Path.Combine(ProgramRunner.OutputFolder, "WordAddInHost.exe"), "\"" + Library + "\"", new Dictionary<string, string>
                {
                    ["DMF_LOCALSERVICE_PORT"] = LocalServiceFixture.BasePort.ToString(),
                    ["WINDIR"] = _service.Shell,
                });
            }
            Assert.True(s_run.Value.ExitCode == 0, s_run.Value.Output);
            return s_run.Value.Output;
        }

        private XmlElement Item(string name)
        {
            var query = new XmlDocument();
            query.LoadXml("<QueryOptions><Folder>sites/team/Shared Documents</Folder></QueryOptions>");
            var items = _service.Channel<IListsService>("PipeListServiceProxy").GetListItems(Library, "Documents", "", null, null, "", query.DocumentElement, "");
            return items.SelectNodes("//*[local-name()='row']").Cast<XmlElement>().SingleOrDefault(r => r.GetAttribute("ows_FileLeafRef").EndsWith(";#" + name));
        }

        [Fact]
        public void TheWordAddInSavesANewDocumentToALocationWithItsTitle_AndChecksItOut()
        {
            if (!Unix) return;
            Assert.Contains("Word SaveAsAsync answered: True", HostOutput());

            var item = Item("Report.docx");
            Assert.NotNull(item);
            Assert.Equal("Report", item.GetAttribute("ows_Title"));
            // Only a checked-out file can be checked in.
            Assert.Equal("", _service.Channel<IDMFService>("PipeDMFServiceProxy").CheckInWithType(Library + "/Report.docx", "", "Checked in by the test", 1));
        }

        [Fact]
        public void TheExcelAddInsSaveOfAWorkbookReachesTheUpload()
        {
            if (!Unix) return;
            Assert.Contains("Excel SaveAsAsync answered: True", HostOutput());

            Assert.Equal("Budget", Item("Budget.xlsx")?.GetAttribute("ows_Title"));
        }

        [Fact]
        public void ThePowerPointAddInConnects_AndItsAutomationServiceAnswers()
        {
            if (!Unix) return;
            string output = HostOutput();

            Assert.Contains("Connected RallaVik.DMF.PowerPoint: RallaVik.DMF.Office.Extensibility.PowerPoint.DmfPresentationAutomationServiceClass", output);
            Assert.Contains("PresentationBeforeDmfSave: http://sharepoint.example/Shared Documents/Pitch.pptx (the client cancels)", output);
            Assert.Contains("PowerPoint SaveAsAsync answered: False", output);
        }
    }
}
