using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.ServiceModel;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Search;
using miveRenFileVersions = RallaVik.SharePoint.Types.miveRenFileVersions;
using Xunit;

namespace DMF.Tests
{
    /// <summary>
    /// The local service's SharePoint jobs on the non-lite path, through the real service and the SharePoint stand-in
    /// (an on-premises SharePoint 2013 farm with the DMF server service) registered as the user's server. The stand-in
    /// holds stubs/SharePointServer/example: the site collection /sites/team, its library "Documents" (folder
    /// "Shared Documents": Plans with "Yearly plan.txt", Plans/2024, Reports) and its sub-site "Projects".
    /// </summary>
    [Collection("Local service")]
    public partial class SharePointJobsTests
    {
        private readonly LocalServiceFixture _service;

        public SharePointJobsTests(LocalServiceFixture service)
        {
            _service = service;
            if (Unix)
                service.RegisterSharePointStandIn();
        }

        private static bool Unix => Path.DirectorySeparatorChar == '/';

        private string Url(string path) => _service.SharePointUrl + path;

        private IDMFService Dmf => _service.Channel<IDMFService>("PipeDMFServiceProxy");

        private static XmlElement Xml(string xml)
        {
            var document = new XmlDocument();
            document.LoadXml(xml);
            return document.DocumentElement;
        }

        private void Upload(string folder, string name, string content, string title, string list = "Documents") =>
            Dmf.UploadFile(Encoding.UTF8.GetBytes(content), list, Xml($"<customprops><property name=\"Title\" type=\"Text\">{title}</property></customprops>"),
                Url(folder), Url(folder + name), false);

        [Fact]
        public void TheSitesLibrariesAndFoldersAreBrowsed()
        {
            if (!Unix) return;
            var cache = _service.Channel<ILocalDMFServiceNoCallBack>("PipeDMFCache");

            var site = Assert.Single(cache.GetSites(_service.SharePointUrl));
            Assert.Equal(("Team Site", Url("/sites/team")), (site.DisplayText, site.FullPathString));
            var children = cache.GetWebChildren(site.RootWeb, true, true, true);
            Assert.Equal("Projects", Assert.Single(children.OfType<miveRenWeb>()).DisplayText);
            var library = Assert.Single(children.OfType<miveRenList>());
            Assert.Equal(("Documents", Url("/sites/team/Shared Documents")), (library.DisplayText, library.FullPathString));

            var folders = cache.GetListFolders(library, true);
            Assert.Equal(new[] { "Plans", "Reports" }, folders.Select(f => f.DisplayText));
            Assert.Equal(Url("/sites/team/Shared Documents/Plans"), folders[0].FullPathString);
        }

        [Fact]
        public void TwoUploadedFilesAreListedWithTheirColumnValues()
        {
            if (!Unix) return;
            Upload("/sites/team/Shared Documents/Reports/", "Budget 2025.txt", "Budget figures", "Budget");
            Upload("/sites/team/Shared Documents/Reports/", "Forecast.txt", "Forecast figures", "Forecast");

            var items = _service.Channel<IListsService>("PipeListServiceProxy").GetListItems(Url("/sites/team/Shared Documents/Reports"), "Documents", "", null, null, "",
                Xml("<QueryOptions><Folder>sites/team/Shared Documents/Reports</Folder></QueryOptions>"), "");

            var rows = items.SelectNodes("//*[local-name()='row']").Cast<XmlElement>().ToList();
            Assert.Equal(new[] { ("Budget 2025.txt", "Budget"), ("Forecast.txt", "Forecast") },
                rows.Select(r => (r.GetAttribute("ows_FileLeafRef").Split('#')[1], r.GetAttribute("ows_Title"))));
            Assert.All(rows, r => Assert.Equal("1.0", r.GetAttribute("ows__UIVersionString")));
        }

