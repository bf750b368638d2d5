/*
 * Wraps one Excel Workbook for the shared OfficeFile contract, adding check-in, check-out, save
 * and close operations on top of the interop object. Each state-changing call sets
 * SuspendCustomLogic for its duration and clears it in a finally block, so an exception from Excel
 * cannot leave it set. Check-in briefly subscribes to the application's WorkbookBeforeClose event
 * and cancels Excel's close of this workbook when asked to keep it open. Check-in status queries
 * retry while Excel reports itself busy, and a static helper maps file extensions to XlFileFormat
 * values.
 */
using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Excel;

namespace rallavik.office.utilities
{
    public class ExcelWorkbook : OfficeFile
    {
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private bool _Disposed;
        /// <summary>
        /// Read only by CheckIn_WorkbookBeforeClose; set just before a check-in starts and reset to
        /// false when it ends.
        /// </summary>
        private bool preventClose;

        /// <summary>
        /// The parent application for every file object.
        /// </summary>
        public Application Application => OfficeApplication.Application;

        /// <summary>
        /// The interop object from the application. 
        /// </summary>
        public new Workbook File
        {
            get => base.File;
            set => base.File = value;
        }

        /// <summary>
        /// Creates a new instance of the ExcelWorkbook class.
        /// </summary>
        /// <param name="file"></param>
        /// <param name="files"></param>
        public ExcelWorkbook(Workbook file, OfficeFiles files)
            : base(file, files)
        {
        }

        /// <summary>
        /// Gets whether or not the file is locked on the server, or checked out in the case of MS Office.
        /// </summary>
        public override bool ServerLocked
        {
            get
            {
                try
                {
                    // all files in DMS should be readonly unless checked out.  The server lock setting in the custom XMLParts is sometimes missing.
                    // This accounts for Microsoft's behavior including when we attempt to get file checkout status for another logged in user.
                    return !IsCheckedOut() ? ReadOnly : IsCheckedOut();
                }
                catch (COMException e)
                {
                    // the query doesn't work for sharepoint documents
                    if (e.Message.Contains("This command is not allowed because the document is locked."))
                        return true;
                    throw;
                }
            }
        }

        public override string Name => File.Name;

        public override string FullName
        {
            get
            {
                // In SharePoint drafts the location is read from the custom property named by
                // SharePointDraftsProperty, with string.Empty passed as the default; otherwise
                // Excel's own full path is used.
                return InSharePointDrafts
                    ? CustomDocumentProperties.TryGetPropertyValue(SharePointDraftsProperty,string.Empty)
                    : File.FullName;
            }
        }

        /// <summary>
        /// The XlFileFormat enum is exposed as its int value, the same form xlGetFileFormat returns
        /// and SaveAs accepts.
        /// </summary>
        public override int Type => (int)File.FileFormat;

        public override bool Saved
        {
            get => File.Saved;
            set => File.Saved = value;
        }

        public override bool ReadOnly => File.ReadOnly;

        public override DocumentProperties BuiltInDocumentProperties => (DocumentProperties)File.BuiltinDocumentProperties;

        public override DocumentProperties CustomDocumentProperties => (DocumentProperties)File.CustomDocumentProperties;

        /// <summary>
        /// A new ServerProperties wrapper is built on every read.
        /// </summary>
        public override ServerProperties ServerProperties => new ServerProperties(File.CustomXMLParts);

        public override CustomXMLParts CustomXmlParts => File.CustomXMLParts;

        public override bool IsCheckedOut()
        {
            bool? canCheckIn = null;
            var retries = 0;
            // Same retry scheme as ExcelApplication.CanCheckOut but with 200 ms pauses: up to 11
            // attempts and about two seconds of waiting before the last busy error is rethrown. A
            // true from CanCheckIn is taken to mean the workbook is checked out.
            while (!canCheckIn.HasValue)
            {
                try
                {
                    canCheckIn = File.CanCheckIn();
                }
                catch (Exception e)
                {
                    if (e.Message.ToUpper().Contains("800AC472"))
                    {
                        log.InfoFormat("CanCheckIn busy.  Retry no. {0}. {1}", retries, e.Message);
                        if (retries > 9)
                            throw;
                        retries++;
                        Thread.Sleep(200);
                    }
                    else
                    {
                        throw;
                    }
                }
            }
            return canCheckIn ?? false;
        }

        public override void Save()
        {
            try
            {
                // Set inside the try so the finally clears it even when Save throws.
                SuspendCustomLogic = true;
                File.Save();
            }
            finally
            {
                SuspendCustomLogic = false;
            }
        }

