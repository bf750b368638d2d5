/*
 * Holds the status of one upload. The Id is random and fixed at construction, and the creation
 * info is passed in. State, Result and Exception are set by whatever code runs the job. Cancel
 * signals the job's own CancellationTokenSource, which takes effect only where running code
 * observes its token. GetJobInfo copies the current values into a new UploadJobInfo snapshot.
 */
using System;
using System.Threading;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.LocalService.FileTransfer
{
    public class UploadJob
    {
        public Guid Id { get; } = Guid.NewGuid();

        public UploadJobState State { get; set; }

        public UploadJobResult Result { get; set; }

        public Exception Exception { get; set; }

        public CancellationTokenSource CancellationTokenSource { get; } = new CancellationTokenSource();

        public UploadJobCreationInfo CreationInfo { get; }

        public UploadJob(UploadJobCreationInfo creationinfo)
        {
            this.CreationInfo = creationinfo;
        }

        public void Cancel()
        {
            this.CancellationTokenSource.Cancel();
        }

        public UploadJobInfo GetJobInfo()
        {
            return new UploadJobInfo()
                       {
                           JobId = Id,
                           State = State,
                           Result = Result,
                           ErrorMessage = Exception?.Message
                       };
        }
    }
}
