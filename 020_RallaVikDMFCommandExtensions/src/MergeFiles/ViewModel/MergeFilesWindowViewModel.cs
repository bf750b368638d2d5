/*
 * Backs the merge window. It holds the ordered list of downloaded local files and lets the user
 * reorder, remove, clear and add entries. It turns the list into either one merged PDF or a zip
 * archive, which is uploaded through a save dialog. The list is loaded from MergeFilesCache in
 * InitializeAsync and written back before most operations and on closing. Loading is a busy flag:
 * while it is true, the Can* properties and IsFileSelected are false, and each long operation sets
 * it and clears it in finally.
 */
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.MergeFiles.ExtensionCache;
using RallaVik.DMF.CommandExtensions.MergeFiles.Internal;
using RallaVik.DMF.CommandExtensions.MergeFiles.Model;
using RallaVik.DMF.Interop;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace RallaVik.DMF.CommandExtensions.MergeFiles.ViewModel
{
    public class MergeFilesWindowViewModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #region Backing Store
        private ObservableCollection<LocalFile> _filesToProcess;
        private int _selectedFileIndex;
        private bool _loading;
        private RelayCommand _moveFileUpCommand;
        private RelayCommand _moveFileDownCommand;
        private RelayCommand _removeCommand;
        private RelayCommand _clearCommand;
        private RelayCommand _addFilesCommand;
        private RelayCommand _mergeFilesCommand;
        private RelayCommand _zipFilesCommand;
        #endregion

        #region Public Properties
        /// <summary>
        /// The view model starts busy, so every Can* flag stays false until InitializeAsync has
        /// loaded the list.
        /// </summary>
        public MergeFilesWindowViewModel()
        {
            Loading = true;
        }
        /// <summary>
        /// Must run before any command or OnClosingAsync, because FilesToProcess stays null until
        /// this assigns it. It then subscribes to the collection's changes and clears Loading.
        /// </summary>
        public async Task InitializeAsync()
        {
            var localFiles = await MergeFilesCache.GetLocalFilesAsync();
            FilesToProcess = new ObservableCollection<LocalFile>(localFiles);
            FilesToProcess.CollectionChanged += OnFilesToProcessChanged;
            Loading = false;
        }
        /// <summary>
        /// Saves the current contents and order to the cache, then detaches the change handler
        /// added in InitializeAsync.
        /// </summary>
        public async Task OnClosingAsync()
        {
            await MergeFilesCache.SaveLocalFilesAsync(FilesToProcess.ToList());
            FilesToProcess.CollectionChanged -= OnFilesToProcessChanged;
        }

        public ObservableCollection<LocalFile> FilesToProcess
        {
            get => _filesToProcess;
            // Replacing the collection raises change notices for every property derived from it.
            // The setter does not subscribe to the new collection's CollectionChanged;
            // InitializeAsync does that after assigning.
            set
            {
                _filesToProcess = value;
                OnPropertyChanged(nameof(FilesToProcess));
                OnPropertyChanged(nameof(CanClear));
                OnPropertyChanged(nameof(CanMergeFiles));
                OnPropertyChanged(nameof(CanZipFiles));
                OnPropertyChanged(nameof(IsFileSelected));
                OnPropertyChanged(nameof(WindowTitle));
            }
        }
        /// <summary>
        /// Bound to the list's selection. A negative value makes IsFileSelected false and fails the
        /// index checks in MoveFileUp and RemoveFileAsync.
        /// </summary>
        public int SelectedFileIndex
        {
            get => _selectedFileIndex;
            set
            {
                _selectedFileIndex = value;
                OnPropertyChanged(nameof(SelectedFileIndex));
                OnPropertyChanged(nameof(IsFileSelected));

            }
        }
        public bool Loading
        {
            get => _loading;
            set
            {
                _loading = value;
                OnPropertyChanged(nameof(Loading));
                OnPropertyChanged(nameof(CanMergeFiles));
                OnPropertyChanged(nameof(CanZipFiles));
                OnPropertyChanged(nameof(IsFileSelected));
                OnPropertyChanged(nameof(CanClear));
                OnPropertyChanged(nameof(IsFileListAvailable));
            }
        }
        /// <summary>
        /// Shows the file count when the list is not empty; e.g. 3 files gives "3 " followed by the
        /// _DMF_Files resource. Otherwise it shows the _DMF_MergeFiles resource.
        /// </summary>
        public string WindowTitle
        {
            get
            {
                if (FilesToProcess?.Count > 0)
                {
                    return $"{FilesToProcess.Count} {Application.Current.Resources["_DMF_Files"]}";
                }
                return Application.Current.Resources["_DMF_MergeFiles"].ToString();
            }
        }
        public string MergeFilename
        {
            get => _mergeFilename;
            set
            {
                _mergeFilename = value;
                OnPropertyChanged(nameof(MergeFilename));
                OnPropertyChanged(nameof(CanMergeFiles));
            }
        }
        /// <summary>
        /// Default output name; MergeFilesAsync appends .pdf when the text does not already end
        /// with it.
        /// </summary>
        private string _mergeFilename = "MergedFiles.pdf";
        /// <summary>
        /// True only with a non-empty output name, at least one file FileHelper can merge to PDF,
        /// and no operation in progress. Files that fail conversion are skipped later and do not
        /// stop the merge.
        /// </summary>
        public bool CanMergeFiles
        {
            get
            {
                return !string.IsNullOrEmpty(MergeFilename) &&
                        FilesToProcess?.Count > 0 &&
                        FilesToProcess.Any(x => FileHelper.CanBeMergedToPDF(x.FilePath)) &&
                        !Loading;
            }
        }
        /// <summary>
        /// Unlike CanMergeFiles, any file counts here. The output name is still required, although
        /// the archive is always named ZipFiles.zip.
        /// </summary>
        public bool CanZipFiles
        {
            get
            {
                return !string.IsNullOrEmpty(MergeFilename) &&
                       FilesToProcess?.Count > 0 &&
                       !Loading;
            }
        }
        public bool IsFileSelected
        {
            get { return FilesToProcess?.Count > 0 && SelectedFileIndex >= 0 && !Loading; }
        }

        public bool CanClear
        {
            get { return FilesToProcess?.Count > 0 && !Loading; }
        }
        public bool IsFileListAvailable
        {
            get => !Loading;
        }

        #endregion

        #region Commands
        /// <summary>
        /// Each command is created on first read and cached in its backing field, so every later
        /// read returns the same instance.
        /// </summary>
        public ICommand MoveFileUpCommand
        {
            get
            {
                return _moveFileUpCommand ??
                    (_moveFileUpCommand = new RelayCommand(x => { MoveFileUp(); }));
            }
        }
        public ICommand MoveFileDownCommand
        {
            get
            {
                return _moveFileDownCommand ??
                    (_moveFileDownCommand = new RelayCommand(x => { MoveFileDown(); }));
            }
        }
        /// <summary>
        /// The command does not await these async lambdas, so each target method catches and logs
        /// its own exceptions.
        /// </summary>
        public ICommand RemoveCommand
        {
            get
            {
                return _removeCommand ??
                    (_removeCommand = new RelayCommand(async x => { await RemoveFileAsync(); }));
            }
        }
        public ICommand ClearCommand
        {
            get
            {
                return _clearCommand ??
                    (_clearCommand = new RelayCommand(async x => { await DeleteFilesAsync(); }));
            }
        }
        public ICommand AddFilesCommand
        {
            get
            {
                return _addFilesCommand ??
                    (_addFilesCommand = new RelayCommand(async x => { await AddFilesAsync(); }));
            }
        }
        /// <summary>
        /// The command parameter is an element inside the window. Window.GetWindow finds that
        /// window so it can be closed after a successful upload.
        /// </summary>
        public ICommand MergeFilesCommand
        {
            get
            {
                return _mergeFilesCommand ??
                    (_mergeFilesCommand = new RelayCommand(async x => { await MergeFilesAsync(Window.GetWindow(x as System.Windows.DependencyObject)); }));
            }
        }
        public ICommand ZipFilesCommand
        {
            get
            {
                return _zipFilesCommand ??
                    (_zipFilesCommand = new RelayCommand(async x => { await ZipFilesAsync(Window.GetWindow(x as System.Windows.DependencyObject)); }));
            }
        }
        /// <summary>
        /// Adding, removing, moving and clearing can change the count or order, so every derived
        /// flag and the title are refreshed.
        /// </summary>
        private void OnFilesToProcessChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            OnPropertyChanged(nameof(CanClear));
            OnPropertyChanged(nameof(CanMergeFiles));
            OnPropertyChanged(nameof(CanZipFiles));
            OnPropertyChanged(nameof(IsFileSelected));
            OnPropertyChanged(nameof(WindowTitle));
        }
        private void MoveFileUp()
        {
            try
            {
                // Moving up needs an item above: index 2 moves the item to 1, and index 0 does
                // nothing. Only the item moves; SelectedFileIndex is not changed here.
                if (SelectedFileIndex > 0)
                {
                    int newIndex = SelectedFileIndex - 1;
                    FilesToProcess.Move(SelectedFileIndex, newIndex);
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex.Message);
            }
        }
        private void MoveFileDown()
        {
            try
            {
                // With 3 items, index 1 moves to 2, while index 2 fails the check and nothing
                // moves.
                if (SelectedFileIndex + 1 < FilesToProcess.Count)
                {
                    int newIndex = SelectedFileIndex + 1;
                    FilesToProcess.Move(SelectedFileIndex, newIndex);
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex.Message);
            }
        }
        private async Task RemoveFileAsync()
        {
            try
            {
                // The temp copy is deleted from disk before the entry is removed, and the shorter
                // list is then saved so the cache matches.
                if (SelectedFileIndex > -1 &&
                    SelectedFileIndex < FilesToProcess.Count)
                {
                    FileHelper.DeleteFile(FilesToProcess[SelectedFileIndex].FilePath);
                    FilesToProcess.RemoveAt(SelectedFileIndex);
                    await MergeFilesCache.SaveLocalFilesAsync(FilesToProcess.ToList());
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex.Message);
            }
        }
        private async Task DeleteFilesAsync()
        {
            try
            {
                // An empty or not-yet-loaded list returns before any prompt is shown.
                if (!(FilesToProcess?.Count > 0))
                {
                    return;
                }
                if (MessageBox.Show(
                    Application.Current.Resources["_DMF_MergeFilesConfirmDelete"].ToString(),
                    Application.Current.Resources["_DMF_BrandNameLong"].ToString(),
                    MessageBoxButton.YesNo,
                    MessageBoxImage.Asterisk)
                    != MessageBoxResult.Yes)
                {
                    return;
                }
                // delete all the files in temp dir
                System.IO.Directory.Delete(FilePaths.TempDirectory, true);
                // The list is cleared only after the whole temp folder has been deleted
                // recursively, including any merged or zip output left there. The empty list is
                // then saved.
                FilesToProcess.Clear();
                await MergeFilesCache.SaveLocalFilesAsync(FilesToProcess.ToList());
            }
            catch (Exception ex)
            {
                Logging.LogError(ex.Message);
            }
        }
        private async Task AddFilesAsync()
        {
            try
            {
                Loading = true; // disable commands while we are doing stuff
                // The current list is saved before the dialog opens, so the cache is up to date
                // even if adding fails.
                await MergeFilesCache.SaveLocalFilesAsync(FilesToProcess.ToList());
                var fileDialog = new DMFOpenFileDialog(new List<string> { }, "")
                {
                    Title = Application.Current.Resources["_DMF_AddFilesToMerge"].ToString(),
                    AcceptButtonText = Application.Current.Resources["_DMF_P80_OKAccept"].ToString(),
                    ShowReadOnlyCheckBox = false
                };
                fileDialog.ShowDialog();
                // Returning here still runs finally, so Loading is reset after a cancelled dialog.
                if (!fileDialog.SelectedItems.Any())
                {
                    return;
                }
                var selectedFiles = fileDialog.SelectedItems.ToList();
                var localFiles = await LocalFileUtility.CreateLocalFilesAsync(selectedFiles);
                // Each Add raises CollectionChanged and refreshes the flags; files whose download
                // failed are simply absent.
                foreach (var file in localFiles)
                {
                    FilesToProcess.Add(file);
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex.Message);
            }
            finally
            {
                Loading = false; // enable commands again
            }
        }
        private async Task MergeFilesAsync(Window window)
        {
            try
            {
                Loading = true; // disable commands while we are doing stuff
                // Example: "Report" becomes "Report.pdf", "Report.pdf" is kept as it is, and the
                // next line places the result in the temp folder.
                string mergeFilename = MergeFilename.EndsWith(".pdf") ? MergeFilename : $"{MergeFilename}.pdf";
                mergeFilename = System.IO.Path.Combine(FilePaths.TempDirectory, mergeFilename);
                await MergeFilesCache.SaveLocalFilesAsync(FilesToProcess.ToList());
                // Conversion keeps the list order, so the merged PDF follows the order the user
                // arranged.
                var convertedFiles = await ConvertFilesToPDF(FilesToProcess.ToList());
                if (!convertedFiles.Any())
                {
                    Logging.LogError("No files available for merging.");
                    return;
                }
                if (!(await FileHelper.TryMergePDFFilesAsync(convertedFiles, mergeFilename)))
                {
                    Logging.LogError("Failed to merge files.");
                    return;
                }
                // Reached only after a successful merge: the converted files are deleted, and only
                // the merged output is uploaded.
                DeleteMergedPDFFiles(convertedFiles);
                await UploadFileToSharePointLocationAsync(mergeFilename);
                // The window closes only if every step before it succeeded without returning early
                // or throwing.
                window.Close();
            }
            catch (Exception ex)
            {
                Logging.LogError(ex.Message);
            }
            finally
            {
                Loading = false; // enable commands again
            }
        }
        /// <summary>
        /// Converts the files one at a time. A null or empty result is logged as a warning and
        /// skipped, so the returned list may be shorter than the input, or empty.
        /// </summary>
        private static async Task<List<string>> ConvertFilesToPDF(IEnumerable<LocalFile> filesToConvert)
        {
            var convertedFiles = new List<string>();
            foreach (var file in filesToConvert)
            {
                var convertedToPdf = await FileHelper.ConvertFileToPDFAsync(file.FilePath);
                if (string.IsNullOrEmpty(convertedToPdf))
                {
                    Logging.LogWarning(
                        $"Failed to convert file '{file.FilePath}' to PDF. File is not added to merged PDF."
                    );
                    continue;
                }
                convertedFiles.Add(convertedToPdf);
            }
            return convertedFiles;
        }
        private static void DeleteMergedPDFFiles(IEnumerable<string> convertedFiles)
        {
            foreach (var convertedFile in convertedFiles)
            {
                FileHelper.DeleteFile(convertedFile);
            }
        }
        private async Task ZipFilesAsync(Window window)
        {
            try
            {
                Loading = true; // disable commands while we are doing stuff
                await MergeFilesCache.SaveLocalFilesAsync(FilesToProcess.ToList());
                // The archive has a fixed name in the temp folder, and every listed path is passed
                // to the zip call, whether it can be converted or not.
                var zipArchiveName = System.IO.Path.Combine(FilePaths.TempDirectory, "ZipFiles.zip");
                if (!(await FileHelper.TryZipFilesAsync(FilesToProcess.Select(x => x.FilePath), zipArchiveName)))
                {
                    Logging.LogError("Failed to zip files.");
                    return;
                }
                await UploadFileToSharePointLocationAsync(zipArchiveName);
                window.Close();
            }
            catch (Exception ex)
            {
                Logging.LogError(ex.Message);
            }
            finally
            {
                Loading = false; // loading has stopped
            }
        }
        /// <summary>
        /// Asks for a target through the save dialog, prefilled with the file's name and offering
        /// its extension. If the dialog gives no location, nothing is uploaded and the local file
        /// stays in the temp folder.
        /// </summary>
        private static async Task UploadFileToSharePointLocationAsync(string filePath)
        {
            var fileExtension = System.IO.Path.GetExtension(filePath);
            var saveFileDialog = new DMFSaveFileDialog(
                System.IO.Path.GetFileName(filePath),
                new List<string> { fileExtension },
                "*.*",
                false
                );
            saveFileDialog.ShowDialog();
            var saveLocation = saveFileDialog.FileLocation?.FullUrl;
            if (!string.IsNullOrEmpty(saveLocation))
            {
                // change filename to selected target location file name
                var originalFilename = System.IO.Path.GetFileName(filePath);
                var newFilename = System.IO.Path.GetFileName(saveLocation);
                // Renames the local file to the chosen target name by replacing the name within
                // its path; e.g. ...\MergedFiles.pdf with target .../Q3.pdf becomes ...\Q3.pdf.
                var newFilePath = filePath.Replace(originalFilename, newFilename);
                System.IO.File.Move(filePath, newFilePath);
                await new DMFFileUploader().UploadFileAsync(
                        saveFileDialog.FileLocation,
                        new Interop.Types.miveRenFileProperties(),
                        newFilePath
                    );
                // The renamed local copy is deleted once the upload call has completed.
                FileHelper.DeleteFile(newFilePath);
            }
        }
        #endregion
    }
}
