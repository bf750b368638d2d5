/*
 * Wraps a running Excel instance behind the shared OfficeApplication contract, forwarding most
 * members straight to the interop Application. The constructor builds the workbook collection,
 * from the inherited factory when one is set and otherwise as ExcelWorkbooks. It listens for that
 * collection's edit-mode changes, which refresh the ribbon and are re-raised as
 * WorkbookEditModeChanged. Macro calls log and return null for COM failures that UnableToRunMacro
 * accepts, and check-out queries retry while Excel reports itself busy. IsEditing probes whether
 * Excel is in cell edit mode by toggling Interactive.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Excel;
using log4net;
using Application = Microsoft.Office.Interop.Excel.Application;

namespace rallavik.office.utilities
{

    /// <summary>
    /// Provides event wiring for application events.
    /// </summary>
    /// 
    public class ExcelApplication : OfficeApplication, IExcelApplication
    {
        private static readonly ILog log = LogManager.GetLogger
            (MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Format string whose {0} receives the macro name; both RunMacro overloads log it as a
        /// warning just before returning null.
        /// </summary>
        private const string ERROR_UnableToRunMacro = "Unable to run macro '{0}'. This macro may not be required. RallaVik uses macros to allow customers to customize our products.";
        private readonly OfficeFiles _Files;

        public event OfficeFile.OfficeFileEventHandler WorkbookEditModeChanged;



        /// <summary>
        /// Gets the office application wrapper for this object.
        /// </summary>
        public new IExcelApplication OfficeApplication => this;

        /// <summary>
        /// The Excel application interop.
        /// </summary>
        public new Application Application => base.Application;

        /// <summary>
        /// These explicit IExcelApplication members cast the object-typed base results to Workbook,
        /// so a caller holding the interface gets typed workbooks while the base overrides keep
        /// returning object.
        /// </summary>
        Workbook IExcelApplication.ActiveFile => (Workbook)ActiveFile;

        Workbook IExcelApplication.GetFile(string name) => (Workbook)GetFile(name);

        Workbook IExcelApplication.OpenFile(string name) => (Workbook)OpenFile(name);

        /// <summary>
        /// Create a new instance of the ExcelApplication class.
        /// </summary>
        public ExcelApplication(Application application, Func<OfficeApplication, bool, OfficeFiles> officeFilesFactory = null)
            : base(application, officeFilesFactory)
        {
            // Runs after base construction, so the inherited OfficeFilesFactory is already
            // available; when none was supplied, an ExcelWorkbooks collection is created instead.
            _Files = OfficeFilesFactory != null ? OfficeFilesFactory(this, true) : new ExcelWorkbooks(this,true);
            _Files.FileEditModeChanged += workbook_FileEditModeChanged;
        }

        private void workbook_FileEditModeChanged(IOfficeFile file)
        {
            // Ribbon may be unset; when it is set, invalidating it makes the UI re-query its
            // control states so they reflect the new edit mode before subscribers are told.
            if (Ribbon != null)
            {
                Ribbon.Invalidate();
            }
            if (WorkbookEditModeChanged != null)
            {
                WorkbookEditModeChanged(file);
            }
        }

        public override OfficeFiles Files => _Files;

        public override object ActiveFile => Application.ActiveWorkbook;

        public override string Version => Application.Version;

        public override string Caption => Application.Caption;

        public override string ActiveWindowCaption
        {
            get
            {
                try
                {
                    // Any failure here, such as having no active window, yields an empty string
                    // instead of an exception.
                    return Application.ActiveWindow.Caption.ToString();
                }
                catch
                {
                    return string.Empty;
                }
            }
        }

        public override object GetFile(string name) => Application.Workbooks[name];

        public override bool IsFileOpen(string name)
        {
            foreach (var wb in Application.Workbooks)
            {
                // Matches on the workbook name only, not its path, and lower-cases both sides, so
                // 'Book1.XLSX' matches an open 'book1.xlsx'; a null name throws.
                if (((Workbook)wb).Name.ToLower() == name.ToLower())
                    return true;
            }
            return false;
        }

        public override object OpenFile(string name) => Application.Workbooks.Open(name);

        /// <summary>
        /// Type.Missing tells COM interop that the argument is omitted, so this call shares the
        /// one-argument overload's logging and error handling.
        /// </summary>
        public override object RunMacro(string macro) => RunMacro(macro, Type.Missing);

        /// <summary>
        /// DebuggerStepThrough makes the debugger step over this method. Only COM errors that
        /// UnableToRunMacro accepts are absorbed: they log a warning and return null, so callers
        /// must expect null; every other COM error is rethrown with its original stack.
        /// </summary>
        [DebuggerStepThrough]
        public override object RunMacro(string macro, object arg1)
        {
            try
            {
                if (log.IsInfoEnabled)
                {
                    // GetCurrentMethod().Name evaluates to RunMacro, so the line reads like the
                    // call itself, for example 'RunMacro MyMacro(5)'.
                    log.Info(($"{MethodBase.GetCurrentMethod().Name} {macro}({arg1})"));
                }
                return Application.Run(macro, arg1);
            }
            catch (COMException e)
            {
                if (UnableToRunMacro(e))
                {
                    if (log.IsWarnEnabled)
                    {
                        log.Warn((string.Format(ERROR_UnableToRunMacro, macro)));
                    }
                    return null;
                }
                throw;
            }
        }

        /// <summary>
        /// Same handling as the one-argument overload, with all three arguments passed through to
        /// Application.Run.
        /// </summary>
        [DebuggerStepThrough]
        public override object RunMacro(string macro, object arg1, object arg2, object arg3)
        {
            try
            {
                if (log.IsInfoEnabled)
                {
                    log.Info(($"{MethodBase.GetCurrentMethod().Name} {macro}({arg1}, {arg2}, {arg3})"));
                }
                return Application.Run(macro, arg1, arg2, arg3);
            }
            catch (COMException e)
            {
                if (UnableToRunMacro(e))
                {
                    if (log.IsWarnEnabled)
                    {
                        log.Warn((string.Format(ERROR_UnableToRunMacro, macro)));
                    }
                    return null;
                }
                throw;
            }
        }

        [DebuggerStepThrough]
        public override void UpdateStatus(string value)
        {
            try
            {
                Application.StatusBar = value;
            }
            catch
            {
                // Added to protect against a range of possible issues.  For example - communication error with Excel.
            }
        }

        public override bool CanCheckOut(string fullname)
        {
            // Null means Excel has not answered yet; the loop ends only when Excel returns a value
            // or an exception is rethrown.
            bool? canCheckOut = null;
            var retries = 0;
            while (!canCheckOut.HasValue)
            {
                try
                {
                    canCheckOut = Application.Workbooks.CanCheckOut(fullname);
                }
                catch (Exception e)
                {
                    // Only errors whose message contains this code are logged as busy and retried,
                    // each after a 100 ms pause. With retries starting at 0, failures 1 to 10
                    // sleep, and the 11th sees retries at 10 and rethrows, so about one second of
                    // waiting in total.
                    if (e.Message.ToUpper().Contains("800AC472"))
                    {
                        log.InfoFormat("CanCheckOut busy.  Retry no. {0}. {1}", retries, e.Message);
                        if (retries > 9)
                            throw;
                        retries++;
                        Thread.Sleep(100);
                    }
                    else
                    {
                        throw;
                    }
                }
            }
            return canCheckOut ?? false;
        }

        /// <summary>
        /// Attempts to check out a document.
        /// </summary>
        /// <param name="fullname"></param>
        public override void CheckOut(string fullname)
        {
            // Only the method name is logged, not the path being checked out.
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
            Application.Workbooks.CheckOut(fullname);
        }

        public override bool ScreenUpdating
        {
            get => Application.ScreenUpdating;
            set => Application.ScreenUpdating = value;
        }

        public bool DisplayAlerts
        {
            get => Application.DisplayAlerts;
            set => Application.DisplayAlerts = value;
        }

        /// <summary>
        /// Excel exposes the window handle as an int, which is wrapped in an IntPtr here.
        /// </summary>
        public override IntPtr HWND => new IntPtr(Application.Hwnd);

        public override CommandBars CommandBars => Application.CommandBars;

        public override COMAddIns COMAddIns => Application.COMAddIns;

        /// <summary>
        /// Not part of the base contract; ExcelWorkbook reaches it by casting its application to
        /// ExcelApplication.
        /// </summary>
        public bool Interactive
        {
            get => Application.Interactive;
            set => Application.Interactive = value;
        }

        public override void Quit() => Application.Quit();

        /// <summary>
        /// Returns the number of open workbooks in Excel
        /// </summary>
        public override int FileCount => Application.Workbooks.Count;

        /// <summary>
        /// Returns false without probing when Interactive is already off. Otherwise it sets
        /// Interactive off and back on; an exception from either assignment is read as Excel being
        /// in edit mode and returns true.
        /// </summary>
        public bool IsEditing()
        {
            if (!Application.Interactive)
            {
                //the file is wholly not accessible due to cross threading in Excel.
                return false;
            }
            try
            {
                // toggle interactivity to determine if the application is in edit mode where writing values and whatnot.
                Application.Interactive = false;
                Application.Interactive = true;
            }
            catch
            {
                return true;
            }

            // i haven't figured out a better way to determine if the run loop has ended event if
            // readonly mode has been turned on and off again.
            return false;
        }
    }
}
