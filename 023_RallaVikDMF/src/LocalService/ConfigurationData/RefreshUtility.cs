/*
 * Talks to a SharePoint library through the client object model and REST to read its change token,
 * validate a configuration location, and copy files or whole folders from it into a local
 * directory. GetLastChangeTokenFromLibraryAsync checks the library's item count against a limit,
 * then asks for changes after a given token and returns the newest token.
 * DownloadToLocalDestinationAsync treats a path with an extension as a file and anything else as a
 * folder. Files are written to a temporary name and then renamed into place. For a folder, the
 * server folder is read, the old local copy is removed and the tree is fetched recursively. After
 * a top-level file download succeeds, or a folder tree has been walked, LocalDMFService callback
 * subscribers are notified with the local path.
 */
using ServerUtils = DMFUtilities.ServerUtils;
using UrlUtility = DMFUtilities.UrlUtility;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Web;
using DMFUtilities;
using RallaVik.DMF.LocalService;
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.SharePoint.WebServices.Core;
using ResourcePath = Microsoft.SharePoint.Client.ResourcePath;

namespace RallaVik.DMF.LocalService.ConfigurationData
{
    static class RefreshUtility
    {
        /// <summary>
        /// Returns null when the library holds more than maxItemCount items, String.Empty when any
        /// step throws, and otherwise the LastChangeToken of the returned change collection; two
        /// round trips are made, one for the list's Id and ItemCount and one for the changes.
        /// </summary>
        internal static async Task<string> GetLastChangeTokenFromLibraryAsync(string libraryPath, string lastChangeToken, int maxItemCount)
        {
            var webUrl = LiteServerUtils.GetWebUrlFromUrl(libraryPath);
            var serverRelativeURL = LiteServerUtils.GetServerRelativeURLForLiteServer(webUrl, libraryPath);
            try
            {
                using (var context = new miveRenClientContext(webUrl, false))
                {
                    var list = await GetListAsync(context, serverRelativeURL);
                    var listId = list.Id;
                    var itemCount = list.ItemCount;

                    // Equal counts pass: with a limit of 500, 500 items continue and 501 return
                    // null before any change query is sent.
                    if (itemCount > maxItemCount)
                    {
                        Trace.WriteError($"Library '{libraryPath}' contains '{itemCount}' items " +
                            $"which is more than the configured maximum item count of '{maxItemCount}'.");
                        return null;
                    }

                    var changeQuery = BuildChangeQuery(lastChangeToken, listId);
                    var changeCollection = list.GetChanges(changeQuery);
                    context.Load(changeCollection);

                    await context.ExecuteQueryAsync();

                    return changeCollection.LastChangeToken.StringValue;
                }
            }
            catch (Exception ex)
            {
                Trace.WriteError(
                    $"Unable to retrieve last change token for library '{libraryPath}' and supplied change " +
                    $"token '{lastChangeToken}'. {ex}");
                return String.Empty;
            }
        }
        internal static void DeleteLocalFileOrFolder(string destinationPath, string relativeFileOrFolderPath)
        {
            var fullDestinationPath = Path.Combine(destinationPath, relativeFileOrFolderPath);
            // 'TreeNodesToHide.xml' deletes a single file, 'Config' a whole directory tree.
            if (IsFile(relativeFileOrFolderPath))
            {
                DeleteFile(fullDestinationPath);
            }
            else
            {
                DeleteDirectory(fullDestinationPath);
            }
        }

