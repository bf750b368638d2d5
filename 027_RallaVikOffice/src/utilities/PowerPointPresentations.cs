/*
 * Keeps the tracked set of PowerPoint presentations. Each newly opened presentation is added only
 * when it is a web document, and edit-mode monitoring is turned on for it when the collection was
 * built with that option.
 */
using System;
using System.Reflection;
using log4net;
using Microsoft.Office.Core;
using ppt = Microsoft.Office.Interop.PowerPoint;

namespace rallavik.office.utilities
{
    /// <summary>
    /// Summary description for PowerPointPresentations.
    /// </summary>
    public class PowerPointPresentations : OfficeFiles
    {
        #region Properties

        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public ppt.Application Application
        {
            get { return (ppt.Application)this.OfficeApplication.Application; }
        }

        /// <summary>
        /// Tracks the web presentations PowerPoint opens from now on.
        /// </summary>
        public PowerPointPresentations(OfficeApplication officeApplication, bool raiseEventsWhenEditModeChanges)
            : base(officeApplication, raiseEventsWhenEditModeChanges)
        {
            this.Application.PresentationOpen += this.PresentationOpen;
        }

        #endregion Properties

        #region Overrides Methods

        /// <summary>
        /// Returns false when the presentation is already tracked or when adding throws. The
        /// exception is logged rather than rethrown, and MonitorEditMode is set only for a new
        /// entry.
        /// </summary>
        public override bool EnsureFile(IOfficeFile file)
        {
            bool success = false;

            try
            {
                success = base.EnsureFile(file);
                if (success && RaiseEventsWhenEditModeChanges)
                {
                    file.MonitorEditMode = true;
                }
            }
            catch (Exception ex)
            {
                log.Error(MethodBase.GetCurrentMethod().Name, ex);
            }
            return success;
        }

        private void PresentationOpen(ppt.Presentation pres)
        {
            // Exceptions from building the wrapper or reading IsWebDocument are logged here and do
            // not reach PowerPoint's event source.
            try
            {
                PowerPointPresentation psp = new PowerPointPresentation(pres, this);
                // Presentations that are not web documents have their wrapper disposed at once and
                // are never tracked.
                if (!psp.IsWebDocument)
                {
                    psp.Dispose();
                    return;
                }
                this.EnsureFile(psp);
            }
            catch (Exception ex)
            {
                log.Error(MethodBase.GetCurrentMethod().Name, ex);
            }
        }

        #endregion Overrides Methods
    }
}
