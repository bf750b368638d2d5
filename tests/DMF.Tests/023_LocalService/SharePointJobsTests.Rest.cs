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
            Assert.Equal(new[] { "All Documents", "By Title" }, views.Select(v => v.Title));
        }

        [Fact]
        public void AGroupedViewsGroupsAreCountedAndAGroupsItemsListed()
        {
            if (!Unix) return;
            Upload("/sites/team/Shared Documents/", "Minutes March.txt", "March", "Minutes");
            Upload("/sites/team/Shared Documents/", "Minutes April.txt", "April", "Minutes");
            var filter = new SPListFilter(new ListVM(Documents())) { PageSize = 100, ViewName = "By Title" }; // the example's view grouped by Title

            var items = Cache.GetLiteListItems(filter, false);
            var minutes = Assert.Single(items.GroupBy.GroupByItems, g => g.Name == "Minutes");
            items = Cache.GetLiteListItemsByGroupByName(items, filter, minutes, 1, false, true);

            Assert.Equal("2", minutes.ItemCount);
            Assert.Equal(new[] { "Minutes April.txt", "Minutes March.txt" }, items.ItemsCollection.OfType<SPFileItem>().Select(i => i.FileName).OrderBy(n => n));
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
        public async Task FilterChoicesInTheOtherColumnsFiltersAreMarked()
        {
            if (!Unix) return;
            var title = new RallaVik.SharePoint.Types.miveRenField { InternalName = "Title", DisplayName = "Title", Type = "Text" };
            var name = new RallaVik.SharePoint.Types.miveRenField { InternalName = "FileLeafRef", DisplayName = "Name", Type = "File" };
            var filter = new SPListFilter(new ListVM(Documents())) { PageSize = 100, ColumnFilters = { new ColumnFilter("FileLeafRef", "Yearly") } };

            var choices = await Cache.GetFilterChoicesAsync(title, new[] { title, name }, filter, RallaVik.DMF.ServiceTypes.Rest.ViewScope.RecursiveAll);

            Assert.Contains(choices, c => !c.IsInFilteredResults); // the folders' empty Title at least
            Assert.Equal(new[] { "Yearly plan" }, choices.Where(c => c.IsInFilteredResults).Select(c => c.Value));
        }

        [Fact]
        public void TheHubSitesAreTheSiteCollectionsMarkedHub()
        {
            if (!Unix) return;
            var hub = Assert.Single(Cache.GetHubSites(_service.SharePointUrl, Guid.Empty, "", true));

            Assert.Equal(("Team Site", Url("/sites/team")), (hub.Title, hub.SiteUrl));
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
        public void SiteCollectionsAreFoundBySearch()
        {
            if (!Unix) return;
            var sites = Cache.GetSitesUsingSearch(_service.SharePointUrl, true, "tea", out int total);

            Assert.Equal((1, "Team Site", Url("/sites/team")), (total, Assert.Single(sites).DisplayText, sites[0].FullPathString));
        }

        [Fact]
        public void AWebsChildrenAreCounted()
        {
            if (!Unix) return;
            Assert.Equal(2, Cache.GetWebChildCount(Url("/sites/team"))); // the library Documents and the sub-site Projects
        }

        [Fact]
        public async Task ACheckOutIsDiscardedWithWhatWasSavedUnderIt()
        {
            if (!Unix) return;
            string file = Url("/sites/team/Shared Documents/Plans/2024/Draft.txt"), local = Path.Combine(ProgramRunner.NewFolder(), "Draft.txt");
            Upload("/sites/team/Shared Documents/Plans/2024/", "Draft.txt", "Checked-in text", "Draft");
            Dmf.CheckOut(file, "");
            Upload("/sites/team/Shared Documents/Plans/2024/", "Draft.txt", "Unwanted edit", "Draft");

            Assert.True(Cache.DiscardCheckout(Url("/sites/team"), file));

            await _service.Channel<IDMFServiceAsync>("PipeDMFServiceAsyncProxy").DownloadFile(file, local, Guid.NewGuid());
            Assert.Equal("Checked-in text", File.ReadAllText(local));
            Assert.Contains("checked out", Dmf.CheckOut(file, "")); // by no one before
        }

        [Fact]
        public async Task DownloadingWhatTheServerDoesNotHoldFailsAndKeepsTheLocalFile()
        {
            if (!Unix) return;
            string local = Path.Combine(ProgramRunner.NewFolder(), "Missing.txt");
            File.WriteAllText(local, "Local text");

            await Assert.ThrowsAnyAsync<Exception>(() => _service.Channel<IDMFServiceAsync>("PipeDMFServiceAsyncProxy")
                .DownloadFile(Url("/sites/team/Shared Documents/Plans/Missing.txt"), local, Guid.NewGuid()));
            Assert.Equal("Local text", File.ReadAllText(local));
        }

        [Fact]
        public void AFoldersItemIsReadFromItsPath()
        {
            if (!Unix) return;
            var server = _service.Registry().GetServers().Single();

            var folder = Cache.CreateFolderFromPath(Url("/sites/team/Shared Documents/Plans"), server, Documents().ID.ToString(), null);

            Assert.NotNull(folder);
        }

        [Fact]
        public void DeletingWhatTheServerDoesNotHoldFails()
        {
            if (!Unix) return;
            Assert.False(Dmf.DeleteFileOrFolder(Url("/sites/team"), "/sites/team/Shared Documents/Missing.txt", false));
        }
    }
}
