/*
 * Keeps a local copy of a remote file in step with the server and serialises every local-file
 * operation through one single-slot semaphore. Reads go through GetFileStreamAsync: with remote
 * sync off it just opens the local file, and with sync on it first tries a QuickXorHash match
 * against the drive item when no ETag is held, then falls back to a conditional download. Writes
 * go through UpdateFileAsync, which with sync on needs an ETag from an earlier read, stages the
 * data in a temporary file beside the local path, uploads it conditionally and replaces the local
 * file only on success. The ETag is the state these share: a read sets it, an upload or publish
 * replaces it, and deletion or ResetETag clears it.
 */
using UrlUtility = DMFUtilities.UrlUtility;
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using DMFUtilities;
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes.OneDrive;
using RallaVik.DMF.WPFExtensions;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.SharePoint.Client;
using Microsoft.VisualStudio.Threading;
using File = System.IO.File;

namespace RallaVik.DMF.LocalService.Sync
{
    /// <summary>
    /// Subclasses supply the remote and local paths through the protected constructor and reach the
    /// sync logic through the protected GetFileStreamAsync and UpdateFileAsync.
    /// </summary>
    internal abstract class FileResource
    {
        /// <summary>
        /// Computed on the first GetValueAsync by GetWebUrlAsync, and every later caller awaits the
        /// same value, so the web URL lookup for Path runs once per instance.
        /// </summary>
        protected readonly AsyncLazy<string> LazyWebUrl;
        /// <summary>
        /// A count of one lets only one locked operation touch LocalPath and ETag at a time;
        /// SemaphoreSlim is not reentrant, so the private helpers called while it is held never
        /// wait on it themselves.
        /// </summary>
        protected readonly SemaphoreSlim FileSemaphore = new SemaphoreSlim(1, 1);

        /// <summary>
        ///     Get or set a value representing whether to use QuickXorHashComparison to determine
        ///     whether to drown the local file or the remote file.
        /// </summary>
        /// <returns>
        ///     True to use QuickXorHashComparison. False otherwise.
        ///     This applies only to a OneDrive file with an original item source.
        /// </returns>
        public bool UseQuickXorHashComparison { get; set; } = true;

        /// <summary>
        ///     Get a value representing the file path.
        /// </summary>
        /// <returns>
        ///     Path to the remote file.
        /// </returns>
        public string Path { get; }

        /// <summary>
        ///     Get a value representing the local file path.
        /// </summary>
        /// <returns>
        ///     Fully qualified path to the local file.
        /// </returns>
        public string LocalPath { get; }

        /// <summary>
        ///     Get the current ETag.
        /// </summary>
        /// <returns>
        ///     Null if not ETag exists.
        /// </returns>
        public string ETag { get; private set; }

        protected FileResource(string path, string localPath)
        {
            Path = path;
            LocalPath = localPath;
            LazyWebUrl = new AsyncLazy<string>(GetWebUrlAsync, DMFApplication.JoinableTaskFactory);
        }

        /// <summary>
        ///     Reset the ETag.
        /// </summary>
        public void ResetETag()
        {
            // With no ETag, the next synced read goes back to the hash comparison or a fresh
            // download, and a synced update throws until a read sets it again.
            ETag = null;
        }

        /// <summary>
        ///     Determines whether the local file exists.
        /// </summary>
        /// <returns>
        ///     True if local file path exists; otherwise, False.
        /// </returns>
        public async Task<bool> LocalFileExistsAsync()
        {
            try
            {
                await FileSemaphore.WaitAsync().ConfigureAwait(false);
                return File.Exists(LocalPath);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
                // Any failure, such as a path or access error, is logged and reported as an absent
                // file.
                return false;
            }
            finally
            {
                FileSemaphore.Release();
            }
        }