        internal static async Task<string> DownloadToLocalDestinationAsync(
            string sourcePath, string destinationPath, string relativeFileOrFolderPath)
        {
            var fullDestinationPath = Path.Combine(destinationPath, relativeFileOrFolderPath);

            var normRelFileOrFolderPath = relativeFileOrFolderPath.Replace(@"\", @"/");

            var fullSourcePath = sourcePath.Trim('/') + @"/" + normRelFileOrFolderPath;
            var webUrl = LiteServerUtils.GetWebUrlFromUrl(fullSourcePath);

            if (IsFile(relativeFileOrFolderPath))
            {
                await DownloadFileToLocalDestinationAsync(webUrl, fullSourcePath, fullDestinationPath);
            }
            else
            {
                await DownloadDirectoryToLocalDestinationAsync(webUrl, fullSourcePath, fullDestinationPath);
            }

            // The path is returned whether or not anything was fetched, because both download
            // helpers log their download failures instead of throwing.
            return fullDestinationPath;
        }

        /// <summary>
        /// Determines whether a supplied path is a valid central configuration location.
        /// </summary>
        /// <param name="path">The path to be validated.</param>
        /// <returns><c>true</c> if the supplied path is a valid central configuration location; otherwise, <c>false</c>.</returns>
        /// <remarks>
        /// When supplied a null or empty path, this function returns <c>true</c>, as this indicates that there is no central
        /// configuration location. When supplied any other valid string, it will determine whether that path corresponds to a
        /// document library.
        /// </remarks>
        public static async Task<bool> IsConfigurationLocationValidAsync(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                return true;
            }

            try
            {
                path = path.Trim().TrimEnd('/');

                var webUrl = LiteServerUtils.GetWebUrlFromUrl(path);
                var serverRelativeUrl = UrlUtility.GetServerRelativeUrlFromUrl(path);
                var encodedUrl = UrlUtility.EscapeAndEncodeUrlComponent(serverRelativeUrl);

                // Servers that support path selectors get GetListUsingPath with DecodedUrl, others
                // GetList; both take the escaped server-relative URL through the @v parameter
                // alias added below.
                var restQuery = ServerUtils.ServerSupportsPathSelector(webUrl)
                    ? $"{webUrl}/_api/web/GetListUsingPath(DecodedUrl=@v)"
                    : $"{webUrl}/_api/web/GetList(@v)";

                // Only RootFolder and its ServerRelativeUrl are requested, the one value the
                // comparison below needs.
                var expand = "&$expand=" + string.Join(",", "RootFolder", "RootFolder/ServerRelativeUrl");
                var select = "&$select=" + string.Join(",", "RootFolder", "RootFolder/ServerRelativeUrl");
                restQuery = restQuery + $"?@v='{encodedUrl}'" + expand + select;

                var list = await RequestHelper.GetJsonRequestDataAsync<ServiceTypes.Rest.List>(restQuery, webUrl, false, Guid.NewGuid());
                // A path naming a folder inside a library fails here if the server resolves it to
                // the containing list, because that list's root folder URL is shorter.
                return list?.RootFolder != null && serverRelativeUrl.Equals(list.RootFolder.ServerRelativeUrl, StringComparison.OrdinalIgnoreCase);
            }
            catch (Exception ex)
            {
                Trace.WriteInformation(
                    $"Exception occurred while trying to determine whether central configuration location '{path}' is valid: {ex}");
                // Any exception from the URL helpers or the request counts as invalid.
                return false;
            }
        }

        /// <summary>
        /// A name counts as a file when Path.GetExtension finds an extension: 'TreeNodesToHide.xml'
        /// is a file, 'Config' a folder.
        /// </summary>
        static bool IsFile(string fileOrFolderPath) => !string.IsNullOrEmpty(Path.GetExtension(fileOrFolderPath));

        static async Task<Microsoft.SharePoint.Client.List> GetListAsync(Microsoft.SharePoint.Client.ClientContext context, string serverRelativePath)
        {
            var web = context.Web;
            var list = web.GetList(serverRelativePath);
            // Only the two properties the caller reads are loaded, in a single round trip.
            context.Load(list, l => l.Id, l => l.ItemCount);
            await context.ExecuteQueryAsync();
            return list;
        }

