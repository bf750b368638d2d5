// Stand-in for Microsoft.Office.Interop.Excel.ApplicationClass / WorkbookClass (Excel interop, not served here):
// an Excel that holds its workbooks in memory, with web workbooks checked out and in on the stand-in library.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Excel
{
    public class ApplicationClass : Application
    {
        private readonly List<WorkbookClass> _open = new List<WorkbookClass>();
        private readonly CommandBarsClass _commandBars;
        private bool _interactive = true;

        public ApplicationClass()
        {
            Workbooks = new WorkbooksClass(this, _open);
            _commandBars = new CommandBarsClass(
                id => id == "FileCheckOut" && ActiveWorkbook is WorkbookClass wb && wb.IsWebDocument && !wb.LibraryFile.CheckedOut,
                id => ((WorkbookClass)ActiveWorkbook).LibraryFile.CheckedOut = true);
        }

        /// <summary>While a cell is being edited Excel refuses automation calls with 0x800AC472.</summary>
        public bool CellEditMode { get; set; }

        /// <summary>The macros Run finds, by name.</summary>
        public Dictionary<string, Func<object[], object>> Macros { get; } = new Dictionary<string, Func<object[], object>>();

        public bool Visible { get; set; }
        public Workbooks Workbooks { get; }
        public AddIns AddIns { get; } = new AddInsClass();
        public Workbook ActiveWorkbook { get; private set; }
        public Window ActiveWindow => ActiveWorkbook == null ? null : new WindowClass(ActiveWorkbook.Name + (ActiveWorkbook.ReadOnly ? " [Read-Only]" : ""));
        public string Version => "16.0";
        public string Caption => "Excel";
        public object StatusBar { get; set; }
        public bool ScreenUpdating { get; set; } = true;
        public bool DisplayAlerts { get; set; } = true;
        public int Hwnd => 0;
        public CommandBars CommandBars => _commandBars;
        public COMAddIns COMAddIns { get; } = new COMAddInsClass();

        /// <summary>The stand-in holds no cells and keeps no recent-file list.</summary>
        public object Selection => null;
        public object Columns => null;
        public RecentFiles RecentFiles => null;

        public bool Interactive
        {
            get => _interactive;
            set
            {
                ThrowIfBusy();
                _interactive = value;
            }
        }

        public event AppEvents_WorkbookOpenEventHandler WorkbookOpen;
        public event AppEvents_WorkbookActivateEventHandler WorkbookActivate;
        public event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
        public event AppEvents_WindowActivateEventHandler WindowActivate;

        public object Run(object Macro, object Arg1 = null, object Arg2 = null, object Arg3 = null)
        {
            if (!Macros.TryGetValue(Convert.ToString(Macro), out var macro))
                throw new COMException($"Cannot run the macro '{Macro}'. The macro may not be available in this workbook or all macros may be disabled.", unchecked((int)0x800A03EC));
            return macro(new[] { Arg1, Arg2, Arg3 });
        }

        public void Quit()
        {
            foreach (var wb in _open.ToArray())
                Close(wb);
        }

        internal void ThrowIfBusy()
        {
            if (CellEditMode)
                throw new COMException("Exception from HRESULT: 0x800AC472", unchecked((int)0x800AC472));
        }

        internal Workbook Open(string filename)
        {
            var wb = _open.Find(w => string.Equals(w.FullName, filename, StringComparison.OrdinalIgnoreCase));
            if (wb == null)
            {
                wb = new WorkbookClass(this, filename);
                _open.Add(wb);
                WorkbookOpen?.Invoke(wb);
            }
            Activate(wb);
            return wb;
        }

        internal void Activate(WorkbookClass wb)
        {
            ActiveWorkbook = wb;
            WorkbookActivate?.Invoke(wb);
            WindowActivate?.Invoke(wb, ActiveWindow);
            _commandBars.Update();
        }

        /// <summary>Closes the workbook unless a WorkbookBeforeClose handler cancels.</summary>
        internal void Close(WorkbookClass wb)
        {
            var cancel = false;
            WorkbookBeforeClose?.Invoke(wb, ref cancel);
            if (cancel)
                return;
            _open.Remove(wb);
            ActiveWorkbook = null;
            if (_open.Count > 0)
                Activate(_open[_open.Count - 1]);
            else
                _commandBars.Update();
        }

        private class AddInsClass : List<AddIn>, AddIns
        {
        }

        private class WindowClass : Window
        {
            public WindowClass(string caption) => Caption = caption;
            public string Caption { get; }
        }

        private class WorkbooksClass : Workbooks
        {
            private readonly ApplicationClass _app;
            private readonly List<WorkbookClass> _open;

            public WorkbooksClass(ApplicationClass app, List<WorkbookClass> open)
            {
                _app = app;
                _open = open;
            }

            public Workbook this[object Index] => Index is int i
                ? _open[i - 1]
                : _open.Find(w => string.Equals(w.Name, Convert.ToString(Index), StringComparison.OrdinalIgnoreCase))
                  ?? throw new COMException("Subscript out of range", unchecked((int)0x8002000B));

            public int Count => _open.Count;

            public Workbook Open(string Filename, object UpdateLinks = null, object ReadOnly = null, object Format = null,
                object Password = null, object WriteResPassword = null, object IgnoreReadOnlyRecommended = null,
                object Origin = null, object Delimiter = null, object Editable = null, object Notify = null,
                object Converter = null, object AddToMru = null, object Local = null, object CorruptLoad = null) => _app.Open(Filename);

            /// <summary>A new workbook from the template, held in memory under the template's name.</summary>
            public Workbook Add(object Template = null) => _app.Open(Convert.ToString(Template));

            public bool CanCheckOut(string Filename)
            {
                _app.ThrowIfBusy();
                return Filename.StartsWith("http", StringComparison.OrdinalIgnoreCase) && !LibraryFile.Get(Filename).CheckedOut;
            }

            public void CheckOut(string Filename)
            {
                if (!CanCheckOut(Filename))
                    throw new COMException("This file cannot be checked out.", unchecked((int)0x80004005));
                LibraryFile.Get(Filename).CheckedOut = true;
            }

            public IEnumerator GetEnumerator() => _open.ToArray().GetEnumerator();
        }
    }

    public class WorkbookClass : DocumentStandIn, Workbook
    {
        private readonly ApplicationClass _app;

        internal WorkbookClass(ApplicationClass app, string fullName) : base(fullName) => _app = app;

        public Application Application => _app;
        public string Path => FullName.Substring(0, Math.Max(FullName.LastIndexOfAny(new[] { '/', '\\' }), 0));
        public XlFileFormat FileFormat { get; private set; } = XlFileFormat.xlOpenXMLWorkbook;
        public object BuiltinDocumentProperties => BuiltInProperties;
        public object CustomDocumentProperties => CustomProperties;
        CustomXMLParts Workbook.CustomXMLParts => CustomXMLParts;

        /// <summary>The stand-in holds no sheets.</summary>
        public Sheets Sheets => null;
        public Sheets Worksheets => null;
        public object ActiveSheet => null;
        public bool ReadOnlyRecommended => false;

        bool Workbook.CanCheckIn()
        {
            _app.ThrowIfBusy();
            return CanCheckIn();
        }

        public void SaveAs(object Filename, object FileFormat, object Password, object WriteResPassword, object ReadOnlyRecommended,
            object CreateBackup, XlSaveAsAccessMode AccessMode, object ConflictResolution, object AddToMru, object TextCodepage,
            object TextVisualLayout, object Local)
        {
            SaveTo(Convert.ToString(Filename));
            if (FileFormat is int format)
                this.FileFormat = (XlFileFormat)format;
        }

        /// <summary>As in Excel, checking in also closes the workbook.</summary>
        public void CheckInWithVersion(object SaveChanges, object Comments, object MakePublic, object VersionType)
        {
            CheckInToLibrary(!(SaveChanges is bool save) || save, Comments, VersionType);
            _app.Close(this);
        }

        public void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null)
        {
            if (SaveChanges is bool save && save)
                Save();
            _app.Close(this);
        }

        public void RemoveDocumentInformation(XlRemoveDocInfoType RemoveDocInfoType) => RemoveDocumentInformation();
    }
}