        /// <summary>
        ///     Determines whether the remote file exists.
        /// </summary>
        /// <returns>
        ///     True if remote file exists; otherwise, False.
        /// </returns>
        public async Task<bool> RemoteFileExistsAsync()
        {
            // A Path that is not a URL is reported as absent without any server call.
            if (!SPLocation.IsUrl(Path, out _))
            {
                return false;
            }

            var webUrl = await LazyWebUrl.GetValueAsync().ConfigureAwait(false);
            return await DMFServiceAsync.Current.FileExistsAsync(webUrl, Path).ConfigureAwait(false);
        }

        /// <summary>
        ///     Deletes the local file if found.
        /// </summary>
        /// <remarks>
        ///     Use this if your application already has an instance of <see cref="FileStream" />
        ///     to ensure no exceptions are thrown.
        /// </remarks>
        public async Task DeleteLocalFileAsync()
        {
            try
            {
                await FileSemaphore.WaitAsync().ConfigureAwait(false);
                // Deletion errors are swallowed inside TryDeleteFileIfExists, so this only logs
                // what the wait itself throws.
                TryDeleteFileIfExists(LocalPath);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
            }
            finally
            {
                // The ETag is cleared even if deletion failed, so the next synced read cannot rely
                // on it for a local file that may be gone.
                ResetETag();
                FileSemaphore.Release();
            }
        }

        /// <summary>
        /// Returns a stream opened for shared reading, or null, and the caller owns its disposal;
        /// the semaphore is held across every network call made while deciding.
        /// </summary>
        protected async Task<FileStream> GetFileStreamAsync(bool isRemoteSyncEnabled)
        {
            try
            {
                await FileSemaphore.WaitAsync().ConfigureAwait(false);

                if (!isRemoteSyncEnabled)
                {
                    // Sync off: the local file or null, and the ETag is left untouched.
                    return File.Exists(LocalPath) ? OpenFileReadShared(LocalPath) : null;
                }

                // The hash path runs only when no ETag is held, such as the first read after
                // construction or reset; once an ETag exists, the conditional download below
                // decides.
                if (UseQuickXorHashComparison && string.IsNullOrWhiteSpace(ETag))
                {
                    try
                    {
                        var (result, ifLocalFileSameAsRemote, stream, eTag, quickXorHash) =
                            await GetLocalFileWithQuickXorHashAsync()
                                .ConfigureAwait(false);

                        // Result is false when there is no local file or the lookup threw; only
                        // matching hashes adopt the drive item's eTag and return the already open
                        // stream without a download.
                        if (result && ifLocalFileSameAsRemote)
                        {
                            ETag = eTag;
                            return stream;
                        }

                        // On mismatch or failure the stream opened for hashing is closed, because
                        // its FileShare.Read would block the download from overwriting the local
                        // file.
                        stream?.Dispose();
                    }
                    catch (Exception e)
                    {
                        // A failed comparison is only a warning; control falls through to the
                        // download.
                        DMFUtilities.Trace.WriteWarning($"Failed to perform " +
                                                        $"QuickXorHashComparison. {e}");
                    }
                }

                return await GetFileWithETagAsync().ConfigureAwait(false);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
                // Rethrown after logging so the caller sees the original exception; the finally
                // block still releases the semaphore.
                throw;
            }
            finally
            {
                FileSemaphore.Release();
            }
        }

        /// <summary>
        ///     Updates the remote file with a copy of the source file.
        /// </summary>
        /// <param name="stream">Source file stream.</param>
        /// <param name="isRemoteSyncEnabled">Determines if 'file upload' should happen.</param>
        protected async Task UpdateFileAsync(Stream stream, bool isRemoteSyncEnabled)
        {
            try
            {
                await FileSemaphore.WaitAsync().ConfigureAwait(false);

                // The ETag comes from an earlier GetFileStreamAsync, either the server's value or
                // "*" after a 404, and becomes the upload's condition header; with sync off no
                // ETag is needed.
                if (isRemoteSyncEnabled && string.IsNullOrWhiteSpace(ETag))
                {
                    throw new InvalidOperationException("ETag is invalid. Get resource before updating it.");
                }

                await UpdateFileWithETagAsync(stream, isRemoteSyncEnabled).ConfigureAwait(false);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"Failed to update file. {nameof(isRemoteSyncEnabled)}: " +
                                              $"{isRemoteSyncEnabled}, remote path: '{Path}'. Exception: {e}");
                throw;
            }
            finally
            {
                FileSemaphore.Release();
            }
        }

