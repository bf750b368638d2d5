// Stand-in for Microsoft.Office.Interop.Word.ApplicationClass / DocumentClass (Word interop, not served here):
// a Word that holds its documents in memory, with web documents checked out and in on the stand-in library.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Word
{
    public class ApplicationClass : Application
    {
        private readonly List<DocumentClass> _open = new List<DocumentClass>();
        private readonly CommandBarsClass _commandBars;
        private int _newDocuments;

        public ApplicationClass()
        {
            Documents = new DocumentsClass(this, _open);
            _commandBars = new CommandBarsClass(
                id => id == "FileCheckOut" && ActiveDocument is DocumentClass doc && doc.IsWebDocument && !doc.LibraryFile.CheckedOut,
                id => ((DocumentClass)ActiveDocument).LibraryFile.CheckedOut = true);
        }

        /// <summary>The macros Run finds, by name.</summary>
        public Dictionary<string, Func<object[], object>> Macros { get; } = new Dictionary<string, Func<object[], object>>();

        public bool Visible { get; set; }
        public Documents Documents { get; }
        public Document ActiveDocument { get; private set; }
        public Window ActiveWindow => ActiveDocument?.ActiveWindow;
        public string Version => "16.0";
        public string Caption => "Word";
        public string StatusBar { get; set; }
        public bool ScreenUpdating { get; set; } = true;
        public bool CheckLanguage { get; set; } = true;
        public CommandBars CommandBars => _commandBars;
        public COMAddIns COMAddIns { get; } = new COMAddInsClass();

        /// <summary>The active window's insertion point. The stand-in shows no dialogs and keeps no recent-file list.</summary>
        public Selection Selection => ActiveWindow?.Selection;
        public Dialogs Dialogs => null;
        public RecentFiles RecentFiles => null;

        public event ApplicationEvents4_DocumentOpenEventHandler DocumentOpen;
        public event ApplicationEvents4_DocumentChangeEventHandler DocumentChange;
        public event ApplicationEvents4_DocumentBeforeCloseEventHandler DocumentBeforeClose;

        public object Run(string MacroName, object varg1 = null, object varg2 = null, object varg3 = null)
        {
            if (!Macros.TryGetValue(MacroName, out var macro))
                throw new COMException("Unable to run the specified macro", unchecked((int)0x80020009));
            return macro(new[] { varg1, varg2, varg3 });
        }

        public void Quit(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null)
        {
            foreach (var doc in _open.ToArray())
                doc.Close(SaveChanges);
        }

        public void Activate()
        {
        }

        internal Document Open(string fileName)
        {
            var doc = _open.Find(d => string.Equals(d.FullName, fileName, StringComparison.OrdinalIgnoreCase));
            if (doc == null)
            {
                doc = new DocumentClass(this, fileName);
                _open.Add(doc);
                DocumentOpen?.Invoke(doc);
            }
            Activate(doc);
            return doc;
        }

        /// <summary>A new document, held in memory under Word's name for it ("Document1", ...).</summary>
        internal Document Add()
        {
            var doc = new DocumentClass(this, "Document" + ++_newDocuments);
            _open.Add(doc);
            Activate(doc);
            return doc;
        }

        internal void Activate(DocumentClass doc)
        {
            ActiveDocument = doc;
            DocumentChange?.Invoke();
            _commandBars.Update();
        }

        /// <summary>Closes the document unless a DocumentBeforeClose handler cancels.</summary>
        internal void Close(DocumentClass doc)
        {
            var cancel = false;
            DocumentBeforeClose?.Invoke(doc, ref cancel);
            if (cancel)
                return;
            _open.Remove(doc);
            ActiveDocument = null;
            if (_open.Count > 0)
                Activate(_open[_open.Count - 1]);
            else
            {
                DocumentChange?.Invoke();
                _commandBars.Update();
            }
        }

        internal class WindowClass : Window
        {
            private readonly Document _doc;

            public WindowClass(Document doc) => _doc = doc;
            public string Caption => _doc.Name + (_doc.ReadOnly ? " [Read-Only]" : "");
            public int Hwnd => 0;
            public WdWindowState WindowState { get; set; }
            public Selection Selection => ((DocumentClass)_doc).SelectionObject;

            public void SetFocus() => ((ApplicationClass)_doc.Application).Activate((DocumentClass)_doc);
        }

        private class DocumentsClass : Documents
        {
            private readonly ApplicationClass _app;
            private readonly List<DocumentClass> _open;

            public DocumentsClass(ApplicationClass app, List<DocumentClass> open)
            {
                _app = app;
                _open = open;
            }

            public Document this[object Index] => Index is int i
                ? _open[i - 1]
                : _open.Find(d => string.Equals(d.Name, Convert.ToString(Index), StringComparison.OrdinalIgnoreCase))
                  ?? throw new COMException("The requested member of the collection does not exist.", unchecked((int)0x800A16D1));

            public int Count => _open.Count;

            public Document Open(object FileName, object ConfirmConversions = null, object ReadOnly = null) => _app.Open(Convert.ToString(FileName));

            public Document Add(object Template = null, object NewTemplate = null, object DocumentType = null, object Visible = null)
            {
                var doc = (DocumentClass)_app.Add();
                if (Template != null)
                    doc.AttachedTemplate = new Template(Convert.ToString(Template));
                return doc;
            }

            public bool CanCheckOut(string FileName) =>
                FileName.StartsWith("http", StringComparison.OrdinalIgnoreCase) && !LibraryFile.Get(FileName).CheckedOut;

            public void CheckOut(string FileName)
            {
                if (!CanCheckOut(FileName))
                    throw new COMException("This file cannot be checked out.", unchecked((int)0x80004005));
                LibraryFile.Get(FileName).CheckedOut = true;
            }

            public IEnumerator GetEnumerator() => _open.ToArray().GetEnumerator();
        }
    }

    public class DocumentClass : DocumentStandIn, Document
    {
        private readonly ApplicationClass _app;

        internal DocumentClass(ApplicationClass app, string fullName) : base(fullName)
        {
            _app = app;
            ActiveWindow = new ApplicationClass.WindowClass(this);
            SelectionObject = new SelectionClass(this);
            HyperlinksObject = new HyperlinksClass(this);
            InlineShapesObject = new InlineShapesClass(this);
        }

        public Application Application => _app;
        public Window ActiveWindow { get; }
        public string Path => FullName.Substring(0, Math.Max(FullName.LastIndexOfAny(new[] { '/', '\\' }), 0));

        /// <summary>The template the document was made from: Normal.dotm in the user's templates folder unless Documents.Add names one.</summary>
        public Template AttachedTemplate { get; internal set; } = new Template(System.IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "Normal.dotm"));
        public int SaveFormat { get; private set; } = (int)WdSaveFormat.wdFormatXMLDocument;
        public bool SpellingChecked { get; set; }
        public bool GrammarChecked { get; set; }
        public object BuiltInDocumentProperties => BuiltInProperties;
        public object CustomDocumentProperties => CustomProperties;
        CustomXMLParts Document.CustomXMLParts => CustomXMLParts;
        public WdProtectionType ProtectionType => WdProtectionType.wdNoProtection;

        /// <summary>What was put at the insertion point (see SelectionClass).</summary>
        public string Text { get; internal set; } = string.Empty;
        public SelectionClass SelectionObject { get; }
        public HyperlinksClass HyperlinksObject { get; }
        public Hyperlinks Hyperlinks => HyperlinksObject;
        public InlineShapesClass InlineShapesObject { get; }
        public WindowsClass Windows => new WindowsClass(ActiveWindow);

        public bool CanCheckin() => CanCheckIn();

        public void SaveAs2(object FileName, object FileFormat = null, object LockComments = null, object Password = null, object AddToRecentFiles = null)
        {
            SaveTo(Convert.ToString(FileName));
            if (FileFormat != null)
                SaveFormat = Convert.ToInt32(FileFormat);
        }

        /// <summary>As in Word, checking in also closes the document.</summary>
        public void CheckInWithVersion(bool SaveChanges, object Comments = null, object MakePublic = null, object VersionType = null)
        {
            CheckInToLibrary(SaveChanges, Comments, VersionType);
            _app.Close(this);
        }

        public void Close(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null)
        {
            if (SaveChanges != null && Convert.ToInt32(SaveChanges) == (int)WdSaveOptions.wdSaveChanges)
                Save();
            _app.Close(this);
        }

        public void RemoveDocumentInformation(WdRemoveDocInfoType RemoveDocInfoType) => RemoveDocumentInformation();
    }
}
