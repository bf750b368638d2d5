/*
 * Runs a caller-supplied piece of work on a BackgroundWorker thread while a modal ProgressWindow
 * is shown on the thread that called ExecuteAsync. ExecuteAsync builds the worker through a
 * private constructor, sets up the window and starts the worker. The DoWork handler opens the
 * window, runs the work and closes the window in a finally block. Both window calls are posted to
 * the window's dispatcher. The work reports progress and polls for cancellation through
 * ReportProgressWithCancelCheck. That method throws UIBackgroundWorkerCancelledException, which
 * the DoWork handlers absorb silently.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using DMFUtilities;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using Rectangle = System.Drawing.Rectangle;

namespace RallaVik.DMF.WPFExtensions.Workers
{
    public class UIBackgroundWorker : BackgroundWorker
    {
        private ProgressWindow _ProgressUI;
        private readonly Func<UIBackgroundWorker, DoWorkEventArgs, Task> _Work;

        private UIBackgroundWorker()
        {
            //We initialize the culture here, so that we don't have to in each case
            DMFUtilities.DMFLanguageCentre.SetLanguageForCurrentThread();

            // The window is created here, so its dispatcher belongs to the constructing thread.
            // Every later window access is marshalled to that thread.
            _ProgressUI = new ProgressWindow();
            var handle = WindowHelper.GetWindowHandle(_ProgressUI);
            RECT outlookRect = new RECT();
            // Centres the window inside the rectangle returned for the handle WindowHelper gives.
            // For example, bounds from 100 to 900 and a window width of 400 give Left = 100 + (800
            // - 400) / 2 = 300. If GetWindowRect fails, the placement set by ProgressWindow's
            // constructor stays.
            if (NativeMethods.GetWindowRect(handle, ref outlookRect))
            {
                Rectangle outlookBounds = Rectangle.FromLTRB(outlookRect.left, outlookRect.top, outlookRect.right, outlookRect.bottom);
                _ProgressUI.WindowStartupLocation = WindowStartupLocation.Manual;
                _ProgressUI.Left = outlookBounds.Left + ((outlookBounds.Width - _ProgressUI.Width) / 2);
                _ProgressUI.Top = outlookBounds.Top + ((outlookBounds.Height - _ProgressUI.Height) / 2);
            }

            // ReportProgress throws InvalidOperationException unless this is true, so
            // ReportProgressWithCancelCheck depends on it.
            this.WorkerReportsProgress = true;
            this.ProgressChanged += WorkerProgressChanged;
        }

        private UIBackgroundWorker(Func<UIBackgroundWorker, DoWorkEventArgs, Task> work) : this()
        {
            this._Work = work;
            this.DoWork += WorkerDoWorkAsync;
        }

        private UIBackgroundWorker(Action<UIBackgroundWorker, DoWorkEventArgs> work) : this()
        {
            // Wraps the synchronous delegate in an already-completed task, so both kinds of work
            // share the _Work field. It is paired with the synchronous WorkerDoWork handler.
            Func<UIBackgroundWorker, DoWorkEventArgs, Task> actionWork = (worker, args) =>
            {
                work(worker, args);
                return Task.FromResult<object>(null);
            };

            _Work = actionWork;

            this.DoWork += WorkerDoWork;
        }

        public static void ExecuteAsync(string windowTitle, string initialProgressText, bool isindeterminate,
                                      Func<UIBackgroundWorker, DoWorkEventArgs, Task> work)
        {
            var asyncWorker = new UIBackgroundWorker(work);
            if (string.IsNullOrEmpty(windowTitle))
            {
                // Trailing dots are trimmed and exactly three are added, so a text ending in "."
                // or "..." ends up with "...".
                windowTitle = $"{DMFUtilities.DMFLanguageCentre.P43_PleaseWait().TrimEnd('.')}...";
            }

            asyncWorker._ProgressUI.Title = windowTitle;
            asyncWorker._ProgressUI.Progress.IsIndeterminate = isindeterminate;
            asyncWorker._ProgressUI.ProgressText = initialProgressText;

            // Returns at once. The window opens later on this thread's dispatcher, and the caller
            // is not told when the work finishes.
            asyncWorker.RunWorkerAsync(null);
        }

        public static void ExecuteAsync(string windowTitle, string initialProgressText, bool isindeterminate,
                                        Action<UIBackgroundWorker, DoWorkEventArgs> work)
        {
            UIBackgroundWorker asyncWorker = new UIBackgroundWorker(work);
            if (string.IsNullOrEmpty(windowTitle))
            {
                windowTitle = $"{DMFUtilities.DMFLanguageCentre.P43_PleaseWait().TrimEnd('.')}...";
            }
            asyncWorker._ProgressUI.Title = windowTitle;
            asyncWorker._ProgressUI.Progress.IsIndeterminate = isindeterminate;
            asyncWorker._ProgressUI.ProgressText = initialProgressText;
            asyncWorker.RunWorkerAsync(null);
        }

        public void ReportProgressWithCancelCheck(int percentProgress, string progressText)
        {
            // Blocks the worker thread until the UI thread has read CancellationPending, then
            // aborts the work by throwing.
            if (UICancellationPending())
            {
                throw new UIBackgroundWorkerCancelledException();
            }

            ReportProgress(percentProgress, progressText);
        }

        #region Private

        private void WorkerDoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                ShowProgressUI();
                // Any exception other than the cancellation one passes on to BackgroundWorker
                // after the finally block has queued the window's close.
                _Work((UIBackgroundWorker)sender, e);
            }
            catch (UIBackgroundWorkerCancelledException)
            {
                // This is used for cancellation scenarios and should just be
                // consumed, if you wish to provide download cancelling support
            }
            finally
            {
                CloseProgressUI();
            }
            return;
        }

        /// <summary>
        /// As an async void handler, this returns to BackgroundWorker at the first incomplete
        /// await. The worker therefore counts as finished while the task still runs, and the
        /// finally block closes the window only when the task ends.
        /// </summary>
        private async void WorkerDoWorkAsync(object sender, DoWorkEventArgs e)
        {
            try
            {
                ShowProgressUI();
                await _Work((UIBackgroundWorker)sender, e);
                return;
            }
            catch (UIBackgroundWorkerCancelledException)
            {
                // This is used for cancellation scenarios and should just be
                // consumed, if you wish to provide download cancelling support
            }
            finally
            {
                CloseProgressUI();
            }
        }

        private void WorkerProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            // A null UserState shows as empty text, and any other value is shown through
            // Convert.ToString.
            string progressText = string.Empty;
            if (e.UserState != null)
            {
                progressText = Convert.ToString(e.UserState);
            }

            // BeginInvoke queues the update on the window's thread without waiting, whatever
            // thread raised ProgressChanged.
            _ProgressUI.Dispatcher.BeginInvoke(new Action(() =>
            {
                _ProgressUI.ProgressText = progressText;
                _ProgressUI.ProgressValue = e.ProgressPercentage;
            }));

            return;
        }

        private void ShowProgressUI()
        {
            _ProgressUI.Dispatcher.BeginInvoke(new Action(() =>
            {
                // ShowDialog is posted rather than invoked, so its modal loop runs on the UI
                // thread while the worker thread goes on to run the work.
                _ProgressUI.ShowDialog();
            }));

            return;
        }

        private void CloseProgressUI()
        {
            _ProgressUI.Dispatcher.BeginInvoke(new Action(() =>
            {
                // _Progress UI is typed ProgressWindow, so this calls its hiding Close, which sets
                // IsCancelled and keeps Window_Closing from vetoing the close.
                _ProgressUI.Close();
            }));
            return;
        }

        public void HideProgressUI()
        {

            Trace.WriteInformation($"Dispatcher has been invoked in {nameof(UIBackgroundWorker)} - HideProgressUI.");

            // Invoke blocks the calling thread until the window has been hidden.
            _ProgressUI.Dispatcher.Invoke(new Action(() =>
            {
                _ProgressUI.Hide();
            }));
        }

        private bool UICancellationPending()
        {
            Trace.WriteInformation($"Dispatcher has been invoked in {nameof(UIBackgroundWorker)} - {nameof(UICancellationPending)}.");

            return _ProgressUI.Dispatcher.Invoke<bool>(new Func<bool>(() =>
            {
                return _ProgressUI.CancellationPending;
            }));
        }

        #endregion
    }

    [Serializable]
    class UIBackgroundWorkerCancelledException : Exception
    {
        public UIBackgroundWorkerCancelledException()
        {
        }
    }
}