        private async Task UpdateFileWithETagAsync(Stream stream, bool isRemoteSyncEnabled)
        {
            var directoryPath = System.IO.Path.GetDirectoryName(LocalPath);

            // A LocalPath with no directory part, such as a bare file name or a drive root, makes
            // the update a silent no-op.
            if (string.IsNullOrWhiteSpace(directoryPath))
            {
                return;
            }

            // The data is staged under a random name in the same directory, and the finally block
            // always tries to remove it.
            var temporaryLocalPath = System.IO.Path.Combine(directoryPath, System.IO.Path.GetRandomFileName());

            try
            {
                Directory.CreateDirectory(directoryPath);
                await WriteToFileAsync(stream, temporaryLocalPath).ConfigureAwait(false);

                if (!isRemoteSyncEnabled)
                {
                    // Sync off: only the local file is replaced, and the ETag stays as it was.
                    File.Copy(temporaryLocalPath, LocalPath, true);
                    return;
                }

                var webUrl = await LazyWebUrl.GetValueAsync().ConfigureAwait(false);
                using (var client = new DMFWebClient(webUrl))
                {
                    SetUploadRequestHeaders(client);
                    // The PUT carries the condition header, and WebClient throws a WebException on
                    // error statuses such as 412, which reaches UpdateFileAsync to be logged and
                    // rethrown.
                    await client.UploadFileTaskAsync(Path, HttpMethod.Put.Method, temporaryLocalPath)
                        .ConfigureAwait(false);

                    // Only 200 or 201 replaces the local file and ETag; any other response leaves
                    // both unchanged, and the staged copy is discarded.
                    if (client.WebResponse is HttpWebResponse httpWebResponse && (
                            httpWebResponse.StatusCode == HttpStatusCode.OK ||
                            httpWebResponse.StatusCode == HttpStatusCode.Created))
                    {
                        File.Copy(temporaryLocalPath, LocalPath, true);
                        // TryPublishFileAsync may replace this value with the one read back after
                        // publishing.
                        ETag = client.ResponseHeaders["ETag"];

                        await TryPublishFileAsync();
                    }
                }
            }
            finally
            {
                TryDeleteFileIfExists(temporaryLocalPath);
            }
        }

