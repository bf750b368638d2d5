using System;
using System.ComponentModel;
using System.Reflection;
using log4net;

namespace rallavik.office.utilities
{
    /// <summary>
    /// Saves a checked-out file's changes over its current server version (a check-in that makes no new version),
    /// keeps it open and, if asked, checks it out again.
    /// </summary>
    internal class Behaviour_SaveOverCurrentVersion
    {
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly IOfficeFile file;
        private readonly bool checkOut;
        private readonly string comments;

        internal Behaviour_SaveOverCurrentVersion(IOfficeFile file, bool checkOut, string comments)
        {
            if (file == null)
            {
                throw new ArgumentNullException("file");
            }

            this.file = file;
            this.checkOut = checkOut;
            this.comments = comments;
        }

        internal event OfficeFile.OfficeFileEventHandler SaveCompleted;

        internal void Save()
        {
            if (log.IsInfoEnabled) { log.Info($"{MethodBase.GetCurrentMethod().Name} checkOut:{this.checkOut} filename: {this.file.FullName}"); }

            this.file.CheckIn(this.comments, OfficeUtils.MsoCheckInVersionType.msoCheckInOverwriteVersion, false);
            if (this.checkOut)
            {
                this.file.CheckOut();
            }
        }

        /// <summary>
        /// Runs Save on the UI thread from a background worker; SaveCompleted follows on the UI thread after a save that
        /// succeeded, a failed one is logged.
        /// </summary>
        internal void Save_Async()
        {
            var bw = new BackgroundWorker();
            bw.DoWork += (sender, e) => DispatcherUtility.Invoke(this.Save);
            bw.RunWorkerCompleted += (sender, e) =>
            {
                bw.Dispose();
                if (e.Error != null)
                {
                    log.Error(MethodBase.GetCurrentMethod().Name, e.Error);
                }
                else if (this.SaveCompleted != null)
                {
                    DispatcherUtility.BeginInvoke(() => this.SaveCompleted(this.file));
                }
            };
            bw.RunWorkerAsync();
        }
    }
}
