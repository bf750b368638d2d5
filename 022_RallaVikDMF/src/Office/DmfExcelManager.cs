using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows;
using DMFUtilities;
using Microsoft.Office.Core;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Windows;
using Application = Microsoft.Office.Interop.Excel.Application;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Manages opening, saving and inserting library files for one Excel application instance (the Excel add-in's
    /// automation service).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public class DmfExcelManager : DmfManagerBase, IDmfExcelManager
    {
        private static readonly List<string> OpenFileTypes = new List<string> { "xlsx", "xlsm", "xlsb", "xltx", "xltm", "xls", "xlt", "csv", "xml", "mht", "htm", "html" };
        private readonly Application _Application;

        public DmfExcelManager(Application application)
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
                ? new OpenDialog(OpenFileTypes, DMFLanguageCentre.AllxFiles("Excel"), location, isRecentLocation)
                : new OpenDialog(OpenFileTypes, DMFLanguageCentre.AllxFiles("Excel"));
            try
            {
                dlg.ShowDialog();
                if (dlg.SelectedListItems == null || dlg.SelectedListItems.Count == 0)
                    return false;
                foreach (FileListItem item in new List<FileListItem>(dlg.SelectedListItems))
                {
                    bool isCheckedOutToSomeoneElse = !string.IsNullOrEmpty(item.CheckedOutStatus) && !item.CheckedOutToMe;
                    Application application = _Application;
                    LorneLor.OfficeFileHelper.Excel.OpenFile(item.FullFilePath, item.SitePath, item.ListID, dlg.ReadOnly, isCheckedOutToSomeoneElse, ref application);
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

            if (_Application.Workbooks.Count == 0)
                return false;

            var settings = GetSettings();
            settings.InitialiseStandardSaveOptions();
            var excel = new LorneLor.OfficeFileHelper.Excel();
            excel.SetDefaultSaveLocation(settings, _Application);

            var f = new DmfExcelWorkbook(_Application.ActiveWorkbook) { DefaultProperties = properties, HideDefaultProperties = hideProperties };
            return await OfficeFileSaveAs.SaveFileAsync(f, path, GetSupportedFileTypes(), suppressProfiling, isRecentLocation, saveCompleteAction,
                (workbook, location, format, cultureInfo) => excel.BounceFileAsync(workbook.File, workbook.ServerProperties, new Dictionary<string, string>(), location.ListPath,
                    location.ListTitle, location.WebUrl, location.FileName, format, location.GetServer(), location.WebUrl, cultureInfo));
        }

        /// <summary>Pictures from the library onto the active sheet, downloaded first.</summary>
        public void InsertPicture()
        {
            if (_Application.Workbooks.Count == 0)
            {
                MessageBox.Show(DMFLanguageCentre.P171_AnOpenDocumentIsRequiredForThisOperation(), System.Windows.Application.Current.Resources["_DMF_BrandNameLong"].ToString(), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                return;
            }

            WPFExtensions.DMFApplication.Current.EnsureSynchronizationContext();

            var dlg = new InsertDialog(false);
            try
            {
                dlg.ShowDialog();
                var selectedItems = new List<FileListItem>(dlg.SelectedListItems);
                dlg.Close();
                dlg = null;
                dynamic sheet = _Application.ActiveWorkbook.ActiveSheet;
                _ = Task.Run(async () =>
                {
                    using (var lfd = new ListFileDownloader(selectedItems.Count, true))
                    {
                        foreach (string localFilePath in await lfd.Download(selectedItems))
                            sheet.Shapes.AddPicture(localFilePath, MsoTriState.msoFalse, MsoTriState.msoTrue, 0, 0, -1, -1);
                    }
                });
            }
            catch (Exception ex)
            {
                Trace.WriteWarning("Error inserting picture. " + ex.Message);
            }
            finally
            {
                dlg?.Close();
            }
        }

        protected override IntPtr GetWindowHandle()
        {
            return new IntPtr(_Application.Hwnd);
        }

        protected override string GetApplicationName()
        {
            return "Excel";
        }

        protected override string GetApplicationVersion()
        {
            return _Application.Version.GetMajorVersion();
        }

        protected override string GetSupportedFileTypes()
        {
            return ".xlsx|.xlsm|.xlsb|.xltx|.xltm|.xls|.xlt|.csv|.pdf|.xps|.mht|.htm|.html|.xml";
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