        /// <summary>
        /// Publishes the uploaded file through the client object model and reads its ETag back so
        /// later If-Match headers use the value after publishing; any failure is swallowed, leaving
        /// the upload's ETag in place.
        /// </summary>
        private async Task TryPublishFileAsync()
        {
            try
            {
                var webUrl = await LazyWebUrl.GetValueAsync();

                using (var clientContext = new miveRenClientContext(webUrl, false))
                {
                    // The absolute Path is turned into a server-relative one and resolved as a
                    // decoded URL.
                    var path = UrlUtility.GetServerRelativeUrlFromUrl(Path);
                    var file = clientContext.Web.GetFileByServerRelativePath(
                        ResourcePath.FromDecodedUrl(path));

                    // The publish, with an empty comment, and the ETag load are only queued here;
                    // ExecuteQueryAsync sends both in one round trip.
                    file.Publish("");
                    clientContext.Load(file, f => f.ETag);
                    await clientContext.ExecuteQueryAsync();
                    ETag = file.ETag;
                }
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// "*" is set after a 404 download, meaning no remote file was found, so instead of
        /// If-Match the WebDAV header Overwrite: F tells the server not to replace a file that now
        /// exists; otherwise If-Match makes the PUT fail if the remote file changed since the last
        /// read.
        /// </summary>
        private void SetUploadRequestHeaders(WebClient client)
        {
            if (string.Equals(ETag, "*", StringComparison.OrdinalIgnoreCase))
            {
                client.Headers["Overwrite"] = "F";
                return;
            }

            client.Headers["If-Match"] = ETag;
        }

        /// <summary>
        /// Returns null when LocalPath has no directory part or no usable local file is left after
        /// the download attempt.
        /// </summary>
        private async Task<FileStream> GetFileWithETagAsync()
        {
            var directoryPath = System.IO.Path.GetDirectoryName(LocalPath);

            if (string.IsNullOrWhiteSpace(directoryPath))
            {
                return null;
            }

            var temporaryLocalPath = System.IO.Path.Combine(directoryPath, System.IO.Path.GetRandomFileName());

            try
            {
                Directory.CreateDirectory(directoryPath);
                var webUrl = await LazyWebUrl.GetValueAsync().ConfigureAwait(false);
                using (var client = new DMFWebClient(webUrl))
                {
                    // The held ETag is sent as If-None-Match, so the server can answer NotModified
                    // instead of sending the body again.
                    client.Headers["If-None-Match"] = ETag;
                    await TryDownloadFileTaskAsync(client, temporaryLocalPath).ConfigureAwait(false);

                    if (client.WebResponse is HttpWebResponse httpWebResponse)
                    {
                        if (httpWebResponse.StatusCode == HttpStatusCode.OK)
                        {
                            // Only a 200 replaces the local file and records the new ETag.
                            File.Copy(temporaryLocalPath, LocalPath, true);
                            ETag = client.ResponseHeaders["ETag"];
                        }

                        // After an OK or NotModified response, the local copy, old or newly
                        // written, is opened.
                        if (File.Exists(LocalPath) && IsOKOrNotModified(httpWebResponse))
                        {
                            return OpenFileReadShared(LocalPath);
                        }
                    }
                    else if (File.Exists(LocalPath))
                    {
                        // Without an HTTP response, an existing local file is opened as a
                        // fallback.
                        DMFUtilities.Trace.WriteWarning($"Failed to download remote file," +
                                                        $" opening local file from path '{Path}'.");
                        return OpenFileReadShared(LocalPath);
                    }
                }
            }
            finally
            {
                TryDeleteFileIfExists(temporaryLocalPath);
            }

            return null;
        }

        /// <summary>
        /// A 403 or 404 is logged and swallowed so the caller can go on with the local file; a 404
        /// also sets ETag to "*", so the next upload creates the file rather than overwriting one,
        /// while other statuses and non-HTTP failures rethrow.
        /// </summary>
        private async Task TryDownloadFileTaskAsync(WebClient client, string temporaryLocalPath)
        {
            try
            {
                DMFUtilities.Trace.WriteInformation($"Trying to download remote file from path: '{Path}'");
                await client.DownloadFileTaskAsync(Path, temporaryLocalPath)
                    .ConfigureAwait(false);
            }
            catch (WebException e)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred while trying to download remote " +
                                              $"file from path: '{Path}': {e}");

                switch ((e.Response as HttpWebResponse)?.StatusCode)
                {
                    case HttpStatusCode.Forbidden:
                        DMFUtilities.Trace.WriteError("User does not have permission to download remote " +
                                                      $"file from path: '{Path}'");
                        return;
                    case HttpStatusCode.NotFound:
                        ETag = "*";
                        return;
                    default: throw;
                }
            }
        }