        public override void SaveAs(string url, int type, bool addToRecentFiles)
        {
            try
            {
                SuspendCustomLogic = true;
                // Positional interop call: path and format come first, the access mode is left
                // unchanged, addToRecentFiles fills its slot, and each remaining option is Missing
                // so Excel applies its defaults.
                File.SaveAs(url, type, Missing.Value, Missing.Value, Missing.Value, Missing.Value, XlSaveAsAccessMode.xlNoChange, Missing.Value, addToRecentFiles, Missing.Value, Missing.Value, Missing.Value);
            }
            finally
            {
                SuspendCustomLogic = false;
            }
        }

        public override void CheckIn(string comments, OfficeUtils.MsoCheckInVersionType type)
        {
            // Passes true for closeDocument, letting Excel close the workbook after check-in as it
            // normally does.
            CheckIn(comments, type, true);
        }

        /// <summary>
        /// Excel closes a workbook it checks in; unless closeDocument is set, that close is cancelled and the
        /// workbook stays open.
        /// </summary>
        public override void CheckIn(string comments, OfficeUtils.MsoCheckInVersionType type, bool closeDocument)
        {
            try
            {
                SuspendCustomLogic = true;
                // preventClose is set before the handler is attached, so the handler never sees a
                // value left from an earlier call.
                preventClose = !closeDocument;
                Application.WorkbookBeforeClose += CheckIn_WorkbookBeforeClose;
                // The first argument saves changes as part of the check-in; the version type is
                // passed as its int value.
                File.CheckInWithVersion(true, comments, Missing.Value, (int)type);
            }
            finally
            {
                // Detaching in finally, even when check-in throws, keeps the handler from
                // cancelling later, unrelated closes of this workbook.
                Application.WorkbookBeforeClose -= CheckIn_WorkbookBeforeClose;
                preventClose = false;
                SuspendCustomLogic = false;
            }
        }

        private void CheckIn_WorkbookBeforeClose(Workbook Wb, ref bool Cancel)
        {
            try
            {
                // The event fires for every workbook Excel closes, so the FullName comparison
                // limits the cancel to this workbook, and only while preventClose is set.
                if (Wb.FullName == File.FullName && preventClose)
                {
                    Cancel = true;
                }
            }
            catch (Exception e)
            {
                // Errors are logged and swallowed so they do not escape into Excel's event
                // dispatch; Cancel then keeps its incoming value.
                log.Error(MethodBase.GetCurrentMethod().Name, e);
            }
        }

        public override void CheckOut()
        {
            try
            {
                SuspendCustomLogic = true;
                // The base CheckOut is wrapped so SuspendCustomLogic covers it like the other
                // operations.
                base.CheckOut();
            }
            finally
            {
                SuspendCustomLogic = false;
            }
        }

        public override void DiscardCheckout()
        {
            try
            {
                SuspendCustomLogic = true;
                // Checking in with save set to false returns the workbook to the checked-in state
                // without saving its changes.
                File.CheckInWithVersion(false, Missing.Value, Missing.Value, Missing.Value);
            }
            finally
            {
                SuspendCustomLogic = false;
            }
        }

        public override void Close(OfficeUtils.MsoSaveOptions saveChanges)
        {
            // Captured before the try, so the finally can restore the caller's DisplayAlerts
            // whichever branch ran.
            var excel = File.Application;
            var displayAlertsPrevious = excel.DisplayAlerts;
            try
            {
                SuspendCustomLogic = true;
                // Turned off and, unlike SuspendCustomLogic and DisplayAlerts, not restored
                // afterwards.
                MonitorEditMode = false;
                // Any value other than these three closes nothing, though the finally still resets
                // the flags.
                switch (saveChanges)
                {
                    // Missing leaves the save decision to Excel, and alerts stay as they were, so
                    // Excel can prompt about unsaved changes.
                    case OfficeUtils.MsoSaveOptions.PromptToSaveChanges:
                        File.Close(Missing.Value, Missing.Value, Missing.Value);
                        break;
                    case OfficeUtils.MsoSaveOptions.SaveChanges:
                        // Alerts are suppressed so no prompt appears; true saves the workbook
                        // before it closes.
                        excel.DisplayAlerts = false;
                        File.Close(true, Missing.Value, Missing.Value);
                        break;
                    case OfficeUtils.MsoSaveOptions.DoNotSaveChanges:
                        // Alerts are suppressed so no prompt appears; false closes the workbook
                        // without saving.
                        excel.DisplayAlerts = false;
                        File.Close(false, Missing.Value, Missing.Value);
                        break;
                }
            }
            finally
            {
                SuspendCustomLogic = false;
                excel.DisplayAlerts = displayAlertsPrevious;
            }
        }