        [Fact]
        public async Task AnUploadedFileIsDownloaded()
        {
            if (!Unix) return;
            Upload("/sites/team/Shared Documents/Plans/", "Holiday plan.txt", "Holidays in August", "Holidays");
            string local = Path.Combine(ProgramRunner.NewFolder(), "Holiday plan.txt");

            await _service.Channel<IDMFServiceAsync>("PipeDMFServiceAsyncProxy").DownloadFile(Url("/sites/team/Shared Documents/Plans/Holiday plan.txt"), local, Guid.NewGuid());

            Assert.Equal("Holidays in August", File.ReadAllText(local));
        }

        [Fact]
        public void AFileIsCheckedOutAndInAndItsVersionsRead()
        {
            if (!Unix) return;
            string file = Url("/sites/team/Shared Documents/Plans/Yearly plan.txt");

            Assert.Contains("checked out", Dmf.CheckOut(file, ""));
            Assert.Equal("", Dmf.CheckInWithType(file, "", "Second draft", 1));

            var versions = new miveRenFileVersions(Dmf.GetVersionData(file), CultureInfo.InvariantCulture);
            Assert.Equal(new[] { "2.0", "1.0" }, versions.ToOrderedList().Select(v => v.Number));
            Assert.Equal(("Second draft", "First draft"), (versions.LatestVersion.Comments, versions["1.0"].Comments));
        }

        [Fact]
        public void ASearchFindsAnUploadedFileByAWordInItsName()
        {
            if (!Unix) return;
            Upload("/sites/team/Shared Documents/", "Quarterly review.txt", "Review of the quarter", "Review");
            var mask = new SearchMask { ServerLocation = Url("/sites/team"), Controls = new List<ISearchControlDefinition> { new AdvancedBooleanSearchControlDef { Name = "Keywords", Value = "FREETEXT(DEFAULTPROPERTIES, 'quarterly')" } } };
            string sql = QueryProcessing.ToSQL(mask.ServerLocation, mask);

            var results = _service.Channel<ILocalDMFServiceNoCallBack>("PipeDMFCache").SearchSharePoint2(new SearchFilter(mask, 100, mask.ServerLocation), mask.ServerLocation, sql, false, false, out string raw);

            var found = Assert.Single(results.ItemsCollection);
            Assert.Equal(Url("/sites/team/Shared Documents/Quarterly review.txt"), found.FullFilePath);
            Assert.Contains("<Title>Review</Title>", raw);
        }

        [Fact]
        public void AnUploadToALibraryThatDoesNotExistFails()
        {
            if (!Unix) return;
            var fault = Assert.ThrowsAny<FaultException>(() => Upload("/sites/team/Missing/", "a.txt", "a", "A", "Missing"));

            Assert.Contains("List 'Missing' does not exist", fault.Message);
        }

        [Fact]
        public async Task ARecentFileReachesTheSubscribedClients()
        {
            if (!Unix) return;
            var client = new LocalServiceTests.ClientCallbacks();
            Assert.True(_service.Channel<ILocalDMFService>("PipeDMFCache", client).Subscribe());

            // As the Outlook add-in adds a file it opened: the library's item behind a recent entry, on the registered farm.
            var file = new SPFileItem { FileName = "Yearly plan.txt", FullFilePath = Url("/sites/team/Shared Documents/Plans/Yearly plan.txt"), ContainerPath = Url("/sites/team/Shared Documents/Plans"),
                ServerRelativeFolderUrl = "/sites/team/Shared Documents/Plans/", SitePath = Url("/sites/team"), WebAppURL = _service.SharePointUrl, RootServerURL = _service.SharePointUrl };
            _service.Channel<ILocalDMFServiceNoCallBack>("PipeDMFCache").AddRecentFile(new RecentFileItem(file, AccessTypes.Available, null));

            Assert.Same(client.Added.Task, await Task.WhenAny(client.Added.Task, Task.Delay(60000)));
            var recent = Assert.Single(await client.Added.Task);
            Assert.Equal("Yearly plan.txt", Assert.IsType<SPFileItem>(recent.ActualItem).FileName);
            Assert.Equal(AccessTypes.Available, recent.AccessType);
        }

