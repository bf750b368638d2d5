using System;
using System.Collections.Concurrent;
using System.Threading.Tasks;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.LocalService.FileTransfer
{
    /// <summary>Upload jobs run in the background (UploadUtility); clients poll or cancel them by id.</summary>
    internal static class UploadPipeline
    {
        private static readonly ConcurrentDictionary<Guid, UploadJob> s_jobs = new ConcurrentDictionary<Guid, UploadJob>();

        internal static Task<UploadJob> AddUploadJobAsync(UploadJobCreationInfo creationInfo)
        {
            var job = new UploadJob(creationInfo) { State = UploadJobState.NotStarted };
            s_jobs[job.Id] = job;
            _ = Task.Run(() => RunAsync(job));
            return Task.FromResult(job);
        }

        internal static UploadJob GetUploadJob(Guid jobId) => s_jobs.TryGetValue(jobId, out var job) ? job : null;

        private static async Task RunAsync(UploadJob job)
        {
            try
            {
                job.State = UploadJobState.Running;
                job.Result = await UploadUtility.UploadFileAsync(job.CreationInfo, job.CancellationTokenSource.Token);
                job.State = UploadJobState.Completed;
            }
            catch (OperationCanceledException)
            {
                job.State = UploadJobState.Cancelled;
            }
            catch (Exception ex)
            {
                job.Exception = ex;
                job.State = UploadJobState.Faulted;
                DMFUtilities.Trace.WriteError($"Upload job {job.Id} failed: {ex}");
            }
        }
    }
}
