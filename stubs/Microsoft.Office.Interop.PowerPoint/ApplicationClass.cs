// Stand-in for Microsoft.Office.Interop.PowerPoint.ApplicationClass / PresentationClass (PowerPoint interop, not served
// here): a PowerPoint that holds its presentations in memory, with web presentations checked out and in on the stand-in
// library; it hands its COM add-ins the application, as PowerPoint connects the DMF add-in.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    public class ApplicationClass : Application
    {
        private readonly List<PresentationClass> _open = new List<PresentationClass>();

        public ApplicationClass() => Presentations = new PresentationsClass(this, _open);

        public Presentations Presentations { get; }
        public Presentation ActivePresentation { get; internal set; }
        public DocumentWindow ActiveWindow => ActivePresentation?.Windows.Item(1);
        public COMAddIns COMAddIns { get; } = new COMAddInsClass();
        public int HWND => 0;
        public MsoTriState Visible { get; set; } = MsoTriState.msoTrue;
        public PpWindowState WindowState { get; set; } = PpWindowState.ppWindowNormal;
        public string Version => "16.0";

        public event EApplication_PresentationOpenEventHandler PresentationOpen;

        public void Activate()
        {
        }

        public void Quit()
        {
            foreach (var presentation in _open.ToArray())
                presentation.Close();
        }

        internal Presentation Open(string fileName)
        {
            var presentation = _open.Find(p => string.Equals(p.FullName, fileName, StringComparison.OrdinalIgnoreCase));
            if (presentation == null)
            {
                presentation = new PresentationClass(this, fileName);
                _open.Add(presentation);
                PresentationOpen?.Invoke(presentation);
            }
            ActivePresentation = presentation;
            return presentation;
        }

        internal void Close(PresentationClass presentation)
        {
            _open.Remove(presentation);
            ActivePresentation = _open.Count > 0 ? _open[_open.Count - 1] : null;
        }

        private class PresentationsClass : Presentations
        {
            private readonly ApplicationClass _app;
            private readonly List<PresentationClass> _open;

            public PresentationsClass(ApplicationClass app, List<PresentationClass> open)
            {
                _app = app;
                _open = open;
            }

            public int Count => _open.Count;

            public Presentation Open(string FileName, object ReadOnly = null, object Untitled = null, object WithWindow = null) => _app.Open(FileName);

            public IEnumerator GetEnumerator() => _open.ToArray().GetEnumerator();
        }
    }

    public class PresentationClass : DocumentStandIn, Presentation
    {
        private readonly ApplicationClass _app;

        internal PresentationClass(ApplicationClass app, string fullName) : base(fullName)
        {
            _app = app;
            Windows = new WindowsClass(this);
        }

        public Application Application => _app;
        public DocumentWindows Windows { get; }
        public object BuiltInDocumentProperties => BuiltInProperties;
        public object CustomDocumentProperties => CustomProperties;
        CustomXMLParts _Presentation.CustomXMLParts => CustomXMLParts;
        MsoTriState _Presentation.Saved { get => Saved ? MsoTriState.msoTrue : MsoTriState.msoFalse; set => Saved = value != MsoTriState.msoFalse; }
        MsoTriState _Presentation.ReadOnly => ReadOnly ? MsoTriState.msoTrue : MsoTriState.msoFalse;

        /// <summary>The stand-in holds no slides, designs or masters.</summary>
        public Slides Slides => null;
        public Designs Designs => null;
        public Master NotesMaster => null;
        public Master HandoutMaster => null;

        public void SaveAs(string FileName, PpSaveAsFileType FileFormat) => SaveTo(FileName);

        /// <summary>As in PowerPoint, checking in also closes the presentation.</summary>
        public void CheckInWithVersion(bool Saved, object Comments, object MakePublic, object VersionType)
        {
            CheckInToLibrary(Saved, Comments, VersionType);
            Close();
        }

        public void Close() => _app.Close(this);

        public void RemoveDocumentInformation(PpRemoveDocInfoType Type) => RemoveDocumentInformation();

        private class WindowsClass : DocumentWindows, DocumentWindow
        {
            private readonly PresentationClass _presentation;

            public WindowsClass(PresentationClass presentation) => _presentation = presentation;

            public DocumentWindow Item(int Index) => this;
            public string Caption => _presentation.Name + (_presentation.ReadOnly ? " [Read-Only]" : "");
            public int HWND => 0;
            public float Left { get; set; }
            public float Top { get; set; }
            public float Width { get; set; }
            public float Height { get; set; }

            /// <summary>The stand-in holds no slides to select.</summary>
            public Selection Selection => null;

            public void Activate() => _presentation._app.ActivePresentation = _presentation;
        }
    }
}
