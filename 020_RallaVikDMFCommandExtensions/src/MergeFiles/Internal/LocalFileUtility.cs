/*
 * Downloads SharePoint file-list selections into the shared temp folder and wraps each downloaded
 * path as a LocalFile. Both overloads reduce their input to a list of full file paths plus the
 * site path of the first item. They then call one private routine that creates the folder if
 * needed, downloads through FileHelper and maps the results. Errors do not reach the caller: they
 * are logged and turn into an empty list.
 */
using Microsoft.SharePoint.Client;
using RallaVik.DMF.CommandExtensions.Helpers;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using System.Linq;
using RallaVik.DMF.CommandExtensions.MergeFiles.Model;
using RallaVik.DMF.Interop.Types;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Interop;
namespace RallaVik.DMF.CommandExtensions.MergeFiles.Internal
{
    internal static class LocalFileUtility
    {
        internal static async Task<List<LocalFile>> CreateLocalFilesAsync(IList<SpFileListItem> selectedSharePointFiles)
        {
            var filePaths =
                selectedSharePointFiles.Select(x => x.FullFilePath).ToList();
            // The site of the first selected item is used for every path, and an empty selection
            // gives a null site and so an empty result.
            return
                await CreateLocalFilesFromSharePointFilesAsync(selectedSharePointFiles.FirstOrDefault()?.SitePath, filePaths);
        }

        internal static async Task<List<LocalFile>> CreateLocalFilesAsync(IList<IDMFFileListItem> selectedSharePointFiles)
        {
            var filePaths =
                selectedSharePointFiles.Select(x => x.FullFilePath).ToList();
            return
                await CreateLocalFilesFromSharePointFilesAsync(selectedSharePointFiles.FirstOrDefault()?.SitePath, filePaths);
        }

        private static async Task<List<LocalFile>> CreateLocalFilesFromSharePointFilesAsync(
            string webUrl, IList<string> filePaths)
        {
            // These checks return an empty list before the temp folder is created or any download
            // starts.
            if (filePaths == null ||
                    !filePaths.Any() ||
                    string.IsNullOrEmpty(webUrl))
            {
                return new List<LocalFile>();
            }
            try
            {
                if (!Directory.Exists(FilePaths.TempDirectory))
                {
                    Directory.CreateDirectory(FilePaths.TempDirectory);
                }
                var localFilepaths =
                        await FileHelper.DownloadFilesFromSharePointAsync(webUrl, filePaths, FilePaths.TempDirectory);
                // Each returned path becomes a LocalFile named by its file-name part, e.g.
                // ...\RallaVik.DMF.MergeFiles\report.docx gives the Name report.docx.
                return localFilepaths.Select(
                    filePath =>
                        new LocalFile
                        {
                            FilePath = filePath,
                            Name = Path.GetFileName(filePath)
                        }).ToList();
            }
            catch (Exception ex)
            {
                Logging.LogError($"Failed to create local files from SharePoint files using web url '{webUrl}' and file paths {string.Join(",", filePaths)}: {ex}");
                return new List<LocalFile>();
            }
        }
    }
}
