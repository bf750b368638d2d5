/*
 * Keeps the tracked set of Word documents. Each newly opened web document is wrapped and added,
 * and its FileClosed event is wired so that closing it stops monitoring, removes it and disposes
 * the wrapper. A document-change event calls the base class BindCommandBarsOnUpdate again.
 */
using System;
using System.Reflection;
using log4net;
using Microsoft.Office.Core;
using word = Microsoft.Office.Interop.Word;

namespace rallavik.office.utilities
{
    /// <summary>
    /// Summary description for WordDocuments.
    /// </summary>
    public class WordDocuments : OfficeFiles
    {
        #region Properties

        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public word.Application Application
        {
            get { return (word.Application)this.OfficeApplication.Application; }
        }

        /// <summary>
        /// Tracks the web documents Word opens from now on; each leaves the collection when it closes.
        /// </summary>
        public WordDocuments(OfficeApplication officeApplication, bool raiseEventsWhenEditModeChanges)
            : base(officeApplication, raiseEventsWhenEditModeChanges)
        {
            this.Application.DocumentOpen += this.DocumentOpen;
            this.Application.DocumentChange += this.DocumentChange;
        }

        #endregion Properties

        #region Overrides Methods

        public override bool EnsureFile(IOfficeFile file)
        {
            // Null when the file is not a WordDocument; such a file is still tracked but gets no
            // close handler.
            WordDocument wdDoc = file as WordDocument;
            bool success = false;

            try
            {
                success = base.EnsureFile(file);
                if (success)
                {
                    if (RaiseEventsWhenEditModeChanges)
                    {
                        file.MonitorEditMode = true;
                    }
                    if (wdDoc != null)
                    {
                        // Subscribed only for a newly added entry, so a duplicate add does not
                        // attach a second close handler.
                        wdDoc.FileClosed += new OfficeFile.OfficeFileEventHandler(this.DocumentClosed);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(MethodBase.GetCurrentMethod().Name, ex);
            }
            return success;
        }

        private void DocumentOpen(word.Document Doc)
        {
            try
            {
                WordDocument wdDoc = new WordDocument(Doc, this);
                // Documents that are not web documents have their wrapper disposed at once and are
                // never tracked.
                if (!wdDoc.IsWebDocument)
                {
                    wdDoc.Dispose();
                    return;
                }
                this.EnsureFile(wdDoc);
            }
            catch (Exception ex)
            {
                log.Error(MethodBase.GetCurrentMethod().Name, ex);
            }
        }

        private void DocumentChange()
        {
            BindCommandBarsOnUpdate();
        }

        private void DocumentClosed(IOfficeFile file)
        {
            try
            {
                if (RaiseEventsWhenEditModeChanges)
                {
                    file.MonitorEditMode = false;
                }
                // Removed from the map before the wrapper is disposed, so later command bar
                // updates no longer match it.
                this.RemoveFile(file);
                WordDocument wdDoc = file as WordDocument;
                if (wdDoc != null)
                {
                    // Unsubscribing with a new delegate works because delegates with the same
                    // target and method compare equal; this keeps the closed wrapper from holding
                    // a reference back to the collection.
                    wdDoc.FileClosed -= new OfficeFile.OfficeFileEventHandler(this.DocumentClosed);
                }
                // Exceptions along the way are logged, and a failure before this line leaves the
                // wrapper undisposed.
                file.Dispose();
            }
            catch (Exception ex)
            {
                log.Error(MethodBase.GetCurrentMethod().Name, ex);
            }
        }

        #endregion Overrides Methods
    }
}