        /// <summary>
        /// Result is false when no local file exists or the comparison threw; the stream can be
        /// non-null even then, so the caller must dispose it, as GetFileStreamAsync does.
        /// </summary>
        private async Task<(bool Result, bool IfLocalFileSameAsRemote, FileStream Stream, string ETag,
            string QuickXorHash)> GetLocalFileWithQuickXorHashAsync()
        {
            if (!File.Exists(LocalPath))
            {
                return (false, false, null, null, null);
            }

            var fileStream = OpenFileReadShared(LocalPath);
            try
            {
                var localFileQuickXorHash = GetQuickXorHash(fileStream);
                // Hashing reads the stream to the end, so it is rewound before it can be returned
                // to a reader.
                TrySeekToBeginning(fileStream);

                var encodedPath = EncodeSharingUrl(Path);
                // Only the eTag and file facets are requested, and the hashes are compared as
                // exact base64 strings; on a mismatch no eTag is returned.
                var remoteItem = await GraphApiClient.GetShareDriveItemAsync(
                    Path, encodedPath, "eTag,file")
                    .ConfigureAwait(false);

                return localFileQuickXorHash == remoteItem.file.hashes.quickXorHash ?
                    (true, true, fileStream, remoteItem.eTag, localFileQuickXorHash) :
                    (true, false, fileStream, null, localFileQuickXorHash);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteWarning($"Exception occurred while trying to get local file with quick XOR hash for path '{Path}': {e}");
                return (false, false, fileStream, null, null);
            }
        }

        private static string GetQuickXorHash(Stream fileStream)
        {
            using (var quickXorHashAlgorithm = new QuickXorHashAlgorithm())
            {
                // Base64 of the hash bytes, the form in which Graph reports quickXorHash, so the
                // comparison above can be a plain string comparison.
                return Convert.ToBase64String(quickXorHashAlgorithm.ComputeHash(fileStream));
            }
        }

        /// <summary>
        /// FileShare.Read lets other readers open the file but blocks writers while this stream is
        /// open.
        /// </summary>
        private static FileStream OpenFileReadShared(string path) =>
            new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, true);

        /// <summary>
        /// FileMode.Create truncates an existing file, and FileShare.None keeps others out while it
        /// is written.
        /// </summary>
        private static FileStream CreateFileWrite(string path) =>
            new FileStream(path, FileMode.Create, FileAccess.Write, FileShare.None, 4096, true);

        private static void TrySeekToBeginning(Stream stream)
        {
            if (!stream.CanSeek)
            {
                return;
            }
            stream.Seek(0, SeekOrigin.Begin);
        }

        private static async Task WriteToFileAsync(Stream stream, string path)
        {
            // A seekable source is copied from its start even if the caller has already read from
            // it; a non-seekable one is copied from its current position.
            TrySeekToBeginning(stream);
            
            using (var createStream = CreateFileWrite(path))
            {
                var buffer = new byte[4096];
                int bytesReadCount;
                while ((bytesReadCount = 
                           await stream.ReadAsync(buffer, 0, buffer.Length).ConfigureAwait(false)) != 0)
                {
                    await createStream.WriteAsync(buffer, 0, bytesReadCount).ConfigureAwait(false);
                }
            }
        }

        /// <summary>
        /// Builds a Graph sharing token: the UTF-8 bytes in base64 with padding removed, '/' turned
        /// into '_' and '+' into '-', behind "u!"; a base64 value "ab+/cd==" becomes "u!ab-_cd".
        /// </summary>
        private static string EncodeSharingUrl(string fileUrl)
        {
            var base64Value = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(fileUrl));
            return "u!" + base64Value.TrimEnd('=').Replace('/', '_').Replace('+', '-');
        }

        private static bool IsOKOrNotModified(HttpWebResponse httpWebResponse) => 
            httpWebResponse.StatusCode == HttpStatusCode.OK ||
            httpWebResponse.StatusCode == HttpStatusCode.NotModified;

        /// <summary>
        /// Failures are swallowed, so a locked temporary file can be left behind.
        /// </summary>
        private static void TryDeleteFileIfExists(string path)
        {
            try
            {
                if (File.Exists(path))
                {
                    File.Delete(path);
                }
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// Task.Run moves the synchronous lookup off the awaiting thread.
        /// </summary>
        private async Task<string> GetWebUrlAsync()
        {
            return await Task.Run(() => LiteServerUtils.GetWebUrlFromUrl(Path)).ConfigureAwait(false);
        }
    }
}
