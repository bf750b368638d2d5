using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows;
using DMFUtilities;
using Microsoft.Office.Interop.Word;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Windows;
using Application = Microsoft.Office.Interop.Word.Application;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Manages opening, saving and inserting library files for one Word application instance (the Word add-in's
    /// automation service, and Outlook's Word editor for pictures).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public class DmfWordManager : DmfManagerBase, IDmfWordManager
    {
        private static readonly List<string> OpenFileTypes = new List<string> { "docx", "docm", "dotx", "dotm", "doc", "dot", "rtf", "txt", "xml", "mht", "htm", "html" };
        private readonly Application _Application;

        public DmfWordManager(Application application)
        {
            _Application = application;
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
        }

        public Application Application => _Application;

        public bool OpenFile()
        {
            return OpenFile(null, false);
        }

        public bool OpenFile(Uri location, bool isRecentLocation = false)
        {
            WPFExtensions.DMFApplication.Current.EnsureSynchronizationContext();

            var dlg = location != null
                ? new OpenDialog(OpenFileTypes, DMFLanguageCentre.AllxFiles("Word"), location, isRecentLocation)
                : new OpenDialog(OpenFileTypes, DMFLanguageCentre.AllxFiles("Word"));
            try
            {
                dlg.ShowDialog();
                if (dlg.SelectedListItems == null || dlg.SelectedListItems.Count == 0)
                    return false;
                foreach (FileListItem item in new List<FileListItem>(dlg.SelectedListItems))
                {
                    bool isCheckedOutToSomeoneElse = !string.IsNullOrEmpty(item.CheckedOutStatus) && !item.CheckedOutToMe;
                    Application application = _Application;
                    LorneLor.OfficeFileHelper.Word.OpenFile(item.FullFilePath, item.SitePath, item.ListID, dlg.ReadOnly, isCheckedOutToSomeoneElse, ref application);
                }
                return true;
            }
            finally
            {
                dlg.Close();
            }
        }

        public Task<bool> SaveFileAsync()
        {
            return SaveFileAsync(properties: null, path: null);
        }

        /// <param name="saveCompleteAction">Invoked after SaveComplete and DiscardCheckout operations.</param>
        public async Task<bool> SaveFileAsync(Hashtable properties, string path = null, bool suppressProfiling = false, bool isRecentLocation = false, Action<bool> saveCompleteAction = null, bool hideProperties = false)
        {
            WPFExtensions.DMFApplication.Current.EnsureSynchronizationContext();

            if (_Application.Documents.Count == 0)
                return false;

            var settings = GetSettings();
            settings.InitialiseStandardSaveOptions();
            var word = new LorneLor.OfficeFileHelper.Word();
            word.SetDefaultSaveLocation(settings, _Application);

            var f = new DmfWordDocument(_Application.ActiveDocument) { DefaultProperties = properties, HideDefaultProperties = hideProperties };
            return await OfficeFileSaveAs.SaveFileAsync(f, path, GetSupportedFileTypes(), suppressProfiling, isRecentLocation, saveCompleteAction,
                (doc, location, format, cultureInfo) => word.BounceFileAsync(doc.File, doc.ServerProperties, new Dictionary<string, string>(), location.ListPath,
                    location.ListTitle, location.WebUrl, location.FileName, format, location.GetServer(), location.WebUrl, cultureInfo));
        }

        /// <summary>A picture from the library at the cursor: downloaded, or linked to its URL.</summary>
        public void InsertPicture()
        {
            Insert(false, (items, asLink) =>
            {
                if (asLink)
                {
                    foreach (var item in items)
                        _Application.Selection.InlineShapes.AddPicture(item.FullFilePath, LinkToFile: true, SaveWithDocument: false);
                    return;
                }
                Download(items, localFilePath => _Application.Selection.InlineShapes.AddPicture(localFilePath));
            });
        }

        /// <summary>The text of a library file at the cursor.</summary>
        public void InsertTextFile()
        {
            Insert(false, (items, asLink) => Download(items, localFilePath => _Application.Selection.InsertFile(localFilePath)));
        }

        /// <summary>A link to a library file at the cursor, showing the file's name.</summary>
        public void InsertHyperlink()
        {
            Insert(true, (items, asLink) =>
            {
                foreach (var item in items)
                    _Application.ActiveDocument.Hyperlinks.Add(_Application.Selection.Range, item.FullFilePath, TextToDisplay: item.FileName);
            });
        }

        /// <summary>Shows the Insert dialog and inserts its selection into the active, unprotected document.</summary>
        private void Insert(bool insertLink, Action<List<FileListItem>, bool> insert)
        {
            if (_Application.Documents.Count == 0 || _Application.ActiveDocument.ProtectionType != WdProtectionType.wdNoProtection)
            {
                ShowOpenDocumentRequired();
                return;
            }

            WPFExtensions.DMFApplication.Current.EnsureSynchronizationContext();

            try
            {
                var selectedItems = ChooseFiles(insertLink, out bool asLink);
                insert(selectedItems, asLink);
            }
            catch (Exception ex)
            {
                Trace.WriteWarning("Error inserting into the document. " + ex.Message);
            }
        }

        private static void ShowOpenDocumentRequired() =>
            MessageBox.Show(DMFLanguageCentre.P171_AnOpenDocumentIsRequiredForThisOperation(), System.Windows.Application.Current.Resources["_DMF_BrandNameLong"].ToString(), MessageBoxButton.OK, MessageBoxImage.Asterisk);

        /// <summary>The files the user picks in the Insert dialog, closed before they are inserted. WPF (this dialog, the
        /// message box above) stays out of Insert, so that Insert compiles where WPF is missing.</summary>
        private static List<FileListItem> ChooseFiles(bool insertLink, out bool asLink)
        {
            var dlg = new InsertDialog(insertLink);
            try
            {
                dlg.ShowDialog();
                asLink = dlg.AsLink;
                return new List<FileListItem>(dlg.SelectedListItems);
            }
            finally
            {
                dlg.Close();
            }
        }

        /// <summary>Downloads the items on a worker and inserts each local copy.</summary>
        private static void Download(List<FileListItem> items, Action<string> insert)
        {
            _ = Task.Run(async () =>
            {
                using (var lfd = new ListFileDownloader(items.Count, true))
                {
                    foreach (string localFilePath in await lfd.Download(items))
                        insert(localFilePath);
                }
            });
        }

        protected override IntPtr GetWindowHandle()
        {
            try
            {
                return new IntPtr(_Application.ActiveWindow.Hwnd);
            }
            catch { }
            return IntPtr.Zero;
        }

        protected override string GetApplicationName()
        {
            return "Word";
        }

        protected override string GetApplicationVersion()
        {
            return _Application.Version.GetMajorVersion();
        }

        protected override string GetSupportedFileTypes()
        {
            return ".docx|.docm|.dotx|.dotm|.doc|.dot|.rtf|.txt|.pdf|.xps|.mht|.htm|.html|.xml";
        }

        public void Dispose()
        {
            AppDomain.CurrentDomain.AssemblyResolve -= CurrentDomain_AssemblyResolve;
        }

        private Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            return AssemblyResolveHelper.Resolve(sender, args);
        }
    }
}