        public override void Open(string fullname)
        {
            try
            {
                SuspendCustomLogic = true;
                // The workbook returned by the application's OpenFile replaces the wrapped interop
                // object.
                File = OfficeApplication.OpenFile(fullname);
            }
            finally
            {
                SuspendCustomLogic = false;
            }
        }

        public override void UnlockServerFile()
        {
            File.LockServerFile();
        }

        /// <summary>
        /// Sheets includes chart sheets as well as worksheets, while Worksheets holds worksheets
        /// only.
        /// </summary>
        public Sheets Sheets => File.Sheets;

        public Sheets Worksheets => File.Worksheets;

        /// <summary>
        /// Allows conversion from a file extension to a XL file format type.
        /// </summary>
        /// <param name="extensionOrFilename">Extension in the form '.xlsx'</param>
        /// <returns>The XlFileFormat enumeration</returns>
        public static int xlGetFileFormat(string extensionOrFilename)
        {
            // Input containing a dot is treated as a file name: 'Report.Final.XLSM' gives '.XLSM'
            // from Path.GetExtension, then 'XLSM' after trimming, then 'xlsm' below. Input without
            // a dot, such as 'csv', is matched as it is, and a name with no extension becomes
            // empty and reaches the default throw.
            if (extensionOrFilename.Contains("."))
            {
                extensionOrFilename = Path.GetExtension(extensionOrFilename);
                extensionOrFilename = extensionOrFilename.TrimStart('.');
            }
            // Matching ignores case. Some extensions share a format, such as mht with mhtml and
            // htm with html, and any unlisted extension throws InvalidOperationException.
            switch (extensionOrFilename.ToLower())
            {
                case "xlsx":
                    return (int)XlFileFormat.xlOpenXMLWorkbook;
                case "xlsm":
                    return (int)XlFileFormat.xlOpenXMLWorkbookMacroEnabled;
                case "xlsb":
                    return (int)XlFileFormat.xlExcel12; 
                case "xls":
                    return (int)XlFileFormat.xlWorkbookNormal;
                case "mht":
                    return (int)XlFileFormat.xlWebArchive;
                case "mhtml":
                    return (int)XlFileFormat.xlWebArchive;
                case "htm":
                    return (int)XlFileFormat.xlHtml;
                case "html":
                    return (int)XlFileFormat.xlHtml;
                case "xltx":
                    return (int)XlFileFormat.xlOpenXMLTemplate;
                case "xltm":
                    return (int)XlFileFormat.xlOpenXMLTemplateMacroEnabled;
                case "xlt":
                    return (int)XlFileFormat.xlTemplate8;
                case "xlam":
                    return (int)XlFileFormat.xlOpenXMLAddIn;
                case "txt":
                    return (int)XlFileFormat.xlTextWindows;
                case "xml":
                    return (int)XlFileFormat.xlXMLSpreadsheet;
                case "csv":
                    return (int)XlFileFormat.xlCSV;
                case "dif":
                    return (int)XlFileFormat.xlDIF;
                case "slk":
                    return (int)XlFileFormat.xlSYLK;
                case "xla":
                    return (int)XlFileFormat.xlAddIn;
                case "pdf":
                    return 57;
                case "ods":
                    return (int)XlFileFormat.xlOpenDocumentSpreadsheet;
                default:
                    throw new System.InvalidOperationException("Invalid file extension.");
            }
        }

        /// <summary>
        /// Same probe as ExcelApplication.IsEditing, reached through a cast. If the application is
        /// not an ExcelApplication, or Interactive is already off, nothing is toggled and false is
        /// returned. An exception from toggling returns true.
        /// </summary>
        public bool IsEditing
        {
            get
            {
                try
                {
                    var excelApplication = OfficeApplication as ExcelApplication;
                    if (excelApplication != null && excelApplication.Interactive)
                    {
                        // toggle interactivity to determine if the application is in edit mode where writing values and whatnot.
                        excelApplication.Interactive = false;
                        excelApplication.Interactive = true;
                    }
                }
                catch (Exception)
                {
                    return true;
                }
                // i haven't figured out a better way to determine if the run loop has ended event if
                // readonly mode has been turned on and off again.
                return false;
            }
        }
    }
}