        static Microsoft.SharePoint.Client.ChangeQuery BuildChangeQuery(string lastChangeToken, Guid listId)
        {
            if (string.IsNullOrEmpty(lastChangeToken))
            {
                //By default, set it to start to track changes from 1 minute ago.
                lastChangeToken = string.Format(@"1;3;{0};{1};-1", listId, DateTime.Now.AddMinutes(-1).ToUniversalTime().Ticks);
            }

            // ChangeQuery(false, false) starts with all change and object types off; only item
            // changes of kind add, update, delete and rename are then switched on, counted from
            // ChangeTokenStart.
            return new Microsoft.SharePoint.Client.ChangeQuery(false, false)
            {
                Item = true,
                DeleteObject = true,
                Add = true,
                Update = true,
                Rename = true,
                ChangeTokenStart = new Microsoft.SharePoint.Client.ChangeToken
                {
                    StringValue = lastChangeToken
                }
            };
        }

        static async Task DownloadFileToLocalDestinationAsync(string webUrl, string sourceFilePath, string destinationFilePath)
        {
            Trace.WriteInformation($"Downloading file from source '{sourceFilePath}' to destination '{destinationFilePath}'.");

            var fileName = Path.GetFileName(destinationFilePath);
            // A root path has no parent directory, which EnsureDirectoryExists handles.
            var destinationPath = Path.GetDirectoryName(destinationFilePath);
            EnsureDirectoryExists(destinationPath);

            // Subscribers hear about the file only when DownloadFileAsync reports success; a
            // failed download returns quietly after its own log entry.
            if (await DownloadFileAsync(webUrl, sourceFilePath, destinationPath, fileName))
            {
                LocalDMFService.ProcessCallbacks<IMessageCallbacks>(LocalDMFService.LocalServiceCallbackSubscribers,
                    callback => callback.PublishConfigurationDataUpdated(destinationFilePath));
                Trace.WriteInformation($"File successfully downloaded from source '{sourceFilePath}' to destination '{destinationFilePath}'.");
            }
        }

