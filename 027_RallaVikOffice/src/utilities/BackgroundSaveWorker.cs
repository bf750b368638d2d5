/*
 * Runs a background wait that watches one office file until its Saved flag turns true, then raises
 * AfterSave. RunWorkerAsync clears Saved and hands the file to the BackgroundWorker, and
 * worker_DoWork polls the flag and records any cancellation. worker_RunWorkerCompleted raises
 * AfterSave through DispatcherUtility.BeginInvoke only when the wait was neither cancelled nor
 * failed.
 */
using System.ComponentModel;
using System.Threading;

namespace rallavik.office.utilities
{
    public class BackgroundSaveWorker
    {
        /// <summary>
        /// Single worker for this instance; calling RunWorkerAsync again while it is busy makes
        /// BackgroundWorker throw InvalidOperationException.
        /// </summary>
        private readonly BackgroundWorker worker;

        public delegate void AfterSaveHandler(object sender, RunWorkerCompletedEventArgs e);
        public event AfterSaveHandler AfterSave;

        public BackgroundSaveWorker()
        {
            worker = new BackgroundWorker();
            worker.WorkerReportsProgress = false;
            worker.WorkerSupportsCancellation = true;
            worker.DoWork += new DoWorkEventHandler(worker_DoWork);
            worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(worker_RunWorkerCompleted);
        }

        public void RunWorkerAsync(IOfficeFile file)
        {
            // Cleared first so the poll loop waits for a later save, rather than finishing at once
            // on a file that is already saved.
            file.Saved = false;
            worker.RunWorkerAsync(file);
        }

        public void CancelWorker()
        {
            if (worker.IsBusy)
            {
                worker.CancelAsync();
            }
        }

        public bool IsBusy
        {
            get { return worker.IsBusy; }
        }

        protected virtual void OnAfterSave(RunWorkerCompletedEventArgs e)
        {
            if (AfterSave != null)
            {
                AfterSave(this, e);
            }
        }

        private void worker_DoWork(object sender, DoWorkEventArgs e)
        {
            BackgroundWorker bgWorker = sender as BackgroundWorker;

            bool isSaved = false;
            bool isCancelled = false;

            // Polls every 250 ms with no timeout, so only a save or CancelWorker ends the loop.
            while (!isSaved)
            {
                if (bgWorker.CancellationPending)
                {
                    isCancelled = true;
                    break;
                }

                isSaved = DispatcherUtility.Invoke(() => ((IOfficeFile)e.Argument).Saved);
                if (!isSaved)
                {
                    Thread.Sleep(250);
                }
                else
                {
                    // A cancel requested after the save was seen still marks the run cancelled, so
                    // AfterSave is not raised for it.
                    isCancelled = bgWorker.CancellationPending;
                }
            }

            // Return the modified document to the RunWorkerCompleted method.
            e.Result = e.Argument;

            // Leave cancel flag intact, so that outside resources can pickup the work state.

            e.Cancel = isCancelled;
        }

        private void worker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Cancelled == false && e.Error == null)
            {
                DispatcherUtility.BeginInvoke(() =>
                {
                    OnAfterSave(e);
                });
            }
        }
    }
}
