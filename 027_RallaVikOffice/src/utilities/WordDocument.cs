using System;
using System.IO;
using System.Reflection;
using log4net;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;

namespace rallavik.office.utilities
{
    /// <summary>
    /// Wraps one Word document, running save, close and check-in or check-out with custom logic suspended, and
    /// raising FileClosed when Word closes it.
    /// </summary>
    public class WordDocument : OfficeFile
    {
        protected static ILog s_log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public WordDocument(Document file, OfficeFiles files)
            : base(file, files)
        {
            Application.DocumentBeforeClose += Application_DocumentBeforeClose;
        }

        public event OfficeFileEventHandler FileClosed;

        public Microsoft.Office.Interop.Word.Application Application => File.Application;

        public new Document File
        {
            get => base.File;
            set => base.File = value;
        }

        public Window ActiveWindow => File.ActiveWindow;

        public override bool ServerLocked => IsCheckedOut() || ReadOnly;

        public override string Name => File.Name;

        public override string FullName => InSharePointDrafts
            ? CustomDocumentProperties.TryGetPropertyValue(SharePointDraftsProperty, string.Empty)
            : File.FullName;

        public override int Type => File.SaveFormat;

        public override bool Saved
        {
            get => File.Saved;
            set => File.Saved = value;
        }

        public override bool ReadOnly => File.ReadOnly;

        public override DocumentProperties BuiltInDocumentProperties => (DocumentProperties)File.BuiltInDocumentProperties;

        public override DocumentProperties CustomDocumentProperties => (DocumentProperties)File.CustomDocumentProperties;

        public override ServerProperties ServerProperties => new ServerProperties(File.CustomXMLParts);

        public override CustomXMLParts CustomXmlParts => File.CustomXMLParts;

        public override bool IsCheckedOut() => File.CanCheckin();

        public override void Save()
        {
            try
            {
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
                File.SaveAs2(url, type, AddToRecentFiles: addToRecentFiles);
            }
            finally
            {
                SuspendCustomLogic = false;
            }
        }

        public override void CheckIn(string comments, OfficeUtils.MsoCheckInVersionType type)
        {
            CheckIn(comments, type, true);
        }

        /// <summary>
        /// Word closes a document it checks in; unless closeDocument is set, it is opened again without raising
        /// FileClosed.
        /// </summary>
        public override void CheckIn(string comments, OfficeUtils.MsoCheckInVersionType type, bool closeDocument)
        {
            string fullname = FullName;
            try
            {
                SuspendCustomLogic = true;
                SuspendOfficeCloseEvents = !closeDocument;
                File.CheckInWithVersion(true, comments, false, (int)type);
                if (!closeDocument)
                    Open(fullname);
            }
            finally
            {
                SuspendOfficeCloseEvents = false;
                SuspendCustomLogic = false;
            }
        }

        public override void DiscardCheckout()
        {
            try
            {
                SuspendCustomLogic = true;
                File.CheckInWithVersion(false);
            }
            finally
            {
                SuspendCustomLogic = false;
            }
        }

        public override void Close(OfficeUtils.MsoSaveOptions saveChanges)
        {
            try
            {
                SuspendCustomLogic = true;
                MonitorEditMode = false;
                // MsoSaveOptions has the values of WdSaveOptions.
                File.Close((WdSaveOptions)saveChanges);
            }
            finally
            {
                SuspendCustomLogic = false;
            }
        }

        public override void Open(string fullname)
        {
            try
            {
                SuspendCustomLogic = true;
                File = Application.Documents.Open(fullname);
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

        private void Application_DocumentBeforeClose(Document Doc, ref bool Cancel)
        {
            try
            {
                if (SuspendOfficeCloseEvents || !ReferenceEquals(Doc, File))
                    return;
                FileClosed?.Invoke(this);
            }
            catch (Exception e)
            {
                s_log.Error(MethodBase.GetCurrentMethod().Name, e);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                try
                {
                    Application.DocumentBeforeClose -= Application_DocumentBeforeClose;
                }
                catch (Exception e)
                {
                    s_log.Warn(MethodBase.GetCurrentMethod().Name, e);
                }
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The Word save format of an extension ('.docx', 'docx') or file name; unknown extensions throw.
        /// </summary>
        public static int wdGetFileFormat(string extensionOrFilename)
        {
            if (extensionOrFilename.Contains("."))
            {
                extensionOrFilename = Path.GetExtension(extensionOrFilename).TrimStart('.');
            }
            switch (extensionOrFilename.ToLower())
            {
                case "docx":
                    return (int)WdSaveFormat.wdFormatXMLDocument;
                case "docm":
                    return (int)WdSaveFormat.wdFormatXMLDocumentMacroEnabled;
                case "dotx":
                    return (int)WdSaveFormat.wdFormatXMLTemplate;
                case "dotm":
                    return (int)WdSaveFormat.wdFormatXMLTemplateMacroEnabled;
                case "doc":
                    return (int)WdSaveFormat.wdFormatDocument;
                case "dot":
                    return (int)WdSaveFormat.wdFormatTemplate;
                case "rtf":
                    return (int)WdSaveFormat.wdFormatRTF;
                case "txt":
                    return (int)WdSaveFormat.wdFormatText;
                case "htm":
                case "html":
                    return (int)WdSaveFormat.wdFormatHTML;
                case "mht":
                case "mhtml":
                    return (int)WdSaveFormat.wdFormatWebArchive;
                case "xml":
                    return (int)WdSaveFormat.wdFormatXML;
                case "pdf":
                    return (int)WdSaveFormat.wdFormatPDF;
                case "xps":
                    return (int)WdSaveFormat.wdFormatXPS;
                default:
                    throw new InvalidOperationException("Invalid file extension.");
            }
        }

        /// <summary>Check Language is a setting of the document's Word application.</summary>
        public static bool GetCheckLanguage(object document) => ((Document)document).Application.CheckLanguage;

        public static void SetCheckLanguage(object document, bool value) => ((Document)document).Application.CheckLanguage = value;

        public static bool GetSpellingChecked(object document) => ((Document)document).SpellingChecked;

        public static void SetSpellingChecked(object document, bool value) => ((Document)document).SpellingChecked = value;

        public static bool GetGrammarChecked(object document) => ((Document)document).GrammarChecked;

        public static void SetGrammarChecked(object document, bool value) => ((Document)document).GrammarChecked = value;
    }
}
