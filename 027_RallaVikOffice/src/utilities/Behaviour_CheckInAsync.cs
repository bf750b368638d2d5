using System;
using System.ComponentModel;
using System.Reflection;
using System.Threading;
using log4net;

namespace rallavik.office.utilities
{
    /// <summary>
    ///     The files check in.
    /// </summary>
    internal class Behaviour_CheckInAsync
    {
        #region Static Fields

        /// <summary>
        ///     The logger.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        #endregion

        #region Fields

        /// <summary>
        ///     The file.
        /// </summary>
        private readonly IOfficeFile file;

        /// <summary>
        ///     The background worker.
        /// </summary>
        private BackgroundWorker bw;

        #endregion

        #region Constructors and Destructors

        /// <summary>
        ///     Initializes a new instance of the <see cref="Behaviour_CheckInAsync" /> class.
        /// </summary>
        /// <param name="file">
        ///     The file.
        /// </param>
        /// <param name="comment">
        ///     The comment.
        /// </param>
        /// <param name="checkInType">
        ///     The check in type.
        /// </param>
        /// <param name="closeDocument">
        ///     Whether to close the document.
        /// </param>
        internal Behaviour_CheckInAsync(IOfficeFile file, string comment, OfficeUtils.MsoCheckInVersionType checkInType, bool closeDocument)
        {
            // file is required. The comment may be null and is passed on as given.
            if (file == null)
            {
                throw new ArgumentNullException("file");
            }

            this.file = file;
            this.comment = comment;
            this.closeDocument = closeDocument;
            this.checkInType = checkInType;
        }

        #endregion

        #region Public Events

        /// <summary>
        /// The check in completed.
        /// </summary>
        internal event OfficeFile.OfficeFileEventHandler CheckInCompleted;

        #endregion

        #region Public Methods

        /// <summary>
        ///     Check-in (async since setting check-out status doesn't work in PPT 2007+)
        /// </summary>
        internal void CheckIn()
        {
            if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }

            // N.B. NOT AsyncOperationManager NOT CheckForIllegalCrossThreadCalls = false; because this is called on an async event of a Background worker (therefore NOT UI thread) AND which then calls another background worker thread.

            this.bw = new BackgroundWorker();
            // The handlers must be attached before RunWorkerAsync starts the worker.
            this.bw.DoWork += this.bw_DoWork;
            this.bw.RunWorkerCompleted += this.bw_RunWorkerCompleted;

            this.bw.RunWorkerAsync(this.file.FullName);
        }

        #endregion

        #region Methods

        /// <summary>
        ///     The background worker's do work handler.
        /// </summary>
        /// <param name="sender">
        ///     The sender.
        /// </param>
        /// <param name="e">
        ///     The event args.
        /// </param>
        private void bw_DoWork(object sender, DoWorkEventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }

            // The first attempt always runs. After a failed attempt, another one follows every 100
            // ms while IsCheckedOut returns true. The loop ends once it returns false, or after ten
            // attempts, so a check-in that keeps failing while the file stays checked out still ends.
            bool? firstTime = true;
            var attempts = 0;
            Exception error = null;

            // Office objects are queried through the dispatcher because DoWork runs on a pool
            // thread.
            while ((DispatcherUtility.Invoke(() => this.file.IsCheckedOut()) || firstTime.Value) && attempts++ < 10)
            {
                firstTime = false;
                try
                {
                    if (log.IsInfoEnabled) { log.Info(string.Format("{0} Comments:'{1}' type:{2} closeDocument:{3} filename: {4}", MethodBase.GetCurrentMethod().Name, this.comment, this.checkInType, this.closeDocument, this.file.FullName)); }
                    // The check-in runs on the UI thread. Its exceptions are rethrown here by
                    // DispatcherUtility and caught below for a retry.
                    DispatcherUtility.Invoke(() => this.file.CheckIn(this.comment, this.checkInType, this.closeDocument));
                    // Stops after the first check-in that does not throw.
                    return;
                }
                catch (Exception ex)
                {
                    error = ex;
                    Thread.Sleep(100);
                }
            }

            // Only a failed last attempt gets here: its exception fails the worker, so the check-in
            // is not reported as done.
            throw error;
        }

        /// <summary>
        ///     The background worker's run worker completed handler.
        /// </summary>
        /// <param name="sender">
        ///     The sender.
        /// </param>
        /// <param name="e">
        ///     The e.
        /// </param>
        private void bw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                if (log.IsInfoEnabled) { log.Info(MethodBase.GetCurrentMethod().Name); }
                if (this.bw != null)
                {
                    this.bw.Dispose();
                }

                // CheckInCompleted is raised only for a check-in that succeeded; a failed one is
                // logged. BeginInvoke makes subscribers run later on the UI thread.
                if (e.Error != null)
                    log.Error(MethodBase.GetCurrentMethod().Name, e.Error);
                else if (this.CheckInCompleted != null)
                    DispatcherUtility.BeginInvoke(() => CheckInCompleted(this.file));
            }
            catch (Exception ex)
            {
                // Errors here are logged and never rethrown.
                log.Error(MethodBase.GetCurrentMethod().Name, ex);
            }
        }

        private bool CheckLanguage { get; set; }

        private bool SpellingChecked { get; set; }

        private bool GrammarChecked { get; set; }

        private string comment { get; set; }

        private bool closeDocument { get; set; }

        private OfficeUtils.MsoCheckInVersionType checkInType { get; set; }

        #endregion
    }
}
