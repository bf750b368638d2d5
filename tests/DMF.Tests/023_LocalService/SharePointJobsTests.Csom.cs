using System.Linq;
using System.Threading.Tasks;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using Xunit;

namespace DMF.Tests
{
    /// <summary>The jobs that the local service sends through CSOM, answered by the stand-in's client.svc from its data folder.</summary>
    public partial class SharePointJobsTests
    {
        [Fact]
        public void AFoldersSubFoldersAreReadThroughCsom()
        {
            if (!Unix) return;
            var cache = _service.Channel<ILocalDMFServiceNoCallBack>("PipeDMFCache");
            var library = cache.GetWebChildren(Assert.Single(cache.GetSites(_service.SharePointUrl)).RootWeb, true, true, true).OfType<miveRenList>().Single();

            var folders = cache.GetSubFolders(Url("/sites/team"), library.ID, Url("/sites/team/Shared Documents/Plans"), true);

            var folder = Assert.Single(folders);
            Assert.Equal(("2024", Url("/sites/team/Shared Documents/Plans/2024")), (folder.DisplayText, folder.FullPathString));
        }

        [Fact]
        public async Task ACsomSearchFindsAFileByAWordInItsTitle()
        {
            if (!Unix) return;
            Upload("/sites/team/Shared Documents/Plans/2024/", "Minutes.txt", "Minutes of the meeting", "Zeppelin minutes");
            var dmf = _service.Channel<IDMFServiceAsync>("PipeDMFServiceAsyncProxy");

            var found = Assert.Single(await dmf.SearchTreeAsync(Url("/sites/team"), "zeppelin", "/sites/team", 50, null));
            var none = await dmf.SearchTreeAsync(Url("/sites/team"), "quixotic", "/sites/team", 50, null);

            Assert.Equal(("Zeppelin minutes", Url("/sites/team/Shared Documents/Plans/2024/Minutes.txt")), (found.Title, found.Path));
            Assert.Empty(none);
        }
    }
}