        [Fact]
        public async Task ARecentFileWithoutAWebApplicationAddressInANewLocationReachesTheSubscribedClients()
        {
            if (!Unix) return;
            var client = new LocalServiceTests.ClientCallbacks();
            Assert.True(_service.Channel<ILocalDMFService>("PipeDMFCache", client).Subscribe());

            var file = new SPFileItem { FileName = "Budget.txt", FullFilePath = Url("/sites/team/Shared Documents/Reports/Budget.txt"), ContainerPath = Url("/sites/team/Shared Documents/Reports"),
                ServerRelativeFolderUrl = "/sites/team/Shared Documents/Reports/", SitePath = Url("/sites/team") };
            _service.Channel<ILocalDMFServiceNoCallBack>("PipeDMFCache").AddRecentFile(new RecentFileItem(file, AccessTypes.recent, null));

            Assert.Same(client.Added.Task, await Task.WhenAny(client.Added.Task, Task.Delay(60000)));
            Assert.Equal(Url("/sites/team/Shared Documents/Reports/Budget.txt"), Assert.Single(await client.Added.Task).FullFilePath);
        }

        [Fact]
        public async Task AFileReopenedUnderAPathOfOtherCaseRefreshesItsRecentEntry()
        {
            if (!Unix) return;
            var client = new LocalServiceTests.ClientCallbacks();
            Assert.True(_service.Channel<ILocalDMFService>("PipeDMFCache", client).Subscribe());
            var cache = _service.Channel<ILocalDMFServiceNoCallBack>("PipeDMFCache");
            RecentFileItem Recent(string path) => new RecentFileItem(new SPFileItem { FileName = "Kickoff minutes.txt", FullFilePath = Url(path), ContainerPath = Url("/sites/team/projects/Project Files"),
                ServerRelativeFolderUrl = "/sites/team/projects/Project Files/", SitePath = Url("/sites/team/projects"), WebAppURL = _service.SharePointUrl, RootServerURL = _service.SharePointUrl }, AccessTypes.recent, null);

            cache.AddRecentFile(Recent("/sites/team/projects/Project Files/Kickoff minutes.txt"));
            Assert.Same(client.Added.Task, await Task.WhenAny(client.Added.Task, Task.Delay(60000)));
            cache.AddRecentFile(Recent("/sites/team/projects/Project Files/kickoff minutes.txt"));

            Assert.Same(client.Reopened.Task, await Task.WhenAny(client.Reopened.Task, Task.Delay(60000)));
            Assert.Equal(Url("/sites/team/projects/Project Files/Kickoff minutes.txt"), (await client.Reopened.Task).FullFilePath);
            Assert.Single(cache.GetRecentFilesFromCache().RecentFiles, r => r.FullFilePath.EndsWith("minutes.txt", StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The user's favourites merged into the favourites file kept in a library: it is read, then written back under its ETag.</summary>
        [Fact]
        public async Task TheLocalFavouritesAreMergedIntoTheLibrarysFavouritesFile()
        {
            if (!Unix) return;
            Upload("/sites/team/Shared Documents/", "favorites.json.data", "[]", "Favourites");
            var cache = _service.Channel<ILocalDMFServiceNoCallBack>("PipeDMFCache");
            var root = Assert.Single(cache.GetFavorites(false).Children.OfType<FavouriteGroupVM>(), g => g.IsRootNode);
            Assert.True(await cache.AddFavoriteItemOrGroupAsync(root, new FavouriteGroupVM("Board papers", false) { ID = Guid.NewGuid() }));

            Assert.True(await _service.Channel<IDMFServiceAsync>("PipeDMFServiceAsyncProxy").MergeLocalAndRemoteFavoritesAsync(Url("/sites/team/Shared Documents")));

            Assert.Contains("Board papers", new WebClient().DownloadString(Url("/sites/team/Shared Documents/favorites.json.data")));
        }

        [Fact]
        public void TheFarmLicenceIsRefused()
        {
            if (!Unix) return;
            Assert.Null(_service.Channel<ILocalDMFServiceNoCallBack>("PipeDMFCache").GetRallaVikLicence(new List<string> { "DMF" }, _service.SharePointUrl, true, false));
            Assert.Contains("no licence", Assert.ThrowsAny<FaultException>(() => Dmf.GetFarmLicence(Url("/sites/team"), "DMF")).Message);
        }
    }
}
