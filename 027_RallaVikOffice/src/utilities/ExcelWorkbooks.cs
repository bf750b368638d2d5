/*
 * Keeps the tracked set of Excel workbooks. Each newly opened workbook is added only when it is a
 * web document, and edit-mode monitoring is turned on for it when the collection was built with
 * that option.
 */
using System;
using System.Reflection;
using log4net;
using Microsoft.Office.Core;
using Excel = Microsoft.Office.Interop.Excel;

namespace rallavik.office.utilities
{
    /// <summary>
    /// Summary description for ExcelWorkbooks.
    /// </summary>
    public class ExcelWorkbooks : OfficeFiles
    {
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public Excel.Application Application
        {
            get { return (Excel.Application)OfficeApplication.Application; }
        }

        /// <summary>
        /// Tracks the web workbooks Excel opens from now on.
        /// </summary>
        public ExcelWorkbooks(OfficeApplication officeApplication, bool raiseEventsWhenEditModeChanges)
            : base(officeApplication, raiseEventsWhenEditModeChanges)
        {
            Application.WorkbookOpen += WorkbookOpen;
            Application.WorkbookActivate += WorkbookActivate;
        }

        /// <summary>
        /// Returns false when the workbook is already tracked or when adding throws; the exception
        /// is logged, not rethrown. MonitorEditMode is set only for a newly added entry.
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

        private void WorkbookOpen(Excel.Workbook Wb)
        {
            try
            {
                ExcelWorkbook wb = new ExcelWorkbook(Wb, this);
                // Workbooks that are not web documents have their wrapper disposed at once and
                // never enter the collection.
                if (!wb.IsWebDocument)
                {
                    wb.Dispose();
                    return;
                }
                EnsureFile(wb);
            }
            catch (Exception ex)
            {
                log.Error(MethodBase.GetCurrentMethod().Name, ex);
            }
        }

        private void WorkbookActivate(Excel.Workbook Wb)
        {
            // Calls the base class BindCommandBarsOnUpdate on every activation, so its binding is
            // redone whenever another workbook becomes active.
            BindCommandBarsOnUpdate();
        }
    }
}
