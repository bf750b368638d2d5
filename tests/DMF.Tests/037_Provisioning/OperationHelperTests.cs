using System;
using System.IO;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Utilities;
using RallaVik.Solutions.Provisioning.Utilities.Domain.Operation;
using RallaVik.Solutions.Provisioning.Utilities.Helpers;
using Xunit;

namespace DMF.Tests.Provisioning
{
    public class OperationHelperTests
    {
        /// <summary>Keeps the request the helper sends; every other call is not expected here.</summary>
        private class RecordingClient : IProvisioningClient
        {
            public object Request;
            private IResult Keep(object request) { Request = request; return null; }
            public IResult AddToList(ISpAddToList addToList) => Keep(addToList);
            public IResult AddToSite(ISpAddToSite addToSite) => Keep(addToSite);
            public IResult AddToSiteCollection(ISpAddToSiteCollection addToSiteCollection) => Keep(addToSiteCollection);
            public IResult CreateList(ISpList list) => Keep(list);
            public IResult CreateSite(ISpSite site) => Keep(site);
            public IResult CreateSiteCollection(ISpSiteCollection siteCollection) => Keep(siteCollection);
            public IResult CreateTeam(ITmTeam team) => Keep(team);
            public IResult CreateChannel(ITmChannel channel) => Keep(channel);
            public IResult CreateDocumentSet(IDocumentSet documentSet) => Keep(documentSet);
            public ILanguage[] GetLanguages() => throw new NotSupportedException();
            public ILocale[] GetLocales() => throw new NotSupportedException();
            public ISiteTemplate[] GetSiteTemplates() => throw new NotSupportedException();
            public ITimezone[] GetTimezones() => throw new NotSupportedException();
            public ILicenceCheckResult CheckLicence(string url) => throw new NotSupportedException();
            public IConfigurationCheckResult CheckConfiguration() => throw new NotSupportedException();
        }

        private static OperationArguments Arguments(OperationType type, params string[] nameValues)
        {
            var arguments = new OperationArguments(type);
            for (int i = 0; i < nameValues.Length; i += 2)
            {
                arguments.AddArgument(new OperationArgument("-" + nameValues[i], nameValues[i + 1]));
            }
            return arguments;
        }

        [Fact]
        public void CreateSiteCollection_TurnsTheArgumentsIntoTheRequest()
        {
            var client = new RecordingClient();
            OperationHelper.ProcessOperation(client, Arguments(OperationType.CreateSiteCollection,
                "OptionKey", "OPT", "PackageKey", "PKG", "Url", "https://t/sites/a", "SiteTemplate", "STS#3",
                "TimezoneId", "2", "LanguageId", "1033", "Storage", " 200 ", "Administrators", "a@t; ;b@t", "IncludeList", "1"));

            var request = Assert.IsAssignableFrom<ISpSiteCollection>(client.Request);
            Assert.Equal(("OPT", "PKG", 200u, 1033u, true), (request.OptionKey, request.PackageKey, request.StorageInGigabytes, request.LanguageId, request.IncludeList));
            Assert.Equal(new[] { "a@t", "b@t" }, request.Administrators);
        }

        [Theory]
        [InlineData("LanguageId", "1023", "greater than or equal to 1024")]
        [InlineData("LanguageId", "10267", "less than or equal to 10266")]
        [InlineData("LanguageId", "en", "Invalid integer")]
        [InlineData("Title", " ", "cannot have an empty value")]
        [InlineData("Url", null, "has not been provided")]
        public void CreateSite_RejectsBadValues(string name, string value, string message)
        {
            var values = new System.Collections.Generic.List<string> { "OptionKey", "O", "PackageKey", "P", "Url", "https://t/s", "LanguageId", "1033", "Title", "T" };
            int index = values.IndexOf(name);
            values.RemoveRange(index, 2);
            if (value != null)
            {
                values.AddRange(new[] { name, value });
            }
            var client = new RecordingClient();

            var ex = Assert.Throws<ArgumentException>(() => OperationHelper.ProcessOperation(client, Arguments(OperationType.CreateSite, values.ToArray())));
            Assert.Contains(message, ex.Message);
            Assert.Null(client.Request);
        }

        [Fact]
        public void Booleans_AcceptTrueFalseOneZero_AndRejectOtherText()
        {
            var arguments = Arguments(OperationType.AddToSiteCollection, "A", "TRUE", "B", "0", "C", "yes");
            Assert.Equal(true, arguments.GetNullableBooleanProperty("A", false));
            Assert.Equal(false, arguments.GetNullableBooleanProperty("B", false));
            Assert.Null(arguments.GetNullableBooleanProperty("D", false));
            Assert.Throws<ArgumentException>(() => arguments.GetNullableBooleanProperty("C", false));
        }

        [Fact]
        public void CreateDocumentSet_ReadsColumnValuesFromTheXmlFile_ArgumentsWin()
        {
            string file = Path.GetTempFileName();
            try
            {
                File.WriteAllText(file, "<DocumentSet><Properties><Column Name=\"Client\" Value=\"Contoso\" /><Column Name=\"Year\" Value=\"2024\" /></Properties></DocumentSet>");
                var client = new RecordingClient();
                OperationHelper.ProcessOperation(client, Arguments(OperationType.CreateDocumentSet, "OptionKey", "O", "PackageKey", "P",
                    "Url", "https://t/s/Lib", "Name", "Case 1", "ParentContentTypeId", "0x0120D520", "FilePath", file, "Components", "A_LISTCONTENTS; ;B_LISTCONTENTS"));

                var request = Assert.IsAssignableFrom<IDocumentSet>(client.Request);
                Assert.Equal("Case 1", request.Name);
                Assert.Equal(new[] { "Client=Contoso", "Year=2024" }, Array.ConvertAll(request.ColumnValues, c => c.Name + "=" + c.Value));
                Assert.Equal(new[] { "A_LISTCONTENTS", "B_LISTCONTENTS" }, Array.ConvertAll(request.Components, c => c.Key));

                File.WriteAllText(file, "<DocumentSet><Properties>");
                var ex = Assert.Throws<UtilitiesException>(() => XmlFileHelper.ReadDocumentSetXmlFile(file));
                Assert.Contains(file, ex.Message);
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
