/*
 * Uploads a file by creating a job on the local DMF async service and then polling that job until
 * it completes. UploadAsync creates the job, and WaitJobCompletedAsync then fetches its state
 * every 500 ms. Each request opens its own channel through ServiceClient.LocalServiceAsync.
 * Cancellation is checked only between polls, and it reaches the service as a cancel request.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;

namespace RallaVik.DMF.ServiceProxy
{
    public static class FileTransferClient
    {
        public static async Task<UploadJobInfo> UploadAsync(UploadJobCreationInfo creationInfo, CancellationToken cancellationToken)
        {
            var uploadJob = await CreateUploadJobAsync(creationInfo);
            return await WaitJobCompletedAsync(uploadJob, cancellationToken);
        }

        private static async Task<UploadJobInfo> CreateUploadJobAsync(UploadJobCreationInfo creationInfo)
        {
            UploadJobInfo result = null;
            // The lambda captures result because RunOnChannelAsync returns a plain Task; the value
            // is set before the channel is closed.
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(
                async proxy => result = await proxy.CreateUploadJobAsync(creationInfo));
            return result;
        }

        private static async Task<UploadJobInfo> GetUploadJobAsync(Guid jobId)
        {
            UploadJobInfo result = null;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(
                async proxy => result = await proxy.GetUploadJobAsync(jobId));
            return result;
        }

        private static async Task CancelUploadJobAsync(Guid jobId)
        {
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(
                async proxy => await proxy.CancelUploadJobAsync(jobId));
        }

        private static async Task<UploadJobInfo> WaitJobCompletedAsync(UploadJobInfo uploadJob, CancellationToken cancellationToken)
        {
            do
            {
                // When cancellation is requested, the job is cancelled on the service and the
                // local copy is marked Cancelled. The break then returns that job instead of
                // throwing.
                if (cancellationToken.IsCancellationRequested)
                {
                    await CancelUploadJobAsync(uploadJob.JobId);
                    uploadJob.State = UploadJobState.Cancelled;
                    break;
                }

                // Wait for progress
                uploadJob = await GetUploadJobAsync(uploadJob.JobId);

                // A faulted job ends the wait with a plain Exception carrying the service's
                // ErrorMessage.
                if (uploadJob.IsFaulted)
                {
                    throw new Exception(uploadJob.ErrorMessage);
                }

                if (!uploadJob.IsCompleted)
                {
                    await Task.Delay(500);
                }
            }
            while (!uploadJob.IsCompleted);
            return uploadJob;
        }
    }
}
