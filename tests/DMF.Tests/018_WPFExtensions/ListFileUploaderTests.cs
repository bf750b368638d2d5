using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading.Tasks;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using Xunit;

namespace DMF.Tests
{
    /// <summary>
    /// The upload-job operations of IDMFServiceAsync as the service side sees them (same contract name and namespace, task-based
    /// like the real contract, so the operation names match the client's both on .NET and under Mono).
    /// </summary>
    [ServiceContract(Name = "IDMFServiceAsync", Namespace = "http://rallavik.com.au/localservices")]
    public interface IUploadJobService
    {
        [OperationContract]
        void CheckReady();

        [OperationContract]
        Task<UploadJobInfo> CreateUploadJobAsync(UploadJobCreationInfo creationinfo);

        [OperationContract]
        Task<UploadJobInfo> GetUploadJobAsync(Guid jobId);

        [OperationContract]
        Task CancelUploadJobAsync(Guid jobId);
    }

    /// <summary>
    /// Hosts the upload-job operations on LocalServiceChannel's address of PipeDMFServiceAsyncProxy. Off Windows a process named
    /// RallaVik.DMF.LocalService (a copy of sh that ends with the tests) runs, so the clients find a service and start no launcher.
    /// Each job is Running when created and Completed with a new UniqueId when first polled.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public sealed class UploadJobServiceStandIn : IUploadJobService, IDisposable
    {
        public readonly ConcurrentQueue<UploadJobCreationInfo> Created = new ConcurrentQueue<UploadJobCreationInfo>();
        private readonly ServiceHost _host;
        private readonly Process _serviceProcess;

        public UploadJobServiceStandIn()
        {
            if (Environment.OSVersion.Platform == PlatformID.Unix)
            {
                _serviceProcess = ProgramRunner.StartLocalServiceNamesake();
            }

            _host = new ServiceHost(this);
            LocalServiceChannel.SupportTaskOperations(_host.AddServiceEndpoint(typeof(IUploadJobService),
                LocalServiceChannel.CreateBinding("http://rallavik.com.au/localservices"), LocalServiceChannel.GetAddress("PipeDMFServiceAsyncProxy")));
            _host.Open();
        }

        public void CheckReady() { }

        public Task<UploadJobInfo> CreateUploadJobAsync(UploadJobCreationInfo creationinfo)
        {
            Created.Enqueue(creationinfo);
            return Task.FromResult(new UploadJobInfo { JobId = Guid.NewGuid(), State = UploadJobState.Running });
        }

        public Task<UploadJobInfo> GetUploadJobAsync(Guid jobId) =>
            Task.FromResult(new UploadJobInfo { JobId = jobId, State = UploadJobState.Completed, Result = new UploadJobResult { ItemId = 1, UniqueId = Guid.NewGuid().ToString() } });

        public Task CancelUploadJobAsync(Guid jobId) => Task.CompletedTask;

        public void Dispose()
        {
            _host.Abort();
            if (_serviceProcess != null && !_serviceProcess.HasExited) _serviceProcess.Kill();
        }
    }

    /// <summary>ListFileUploader's upload path: one upload job per file through the local service, no window.</summary>
    public class ListFileUploaderTests : IClassFixture<UploadJobServiceStandIn>
    {
        private const string ListUrl = "http://sp.example/sites/a/Shared Documents";
        private readonly UploadJobServiceStandIn _service;

        public ListFileUploaderTests(UploadJobServiceStandIn service) => _service = service;

        [Fact]
        public async Task UploadFilesAsync_SendsEachFileAsAnUploadJob_AndReportsCompletion()
        {
            while (_service.Created.TryDequeue(out _)) { }
            // The user's options as installed: no prompt about duplicates before the upload.
            DMFUtilities.DMFSettings.Current = new UserOptions(ProgramRunner.NewFolder());
            string dir = ProgramRunner.NewFolder(), a = Path.Combine(dir, "a.txt"), b = Path.Combine(dir, "b.txt");
            File.WriteAllText(a, "first");
            File.WriteAllText(b, "second");
            var files = new List<ListFileUploader.FileWithProperties>
            {
                new ListFileUploader.FileWithProperties(new FileInfo(a), new Dictionary<string, string> { ["ows_Title"] = "Report" }, null),
                new ListFileUploader.FileWithProperties(new FileInfo(b)),
            };

            // DelayConfirm: this caller reports the outcome itself, so no confirmation dialog (and no user setting) is involved.
            using (var uploader = new ListFileUploader(ListUrl, "Documents", (Server)null) { WebUrl = "http://sp.example/sites/a", DelayConfirm = true })
            {
                var completed = new TaskCompletionSource<ListFileUploader.UploadCompleteEventArgs>();
                uploader.uploadCompleted += (s, e) => completed.TrySetResult(e);
                uploader.DeleteLocalFilesOnComplete();

                // Started on the pool, so a channel that blocks its caller fails the test instead of hanging it.
                var upload = Task.Run(() => uploader.UploadFilesAsync(files));
                Assert.Same(upload, await Task.WhenAny(upload, Task.Delay(60000)));
                Assert.True(await upload);

                var jobs = _service.Created.ToArray();
                Assert.Equal(new[] { ListUrl + "/a.txt", ListUrl + "/b.txt" }, jobs.Select(j => j.UploadUrl));
                Assert.Equal(new[] { a, b }, jobs.Select(j => j.SourceUrlOrPath));
                Assert.All(jobs, j => Assert.Equal("http://sp.example/sites/a", j.WebUrl));
                Assert.Equal("Report", jobs[0].XmlPropertyUpdates.SelectSingleNode("property[@name='Title']").InnerText);

                Assert.All(uploader.UploadFileInfos, i => Assert.True(i.Success));
                Assert.Equal(2, uploader.UploadedGuids.Distinct().Count());
                Assert.False(File.Exists(a) || File.Exists(b));
                Assert.True(completed.Task.IsCompleted);
                Assert.Same(uploader, completed.Task.Result.Lfu);
                Assert.False(completed.Task.Result.Cancel);
            }
        }

        [Fact]
        public async Task UploadFilesAsync_RefusesAnEmptyList()
        {
            while (_service.Created.TryDequeue(out _)) { }
            using (var uploader = new ListFileUploader(ListUrl, "Documents", (Server)null))
            {
                bool raised = false;
                uploader.uploadCompleted += (s, e) => raised = true;

                Assert.False(await uploader.UploadFilesAsync(new List<ListFileUploader.FileWithProperties>()));
                Assert.False(raised);
                Assert.Empty(uploader.UploadFileInfos);
                Assert.Empty(_service.Created);
            }
        }
    }
}
