using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.ServiceModel;
using System.Xml;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Search;
using RallaVik.SharePoint.Types;
using Xunit;

namespace DMF.Tests
{
    /// <summary>The local service's jobs that go through the stand-in's SOAP services beyond browsing and check-in: list details, search, versions, move.</summary>
    public partial class SharePointJobsTests : IDisposable
    {
        public void Dispose() => _service.CloseChannels();

        [Fact]
        public void AnUploadReadsItsLibrarysDetailsAndContentTypesAndAMissingLibraryIsRefused()
        {
            if (!Unix) return;
            string listUrl = Url("/sites/team/Shared Documents");

            // as ListFileUploader.InitializeAsync and ContentTypeHelper read them
            var list = new miveRenList(Dmf.GetListDetailsFromURL(listUrl + "/Plans", false).FirstChild, listUrl);
            var ids = new miveRenContentTypeInfoCollection(_service.Channel<IListsService>("PipeListServiceProxy").GetListContentTypes(listUrl, list.Title, "", list.ParentWebURL));
            var contentTypes = miveRenContentType.CreateDictionaryOfContentTypes(Dmf.GetContentTypesByUrl(list.ParentWebURL, listUrl, list.Id.ToString(), null).OuterXml, list, null);

            Assert.Equal(("Documents", Url("/sites/team")), (list.Title, list.ParentWebURL));
            var document = contentTypes[ids.Items.Single(ct => ct.Id.StartsWith("0x0101")).Id];
            Assert.Equal(("Document", "Title"), (document.Name, document.Fields.Single().InternalName));
            Assert.Contains("List does not exist", Assert.ThrowsAny<FaultException>(() => Dmf.GetListDetailsFromURL(Url("/sites/team/Missing"), false)).Message);
        }

        [Fact]
        public void ASearchWithRefinersSortAndLocationFindsAnUploadedFileByAColumnValue()
        {
            if (!Unix) return;
            Upload("/sites/team/Shared Documents/Plans/2024/", "Audit.txt", "Audit of 2025", "Compliance audit");
            var mask = new SearchMask { ServerLocation = Url("/sites/team"), Controls = new List<ISearchControlDefinition> { new AdvancedBooleanSearchControlDef { Name = "Keywords", Value = "FREETEXT(DEFAULTPROPERTIES, 'compliance')" } } };
            string sql = QueryProcessing.ToSQL(mask.ServerLocation, mask);

            var results = _service.Channel<ILocalDMFServiceNoCallBack>("PipeDMFCache").SearchSPRefinersAndSortingLocation(new SearchFilter(mask, 100, mask.ServerLocation),
                mask.ServerLocation, sql, false, false, 0, 100, "FileType,Author", "", "write-", Url("/sites/team/Shared Documents/Plans"), out string raw);

            Assert.Equal(Url("/sites/team/Shared Documents/Plans/2024/Audit.txt"), Assert.Single(results.ItemsCollection).FullFilePath);
            Assert.Contains("resultCount=\"1\"", raw);
        }

        [Fact]
        public void AnOlderVersionIsRestored()
        {
            if (!Unix) return;
            Upload("/sites/team/Shared Documents/Plans/2024/", "Agenda.txt", "First minutes", "Minutes");
            Upload("/sites/team/Shared Documents/Plans/2024/", "Agenda.txt", "Second minutes", "Minutes");
            string file = Url("/sites/team/Shared Documents/Plans/2024/Agenda.txt");

            var versions = new miveRenFileVersions(_service.Channel<IVersionsService>("PipeVersionServiceProxy").RestoreVersion(Url("/sites/team"), file, "1.0"), System.Globalization.CultureInfo.InvariantCulture);

            Assert.Equal(new[] { "3.0", "2.0", "1.0" }, versions.ToOrderedList().Select(v => v.Number));
            Assert.Equal("First minutes", new WebClient().DownloadString(file));
        }

        [Fact]
        public void AFileIsMovedToAnotherFolderAsTheFileListMovesIt()
        {
            if (!Unix) return;
            Upload("/sites/team/Shared Documents/Plans/2024/", "Draft.txt", "Draft", "Draft");
            string site = Url("/sites/team"), from = Url("/sites/team/Shared Documents/Plans/2024"), to = Url("/sites/team/Shared Documents/Plans");

            // as FileCopyMover does: both folders' list details, the items by path, then Move
            var source = new miveRenFolder(Dmf.GetListDetailsFromFileName(from, from), from, site);
            var destination = new miveRenFolder(Dmf.GetListDetailsFromFileName(to, to), to, site);
            var item = miveRenListItem.CreateFromXML(Dmf.GetListItemsFromPath(site, new Dictionary<string, string> { [from + "/Draft.txt"] = "" }, source.Id.ToString()).FirstChild);
            string result = Dmf.Move(source.siteURL, source.siteRelFolderURL, from + "/" + item.FileLeafRef, destination.siteURL, destination.siteRelFolderURL, destination.Title,
                item.FileLeafRef, false, true, "<properties/>");

            Assert.Equal("Succeeded", result);
            var lists = _service.Channel<IListsService>("PipeListServiceProxy");
            XmlElement Folder(string folder) => lists.GetListItems(Url(folder), "Documents", "", null, null, "", Xml($"<QueryOptions><Folder>{folder.TrimStart('/')}</Folder></QueryOptions>"), "");
            Assert.Contains("Draft.txt", Folder("/sites/team/Shared Documents/Plans").OuterXml);
            Assert.DoesNotContain("Draft.txt", Folder("/sites/team/Shared Documents/Plans/2024").OuterXml);
        }
    }
}
