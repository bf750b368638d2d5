using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using Xunit;

namespace DMF.Tests
{
    /// <summary>The jobs that the local service sends through CSOM, answered by the stand-in's client.svc from its data folder.
    /// The lite ones go to the stand-in registered under a SharePoint Online name (team.sharepoint.com, which the fixture routes to it).</summary>
    public partial class SharePointJobsTests
    {
        private static string LiteUrl(string path) => "http://team.sharepoint.com" + path;

        /// <summary>Registers the stand-in also as a lite (SharePoint Online) server and subscribes to the transfer progress.</summary>
        private (IDMFServiceAsync Dmf, ConcurrentQueue<FileProgressNotification> Progress) Lite()
        {
            var registry = _service.Registry();
            var servers = registry.GetServers();
            var type = ServerType.GetServerType(5);
            servers.Add(new Server { Title = "Stand-in online", path = new Uri(LiteUrl("/")), timeout = 15000, ServerType = type, webServicePath = type.defaultServicePath, IsLite = true, Is365 = true, search = true, BrowseResultSource = "" });
            registry.SaveServersAsync(servers).Wait();
            var callbacks = new ProgressCallbacks();
            Assert.True(_service.Channel<IDMFServiceAsyncCallbacks>("PipeDMFServiceAsyncProxy", callbacks).Subscribe());
            return (_service.Channel<IDMFServiceAsync>("PipeDMFServiceAsyncProxy"), callbacks.Progress);
        }

        private static string BigFile(int length)
        {
            string path = Path.Combine(ProgramRunner.NewFolder(), "Big.bin");
            File.WriteAllBytes(path, Enumerable.Range(0, length).Select(i => (byte)(i % 251)).ToArray());
            return path;
        }

        private static async Task<UploadJobInfo> Finished(IDMFServiceAsync dmf, Guid job)
        {
            for (int i = 0; i < 240; i++, await Task.Delay(500))
            {
                var info = await dmf.GetUploadJobAsync(job);
                if (info.IsCompleted) return info;
            }
            throw new TimeoutException("The upload job did not finish.");
        }

        private UploadJobCreationInfo Job(string local, string name) => new UploadJobCreationInfo
        {
            SourceUrlOrPath = local, UploadUrl = LiteUrl("/sites/team/Shared Documents/Plans/2024/" + name), WebUrl = LiteUrl("/sites/team"),
            XmlPropertyUpdates = Xml("<customprops />"), CallbackId = Guid.NewGuid(), CheckInType = 1, CheckInComments = "",
        };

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
        public async Task AFileLargerThanOneSliceIsUploadedInChunksWithItsProgress()
        {
            if (!Unix) return;
            var (dmf, progress) = Lite();
            int length = 10485760 + 5000;
            var creation = Job(BigFile(length), "Chunked.bin");

            var info = await Finished(dmf, (await dmf.CreateUploadJobAsync(creation)).JobId);

            Assert.True(info.State == UploadJobState.Completed, info.State + " " + info.ErrorMessage);
            Assert.Equal(length, new WebClient().DownloadData(Url("/sites/team/Shared%20Documents/Plans/2024/Chunked.bin")).Length);
            var reported = progress.Where(p => p.id == creation.CallbackId).ToList();
            Assert.NotEmpty(reported);
            Assert.All(reported, p => Assert.Equal((creation.UploadUrl, 99L, (long)length), (p.FilePath, p.Percent, p.Size)));
        }

        [Fact]
        public async Task ACancelledChunkedUploadLeavesNoFile()
        {
            if (!Unix) return;
            var (dmf, progress) = Lite();
            var creation = Job(BigFile(5 * 10485760), "Cancelled.bin");

            // cancelled once its first slice is up (the first progress reported)
            var job = await dmf.CreateUploadJobAsync(creation);
            while (!progress.Any(p => p.id == creation.CallbackId) && !(await dmf.GetUploadJobAsync(job.JobId)).IsCompleted)
                await Task.Delay(10);
            await dmf.CancelUploadJobAsync(job.JobId);
            var info = await Finished(dmf, job.JobId);

            Assert.True(info.IsCanceled, info.State + " " + info.ErrorMessage);
            var missing = Assert.Throws<WebException>(() => new WebClient().DownloadData(Url("/sites/team/Shared%20Documents/Plans/2024/Cancelled.bin")));
            Assert.Equal(HttpStatusCode.NotFound, ((HttpWebResponse)missing.Response).StatusCode);
        }

        [Fact]
        public async Task ACsomSearchFindsAFileByAWordInItsTitle()
        {
            if (!Unix) return;
            Upload("/sites/team/Shared Documents/Plans/2024/", "Meeting.txt", "Minutes of the meeting", "Zeppelin minutes");
            var dmf = _service.Channel<IDMFServiceAsync>("PipeDMFServiceAsyncProxy");

            var found = Assert.Single(await dmf.SearchTreeAsync(Url("/sites/team"), "zeppelin", "/sites/team", 50, null));
            var none = await dmf.SearchTreeAsync(Url("/sites/team"), "quixotic", "/sites/team", 50, null);

            Assert.Equal(("Zeppelin minutes", Url("/sites/team/Shared Documents/Plans/2024/Meeting.txt")), (found.Title, found.Path));
            Assert.Empty(none);
        }

        [Fact]
        public async Task AnOlderVersionIsWrittenFromTheFilesFullUrl()
        {
            if (!Unix) return;
            string local = Path.Combine(ProgramRunner.NewFolder(), "Itinerary.txt");
            Upload("/sites/team/Shared Documents/Plans/", "Itinerary.txt", "First itinerary", "Itinerary");
            Upload("/sites/team/Shared Documents/Plans/", "Itinerary.txt", "Second itinerary", "Itinerary");

            // as ListFileDownloader.DownloadVersion asks for it: the web, the file's full URL and the version's label
            await _service.Channel<IDMFServiceAsync>("PipeDMFServiceAsyncProxy").DownloadFileVersion(Url("/sites/team"), Url("/sites/team/Shared Documents/Plans/Itinerary.txt"), local, "1.0", Guid.NewGuid());

            Assert.Equal("First itinerary", File.ReadAllText(local));
        }

        public class ProgressCallbacks : IDMFServiceCallbacks
        {
            public readonly ConcurrentQueue<FileProgressNotification> Progress = new ConcurrentQueue<FileProgressNotification>();
            public void UpdateProgressPercent(FileProgressNotification notification) => Progress.Enqueue(notification);
            public void CheckReady() { }
        }
    }
}
