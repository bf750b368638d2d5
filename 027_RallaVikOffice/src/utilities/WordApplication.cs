using System;
using System.Reflection;
using System.Runtime.InteropServices;
using log4net;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
using Application = Microsoft.Office.Interop.Word.Application;

namespace rallavik.office.utilities
{
    /// <summary>
    /// Wraps the Word application and tracks its web documents.
    /// </summary>
    public class WordApplication : OfficeApplication
    {
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private const string ERROR_UnableToRunMacro = "Unable to run macro '{0}'. This macro may not be required.";
        private readonly OfficeFiles _Files;

        public WordApplication(Application application, Func<OfficeApplication, bool, OfficeFiles> officeFilesFactory = null)
            : base(application, officeFilesFactory)
        {
            _Files = OfficeFilesFactory != null ? OfficeFilesFactory(this, true) : new WordDocuments(this, true);
        }

        public new Application Application => base.Application;

        public override OfficeFiles Files => _Files;

        /// <summary>Word has no active document while none is open.</summary>
        public override object ActiveFile => Application.Documents.Count > 0 ? Application.ActiveDocument : null;

        public override string Version => Application.Version;

        public override string Caption => Application.Caption;

        public override string ActiveWindowCaption
        {
            get
            {
                try
                {
                    return Application.ActiveWindow.Caption;
                }
                catch
                {
                    return string.Empty;
                }
            }
        }

        public override object GetFile(string name) => Application.Documents[name];

        public override bool IsFileOpen(string name)
        {
            foreach (Document document in Application.Documents)
            {
                if (string.Equals(document.Name, name, StringComparison.OrdinalIgnoreCase))
                    return true;
            }
            return false;
        }

        public override object OpenFile(string name) => Application.Documents.Open(name);

        public override object RunMacro(string macro) => RunMacro(macro, Type.Missing, Type.Missing, Type.Missing);

        public override object RunMacro(string macro, object arg1) => RunMacro(macro, arg1, Type.Missing, Type.Missing);

        public override object RunMacro(string macro, object arg1, object arg2, object arg3)
        {
            try
            {
                return Application.Run(macro, arg1, arg2, arg3);
            }
            catch (COMException e) when (UnableToRunMacro(e))
            {
                log.Warn(string.Format(ERROR_UnableToRunMacro, macro));
                return null;
            }
        }

        public override void UpdateStatus(string value)
        {
            try
            {
                Application.StatusBar = value;
            }
            catch
            {
                // A status message is not worth failing the caller over.
            }
        }

        public override bool CanCheckOut(string fullname) => Application.Documents.CanCheckOut(fullname);

        public override void CheckOut(string fullname) => Application.Documents.CheckOut(fullname);

        public override bool ScreenUpdating
        {
            get => Application.ScreenUpdating;
            set => Application.ScreenUpdating = value;
        }

        /// <summary>Word's main window has the class "OpusApp".</summary>
        public override IntPtr HWND => API.FindWindow("OpusApp", null);

        public override CommandBars CommandBars => Application.CommandBars;

        public override COMAddIns COMAddIns => Application.COMAddIns;

        public override void Quit() => Application.Quit();

        public override int FileCount => Application.Documents.Count;
    }
}
