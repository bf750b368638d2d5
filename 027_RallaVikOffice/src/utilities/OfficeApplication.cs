using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace rallavik.office.utilities
{
    /// <summary>
    /// Base of the wrappers around a running Office application: its files, macros, status, check-out and command bars.
    /// </summary>
    public abstract class OfficeApplication
    {
        /// <param name="application">The application's interop object.</param>
        /// <param name="officeFilesFactory">Makes the file collection in place of the application's default one; may be null.</param>
        protected OfficeApplication(object application, Func<OfficeApplication, bool, OfficeFiles> officeFilesFactory)
        {
            if (application is null)
                throw new ArgumentNullException(nameof(application));

            Application = application;
            OfficeFilesFactory = officeFilesFactory;
        }

        /// <summary>
        /// The application's interop object; each wrapper gives it its own type.
        /// </summary>
        public dynamic Application { get; }

        protected Func<OfficeApplication, bool, OfficeFiles> OfficeFilesFactory { get; }

        /// <summary>
        /// The add-in's ribbon, redrawn when a file's edit mode changes.
        /// </summary>
        public IRibbonUI Ribbon { get; set; }

        public abstract OfficeFiles Files { get; }

        public abstract dynamic ActiveFile { get; }

        public abstract string Version { get; }

        public abstract string Caption { get; }

        public abstract string ActiveWindowCaption { get; }

        public abstract dynamic GetFile(string name);

        public abstract bool IsFileOpen(string name);

        public abstract dynamic OpenFile(string name);

        public abstract object RunMacro(string macro);

        public abstract object RunMacro(string macro, object arg1);

        public abstract object RunMacro(string macro, object arg1, object arg2, object arg3);

        public abstract void UpdateStatus(string value);

        public abstract bool CanCheckOut(string fullname);

        public abstract void CheckOut(string fullname);

        public abstract bool ScreenUpdating { get; set; }

        public abstract IntPtr HWND { get; }

        public abstract CommandBars CommandBars { get; }

        public abstract COMAddIns COMAddIns { get; }

        public abstract void Quit();

        public abstract int FileCount { get; }

        /// <summary>
        /// True when the error says the macro could not be found or run: Excel's 0x800A03EC, or the
        /// exception Word and PowerPoint raise (0x80020009).
        /// </summary>
        protected static bool UnableToRunMacro(COMException e)
        {
            var hresult = ExceptionUtility.GetHResult(e);
            return hresult == "0x800A03EC" || hresult == "0x80020009";
        }
    }
}
