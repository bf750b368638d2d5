using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Xml.Linq;
using Microsoft.Office.Core;
using RallaVik.DMF.Office;
using RallaVik.DMF.Office.AddIns;
using RallaVik.DMF.Office.Extensibility;
using RallaVik.DMF.Office.Extensibility.Word;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.Types;
using Xunit;
using Word = Microsoft.Office.Interop.Word;

namespace DMF.Tests
{
    /// <summary>
    /// 022's Office integration on the in-memory Word stand-in: column values written into a document, the Word
    /// add-in handing out its automation service, and task outcomes relayed to a remote completion source.
    /// </summary>
    public class OfficeTests
    {
        private const string SourceId = "2D1C3A4B-0000-4000-8000-00000000C0DE";
        private const string PropertiesNs = "http://schemas.microsoft.com/office/2006/metadata/properties";

        private sealed class RemoteTaskCompletionSource : IRemoteTaskCompletionSource
        {
            private readonly TaskCompletionSource<object> _tcs = new TaskCompletionSource<object>();

            public Task Task => _tcs.Task;
            public Task<object> Result => _tcs.Task;
            public void SetCanceled() => _tcs.SetCanceled();
            public void SetException(Exception[] exception) => _tcs.SetException(exception);
            public void SetResult(object result) => _tcs.SetResult(result);
        }

        /// <summary>The user options come from a folder of their own, as in the local service.</summary>
        public OfficeTests()
        {
            DMFUtilities.DMFSettings.Current = new UserOptions(ProgramRunner.NewFolder());
        }

        private static string FieldXml(string type, string name, string extra = "", string children = "") =>
            $"<Field ID='{{{Guid.NewGuid()}}}' Type='{type}' Name='{name}' DisplayName='{name}' SourceID='{{{SourceId}}}' {extra}>{children}</Field>";

        private static FieldValue Column(string type, string name, string value) => new FieldValue(new Field(FieldXml(type, name)), value);

        /// <summary>SharePointProperties.Apply (internal) as the save calls it.</summary>
        private static void Apply(IDmfOfficeFile file, List<FieldValue> values, CultureInfo culture, miveRenContentType contentType = null)
        {
            var apply = typeof(DmfWordDocument).Assembly.GetType("RallaVik.DMF.Office.SharePointProperties")
                .GetMethod("Apply", BindingFlags.Static | BindingFlags.NonPublic);
            apply.Invoke(null, new object[] { file, ".docx", ".docx", values, "https://sp.example/sites/legal/Contracts", contentType, null, "https://sp.example/sites/legal", culture });
        }

        [Fact]
        public void Apply_WritesColumnValues_IntoCustomPropertiesAndPropertiesPart()
        {
            var word = new Word.ApplicationClass();
            var document = (Word.DocumentClass)word.Documents.Open($"https://sp.example/sites/legal/Contracts/{Guid.NewGuid():N}.docx");
            var contentType = new miveRenContentType("<ContentType ID='0x010100AB' Name='Contract' Version='3'><Fields>" +
                FieldXml("Text", "Client") + FieldXml("Boolean", "Signed") + FieldXml("Number", "Amount") + FieldXml("DateTime", "Due") +
                FieldXml("MultiChoice", "Region", children: "<CHOICES><CHOICE>North</CHOICE><CHOICE>South</CHOICE><CHOICE>West</CHOICE></CHOICES>") +
                FieldXml("Lookup", "Matter", "List='{0F6D5E4C-0000-4000-8000-000000000001}' ShowField='Title'") +
                "</Fields></ContentType>", (miveRenSite)null);
            var typed = new[] { "Contoso & Co", "yes", "1.234,5", "2024-03-01T10:00:00Z", ";#North;#South;#", "7;#Merger" };
            var values = contentType.Fields.Select((field, i) => new FieldValue(field, typed[i])).ToList();

            using (var file = new DmfWordDocument(document))
                Apply(file, values, new CultureInfo("de-DE"), contentType);

            string Custom(string name) => Convert.ToString(document.CustomProperties[name].Value);
            Assert.Equal("Contoso & Co", Custom("Client"));
            Assert.Equal("true", Custom("Signed"));
            Assert.Equal("1234.5", Custom("Amount"));
            Assert.Equal("2024-03-01T10:00:00Z", Custom("Due"));
            Assert.Equal("7", Custom("Matter"));

            // The content type's schema part comes with the properties part; it lists the columns it promotes.
            Assert.Equal(2, document.CustomXMLParts.Count);
            var schema = XElement.Parse(Assert.Single(document.CustomXMLParts.SelectByNamespace("http://schemas.microsoft.com/office/2006/metadata/contentType").Cast<CustomXMLPart>()).DocumentElement.XML);
            Assert.Equal("Contract", (string)schema.Attribute(XName.Get("contentTypeName", "http://schemas.microsoft.com/office/2006/metadata/properties/metaAttributes")));
            Assert.Contains(schema.Descendants(), e => (string)e.Attribute("name") == "Amount");
            var part = Assert.Single(document.CustomXMLParts.SelectByNamespace(PropertiesNs).Cast<CustomXMLPart>());
            var properties = XElement.Parse(part.DocumentElement.XML);
            Assert.Equal(XName.Get("properties", PropertiesNs), properties.Name);
            XNamespace ns = SourceId;
            var management = properties.Element("documentManagement");
            Assert.Equal("Contoso & Co", (string)management.Element(ns + "Client"));
            Assert.Equal("true", (string)management.Element(ns + "Signed"));
            Assert.Equal("1234.5", (string)management.Element(ns + "Amount"));
            Assert.Equal("2024-03-01T10:00:00Z", (string)management.Element(ns + "Due"));
            Assert.Equal(new[] { "North", "South" }, management.Element(ns + "Region").Elements(ns + "Value").Select(v => v.Value));
            Assert.Equal("7", (string)management.Element(ns + "Matter"));
        }

