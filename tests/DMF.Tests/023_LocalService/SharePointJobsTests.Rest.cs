using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Models;
using miveRenFileVersions = RallaVik.SharePoint.Types.miveRenFileVersions;
using Xunit;

namespace DMF.Tests
{
    /// <summary>The local service's jobs that go through the stand-in's REST API (_api): the explorer's file list and the item operations.</summary>
    public partial class SharePointJobsTests
    {
        private ILocalDMFServiceNoCallBack _cache;

        /// <summary>One channel for the test (each holds one of the service's few sessions).</summary>
        private ILocalDMFServiceNoCallBack Cache => _cache ?? (_cache = _service.Channel<ILocalDMFServiceNoCallBack>("PipeDMFCache"));

        private miveRenList Documents() =>
            Cache.GetWebChildren(Cache.GetSites(_service.SharePointUrl).Single().RootWeb, true, true, true).OfType<miveRenList>().Single();

        /// <summary>The items of a folder of Documents as the explorer's file list asks for them (SharePointFileListData).</summary>
        private List<SPFileItem> FileList(string folder) =>
            Cache.GetLiteListItems(new SPListFilter(Url(folder), _service.SharePointUrl, Url("/sites/team")) { ListId = Documents().ID, PageSize = 100 }, false).ItemsCollection.Cast<SPFileItem>().ToList();

        [Fact]
        public void ALibrarysItemsAreListedWithTheirColumnValuesAndViews()
        {
            if (!Unix) return;
            Upload("/sites/team/Shared Documents/", "Agenda.txt", "Agenda of the week", "Weekly agenda");
            var filter = new SPListFilter(new ListVM(Documents())) { PageSize = 100 }; // as ListVM.CreateFilter makes it

            var items = Cache.GetLiteListItems(filter, false).ItemsCollection.Cast<SPFileItem>().ToList();
            var views = Cache.GetListViews(filter.WebUrl, filter.ListUrl, false);

            var folders = items.TakeWhile(i => i.IsFolder).Select(i => i.FileName).ToList(); // folders first (other tests may add some)
            Assert.Equal(new[] { "Plans", "Reports" }, folders.Intersect(new[] { "Plans", "Reports" }));
            Assert.Equal("Weekly agenda", items.Single(i => i.FileName == "Agenda.txt").Fields["Title"].Value);
            Assert.Equal("All Documents", Assert.Single(views).Title);
        }

        [Fact]
        public async Task AColumnsFilterChoicesAreItsValuesBelowTheLibrary()
        {
            if (!Unix) return;
            var filter = new SPListFilter(new ListVM(Documents())) { PageSize = 100 };
            var title = new RallaVik.SharePoint.Types.miveRenField { InternalName = "Title", DisplayName = "Title", Type = "Text" };

            var choices = (await Cache.GetFilterChoicesAsync(title, null, filter, RallaVik.DMF.ServiceTypes.Rest.ViewScope.RecursiveAll)).Select(c => c.Value).ToList();

            Assert.Contains("Yearly plan", choices); // Plans/Yearly plan.txt
            Assert.Equal(choices.Distinct(), choices);
        }

        [Fact]
        public void AFolderIsCreatedRenamedAndDeletedAsARelistingShows()
        {
            if (!Unix) return;
            string web = Url("/sites/team");

            var dmf = Dmf;

            Assert.True(Cache.CreateNewFolder(web, "/sites/team/Shared Documents/Plans/2024/Q1") > 0);
            Assert.Empty(dmf.ValidateLiteItems(web, Url("/sites/team/Shared Documents/Plans/2024/Q1"),
                new Dictionary<string, string[]> { ["FileLeafRef"] = new[] { "Quarter 1" }, ["Title"] = new[] { "First quarter" } }, "Q1"));
            Assert.True(Cache.CreateNewFolder(web, "/sites/team/Shared Documents/Plans/2024/Drafts") > 0);
            Assert.True(dmf.DeleteFileOrFolder(web, "/sites/team/Shared Documents/Plans/2024/Drafts", true));

            var folder = Assert.Single(FileList("/sites/team/Shared Documents/Plans/2024"), i => i.IsFolder);
            Assert.Equal(("Quarter 1", "First quarter"), (folder.FileName, folder.Fields["Title"].Value));
        }

        [Fact]
        public async Task AnOlderVersionIsDownloaded()
        {
            if (!Unix) return;
            Upload("/sites/team/Shared Documents/Plans/", "Notes.txt", "First notes", "Notes");
            Upload("/sites/team/Shared Documents/Plans/", "Notes.txt", "Second notes", "Notes");
            string local = Path.Combine(ProgramRunner.NewFolder(), "Notes 1.0.txt");

            var versions = new miveRenFileVersions(Dmf.GetVersionData(Url("/sites/team/Shared Documents/Plans/Notes.txt")), System.Globalization.CultureInfo.InvariantCulture);
            await _service.Channel<IDMFServiceAsync>("PipeDMFServiceAsyncProxy").DownloadFile(versions["1.0"].Uri.AbsoluteUri, local, Guid.NewGuid());

            Assert.Equal("First notes", File.ReadAllText(local));
        }

        [Fact]
        public void AWebsChildrenAreCounted()
        {
            if (!Unix) return;
            Assert.Equal(2, Cache.GetWebChildCount(Url("/sites/team"))); // the library Documents and the sub-site Projects
        }

        [Fact]
        public void DeletingWhatTheServerDoesNotHoldFails()
        {
            if (!Unix) return;
            Assert.False(Dmf.DeleteFileOrFolder(Url("/sites/team"), "/sites/team/Shared Documents/Missing.txt", false));
        }
    }
}
