using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using DMFUtilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.Types;

namespace RallaVik.DMF.FileOperations
{
    /// <summary>
    /// Downloads list items through the local service, all under one download id. With toTempFolder the files go to a
    /// new folder under the temp location (DestinationPath), which Dispose removes.
    /// </summary>
    public class ListFileDownloader : IDisposable
    {
        private readonly Guid _downloadId = Guid.NewGuid();
        private readonly bool _toTempFolder;

        public ListFileDownloader(int count, bool toTempFolder)
        {
            TotalCount = count;
            _toTempFolder = toTempFolder;
            if (toTempFolder)
                DestinationPath = Directory.CreateDirectory(Path.Combine(WindowsUtils.TempLocation(), Guid.NewGuid().ToString("N"))).FullName;
        }

        public int TotalCount { get; }

        public string DestinationPath { get; private set; }

        /// <summary>The local paths of the files downloaded; a file that fails is logged and left out.</summary>
        public async Task<List<string>> Download(List<FileListItem> items, string folder = null)
        {
            DestinationPath = folder ?? DestinationPath;
            var paths = new List<string>();
            foreach (var item in items)
            {
                string localPath = Path.Combine(DestinationPath, item.FileName);
                try
                {
                    await item.Download(localPath, _downloadId);
                    paths.Add(localPath);
                }
                catch (Exception ex)
                {
                    Trace.WriteError(ex);
                }
            }
            return paths;
        }

        public async Task<List<string>> DownloadVersion(List<FileItemAndVersion> items)
        {
            var paths = new List<string>();
            foreach (var item in items)
            {
                string localPath = Path.Combine(DestinationPath, item.FileItem.FileName);
                try
                {
                    var file = item.FileItem.GetActualItem();
                    await new DMFServiceClient(file.SitePath, ServerCollection.Current[file.SitePath])
                        .DownloadFileVersion(file.SitePath, file.FullFilePath, localPath, item.Version, _downloadId);
                    paths.Add(localPath);
                }
                catch (Exception ex)
                {
                    Trace.WriteError(ex);
                }
            }
            return paths;
        }

        public void Dispose()
        {
            if (_toTempFolder && Directory.Exists(DestinationPath))
            {
                try { Directory.Delete(DestinationPath, true); }
                catch (IOException ex) { Trace.WriteWarning(ex.Message); }
            }
        }
    }
}