        [Fact]
        public void Apply_ReplacesThePropertiesPart_AndEmptyValuesAreNil()
        {
            var word = new Word.ApplicationClass();
            var document = (Word.DocumentClass)word.Documents.Open($"https://sp.example/sites/legal/Contracts/{Guid.NewGuid():N}.docx");
            using (var file = new DmfWordDocument(document))
            {
                Apply(file, new List<FieldValue> { Column("Text", "Client", "Fabrikam") }, CultureInfo.InvariantCulture);
                Apply(file, new List<FieldValue> { Column("Text", "Client", ""), Column("Number", "Amount", "not a number") }, CultureInfo.InvariantCulture);
            }

            var management = XElement.Parse(Assert.Single(document.CustomXMLParts.Cast<CustomXMLPart>()).DocumentElement.XML).Element("documentManagement");
            XNamespace xsi = "http://www.w3.org/2001/XMLSchema-instance";
            XNamespace ns = SourceId;
            Assert.Equal("true", (string)management.Element(ns + "Client").Attribute(xsi + "nil"));
            Assert.Equal("true", (string)management.Element(ns + "Amount").Attribute(xsi + "nil"));
            Assert.Equal("", Convert.ToString(document.CustomProperties["Client"].Value));
        }

        [Fact]
        public void WordAddIn_Connected_HandsOutDocumentAutomationService()
        {
            var word = new Word.ApplicationClass();
            var url = $"https://sp.example/sites/legal/Contracts/{Guid.NewGuid():N}.docx";
            word.Documents.Open(url);
            var comAddIn = new COMAddInClass("RallaVik.DMF.Word", new WordAddIn(), word);
            ((COMAddInsClass)word.COMAddIns).Add(comAddIn);

            comAddIn.Connect = true;

            // Found the way 018's CreateNewDocument finds it: by ProgId among the application's COM add-ins.
            var found = word.COMAddIns.OfType<COMAddIn>().Single(a => a.ProgId == "RallaVik.DMF.Word");
            var service = Assert.IsAssignableFrom<DmfDocumentAutomationService>(found.Object);
            string before = null;
            service.DocumentBeforeDmfSave += (Word.Document doc, ref bool cancel) =>
            {
                before = doc.FullName;
                cancel = true;
            };
            var tcs = new RemoteTaskCompletionSource();
            var properties = new Hashtable();
            service.SaveAsAsync(ref properties, url, tcs: tcs);
            Assert.True(tcs.Result.Wait(TimeSpan.FromSeconds(10)));
            Assert.Equal(false, tcs.Result.Result);
            Assert.Equal(url, before);

            comAddIn.Connect = false;
            Assert.False(comAddIn.Connect);
        }

        [Fact]
        public void RemoteTaskContinuation_RelaysResultAndFault()
        {
            var result = new RemoteTaskCompletionSource();
            TaskUtility.RemoteTaskContinuation(Task.FromResult(42), result);
            Assert.Equal(42, result.Result.Result);

            var fault = new RemoteTaskCompletionSource();
            var failed = new TaskCompletionSource<bool>();
            failed.SetException(new InvalidOperationException("save failed"));
            TaskUtility.RemoteTaskContinuation(failed.Task, fault);
            Assert.True(fault.Task.IsFaulted);
            var relayed = Assert.Single(fault.Task.Exception.InnerExceptions);
            Assert.Equal("save failed", Assert.IsType<InvalidOperationException>(relayed).Message);
        }
    }
}