        static async Task DownloadDirectoryToLocalDestinationAsync(string webUrl, string sourcePath, string destinationPath)
        {
            Trace.WriteInformation($"Downloading directory from source '{sourcePath}' to destination '{destinationPath}'.");

            var serverRelativeURL = LiteServerUtils.GetServerRelativeURLForLiteServer(webUrl, sourcePath);

            //Read list of folders and files in the source directory.
            try
            {
                using (var context = new miveRenClientContext(webUrl, false))
                {
                    // Microsoft 365 servers are addressed through the path-based ResourcePath API,
                    // others through the URL-based overload with the URL decoded first.
                    var is365Server = ServiceUtils.Is365Server(context.Url);
                    var rootFolder = is365Server
                            ? context.Web.GetFolderByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeURL))
                            : context.Web.GetFolderByServerRelativeUrl(HttpUtility.UrlDecode(serverRelativeURL));

                    context.Load(rootFolder);
                    await context.ExecuteQueryAsync();

                    // The existing local folder is removed only once the server folder has been
                    // read, so a server that cannot be reached leaves the local folder in place.
                    DeleteDirectory(destinationPath);

                    // If DeleteDirectory logged a failure, the old folder is still here and
                    // same-named downloaded files replace their old copies.
                    Directory.CreateDirectory(destinationPath);
                    await DownloadFoldersAndFilesAsync(webUrl, rootFolder, context, sourcePath, destinationPath);

                    // Raised once for the whole tree, even if some files inside failed, since
                    // those failures are caught lower down.
                    LocalDMFService.ProcessCallbacks<IMessageCallbacks>(LocalDMFService.LocalServiceCallbackSubscribers,
                        callback => callback.PublishConfigurationDataUpdated(destinationPath));
                    Trace.WriteInformation($"Directory successfully downloaded from source '{sourcePath}' to destination '{destinationPath}'.");
                }
            }
            catch (Exception ex)
            {
                // An exception before DeleteDirectory leaves the local folder untouched; one after
                // it can leave the folder partly filled.
                Trace.WriteInformation(
                    $"Exception occurred while downloading directory from source '{sourcePath}' to destination '{destinationPath}': {ex}");
            }
        }

        static async Task DownloadFoldersAndFilesAsync(
            string webUrl,
            Microsoft.SharePoint.Client.Folder rootFolder,
            Microsoft.SharePoint.Client.ClientRuntimeContext clientContext,
            string sourcePath,
            string destinationPath)
        {
            // Files and Folders are fetched in one round trip per folder, through the same context
            // for the whole tree.
            clientContext.Load(rootFolder, k => k.Files, k => k.Folders);
            await clientContext.ExecuteQueryAsync();

            // Subfolders are walked depth-first before this folder's files; each has its own try,
            // so one failing subfolder does not stop its siblings or the file loop.
            foreach (var folder in rootFolder.Folders)
            {
                try
                {
                    var folderDestinationPath = Path.Combine(destinationPath, folder.Name);
                    var folderSourcePath = sourcePath.Trim('/') + @"/" + folder.Name;

                    Directory.CreateDirectory(folderDestinationPath);
                    await DownloadFoldersAndFilesAsync(webUrl, folder, clientContext, folderSourcePath, folderDestinationPath);
                }
                catch (Exception ex)
                {
                    Trace.WriteWarning($"Exception occurred while downloading folder '{folder.Name}' from source '{sourcePath}' to destination '{destinationPath}': {ex}");
                }
            }

            // Files need no try here because DownloadFileAsync logs errors during download and
            // rename and returns false.
            foreach (var file in rootFolder.Files)
            {
                var fileSourcePath = sourcePath.Trim('/') + @"/" + file.Name;

                await DownloadFileAsync(webUrl, fileSourcePath, destinationPath, file.Name);
            }
        }

        static async Task<bool> DownloadFileAsync(string webUrl, string sourceFilePath, string destinationPath, string fileName)
        {
            // The download lands under a random name in the same directory, so an existing file is
            // replaced only after the new copy is fully written, and a failed download leaves it
            // as it was.
            var temporaryFilePath = Path.Combine(destinationPath, Path.GetRandomFileName());
            var destinationFilePath = Path.Combine(destinationPath, fileName);
            try
            {
                using (var client = new mvWebClient(webUrl))
                {
                    var fileSourceUri = UrlUtility.CreateUri(sourceFilePath);
                    // ConfigureAwait(false) lets the rest of this method continue on any thread.
                    await client.DownloadFileTaskAsync(fileSourceUri, temporaryFilePath)
                        .ConfigureAwait(false);
                    DeleteFile(destinationFilePath);
                    File.Move(temporaryFilePath, destinationFilePath);
                    return true;
                }
            }
            catch (Exception ex)
            {
                Trace.WriteInformation($"Exception occurred while trying to download file with name '{fileName}' from source '{sourceFilePath}' to destination '{destinationPath}': {ex}");
                // Removes a partly written temporary file; the destination file is not touched
                // here.
                DeleteFile(temporaryFilePath);
                return false;
            }
        }

        static void EnsureDirectoryExists(string directoryPath)
        {
            // Path.GetDirectoryName returns null for a root path; CreateDirectory does nothing for
            // an existing folder.
            if (directoryPath != null)
            {
                Directory.CreateDirectory(directoryPath);
            }
        }

        static void DeleteFile(string filePath)
        {
            if (File.Exists(filePath))
            {
                File.Delete(filePath);
            }
        }

        static void DeleteDirectory(string directoryPath)
        {
            if (!Directory.Exists(directoryPath))
            {
                return;
            }

            try
            {
                // Renaming first, e.g. 'Config' to 'Config' followed by a GUID, frees the original
                // name at once for the CreateDirectory that follows in
                // DownloadDirectoryToLocalDestinationAsync, while the recursive delete works on
                // the renamed copy.
                var tempPath = directoryPath + Guid.NewGuid();
                Directory.Move(directoryPath, tempPath);
                Directory.Delete(tempPath, true);
            }
            catch (Exception ex)
            {
                // Failures are logged, not thrown; if the rename worked but the delete did not,
                // the renamed folder stays next to the original path.
                Trace.WriteWarning($"Failed to delete existing directory ('{directoryPath}'): {ex}");
            }
        }
    }
}
