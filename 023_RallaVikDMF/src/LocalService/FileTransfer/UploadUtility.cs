/*
 * Uploads a local or web-sourced file to a SharePoint library URL, then applies XML property
 * updates to its list item and manages checkout and check-in. UploadFileAsync drives the flow.
 * EnsureLocalFileAsync yields a local path, downloading to a temp file when needed.
 * EnsureSharePointFileItemAsync finds the target item, or uploads a new file when there is none.
 * PutOrChunkedUploadFileAsync chooses between a single HTTP PUT and a sliced client-object upload.
 * One client context is shared by every step of a job, and sliced uploads borrow buffers from a
 * static pool.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Net;
using System.Net.Http;
using System.Net.Http.Handlers;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Xml;

using Microsoft.Extensions.ObjectPool;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Utilities;
using RallaVik.SharePoint.WebServices.Core;
using Application = System.Windows.Application;
using File = Microsoft.SharePoint.Client.File;
namespace RallaVik.DMF.LocalService.FileTransfer
{
    /// <summary>
    /// Keeps no per-upload state; the buffer pool is the only thing shared between concurrent
    /// uploads.
    /// </summary>
    internal static class UploadUtility
    {
        #region Fields

        /// <summary>
        /// DefaultObjectPool keeps at most 3 returned buffers. When none is free, Get creates a new
        /// one through UploadBufferPoolPolicy, so more than three concurrent sliced uploads still
        /// run, but the extra buffers are not retained.
        /// </summary>
        private static ObjectPool<byte[]> s_bufferPool = new DefaultObjectPool<byte[]>(new UploadBufferPoolPolicy(), 3);

        #endregion Fields

        #region Methods

        /// <summary>
        /// Runs one upload job and returns the item's id, UniqueId and final checkout state. The
        /// item must exist, or be created by an upload, before checkout is attempted. An existing
        /// file's content is sent after that checkout. Property updates run before check-in.
        /// </summary>
        public static async Task<UploadJobResult> UploadFileAsync(UploadJobCreationInfo creationInfo, CancellationToken cancellationToken)
        {
            // The same requestId tags every trace line of this job and also names the temp
            // download file.
            var requestId = Guid.NewGuid();
            // These are declared outside the try so that the catch can undo the checkout and the
            // finally can delete the temp file.
            string localFilePath = null;
            bool isTempFile = false;
            bool checkInRequired = false;

            File file = null;

            using (var context = new miveRenClientContext(creationInfo.WebUrl, false))
            {
                try
                {
                    var server = DMFUtilities.ServerCollection.Current[creationInfo.WebUrl];

                    DMFUtilities.Trace.WriteInformation($"Begin Upload Process RequestId:{requestId} Url:\"{creationInfo.UploadUrl}\"");

                    // The server's configured timeout applies to normal queries; the sliced upload
                    // lifts it for its own duration and then restores it.
                    context.RequestTimeout = server.timeout;


                    (localFilePath, isTempFile) = await EnsureLocalFileAsync(creationInfo.SourceUrlOrPath, requestId, cancellationToken);


                    (ListItem item, bool newUpload) = await EnsureSharePointFileItemAsync(context, creationInfo, localFilePath, requestId, cancellationToken);

                    // Id, UniqueId and ParentList were loaded by
                    // LoadAndExecuteEnsureFileItemAsync, so they can be read here without another
                    // round trip.
                    int itemId = item.Id;
                    string itemUniqueId = Convert.ToString(item["UniqueId"]);
                    List list = item.ParentList;

                    file = item.File;

                    // Check if files needs to be checked out.
                    checkInRequired = LiteServerUtils.TryCheckOutFile(context, list, file, requestId);

                    // New files already had their content sent inside
                    // EnsureSharePointFileItemAsync. Only existing files are uploaded here, and
                    // item.File is passed so that a sliced upload reuses it instead of adding a
                    // new file.
                    if (!newUpload)
                    {
                        DMFUtilities.Trace.WriteInformation($"Uploading File. RequestId:{requestId}");
                        await PutOrChunkedUploadFileAsync(context, creationInfo, localFilePath, cancellationToken, item.File);
                    }

                    // Update Existing (Or New) ListItem.
                    using (var liu = new ListItemUpdater(context, list, item, creationInfo.XmlPropertyUpdates.OuterXml))
                    {
                        liu.RequestId = requestId;   // for diagnostics
                        // False because this method performs its own checkout and check-in around
                        // the update.
                        liu.HandleCheckoutCheckin = false;
                        liu.Update();
                    }

                    // Check the file back in after the update.
                    if (checkInRequired)
                    {
                        LiteServerUtils.CheckInFile(context, list, item, item.File, GetCheckinTypeFromInt(creationInfo.CheckInType), creationInfo.CheckInComments, requestId);
                    }

                    // Re-retrieve final upload file, and return properties to update current file element in JobDescription.
                    context.Load(file, f => f.CheckOutType);
                    await context.ExecuteQueryAsync();  // Necessary to get final state after list item update!

                    return new UploadJobResult
                    {
                        ItemId = itemId,
                        UniqueId = itemUniqueId,
                        CheckOutStatus = file.CheckOutType.ToString(),
                    };
                }
                catch (Exception ex)
                {
                    // Only a checkout made by this call is undone. A failure to undo is logged
                    // rather than thrown, so the original exception is the one that propagates.
                    if (checkInRequired && file != null)
                    {
                        try
                        {
                            file.UndoCheckOut();
                            await context.ExecuteQueryAsync();
                        }
                        catch (Exception exclean)
                        {
                            DMFUtilities.Trace.WriteWarning($"Unable to discard checkout. RequestId:{requestId} Exception Message:{exclean.Message}");
                        }
                    }


                    DMFUtilities.Trace.WriteError($"An Exception occurred during file upload! RequestId:\"{requestId}\" Exception:{ex}");

                    // ExceptionDispatchInfo rethrows the inner exception with its original stack
                    // trace. For example, the AggregateException from PutFileAsync's continuation
                    // surfaces its wrapped HTTP exception. An AggregateException built from a
                    // message alone has no inner exception, so it is rethrown unchanged.
                    if (ex.InnerException != null)
                        ExceptionDispatchInfo.Capture(ex.InnerException).Throw();

                    throw;
                }
                finally
                {
                    // Only a file downloaded by EnsureLocalFileAsync is deleted; a caller's local
                    // source file is never touched.
                    if (isTempFile)
                    {
                        try
                        {
                            System.IO.File.Delete(localFilePath);
                        }
                        catch (Exception resourceException)
                        {
                            DMFUtilities.Trace.WriteWarning($"Could not remove temp file from location \"{localFilePath}\". RequestId:{requestId} Exception Message:{resourceException.Message}");
                        }
                    }

                    DMFUtilities.Trace.WriteInformation($"Upload process complete RequestId:\"{requestId}\"");
                }
            }
        }
        #region UploadFileAsync Helpers

        /// <summary>
        /// Returns a path to a file. If the source file url or path is a web url, the file will be 
        /// downloaded from the web url to a temp file, and the temp file path will be returned.
        /// </summary>
        private static async Task<(string path, bool isTempFile)> EnsureLocalFileAsync(string sourceUrlOrPath, Guid requestId, CancellationToken cancellationToken)
        {
            DMFUtilities.Trace.WriteInformation($"Ensuring local file exists at path \"{sourceUrlOrPath}\". RequestId:{requestId}");
            bool isTempFile = false;

            // The case-insensitive "http" prefix also matches "https". Any other value is treated
            // as a local path.
            if (sourceUrlOrPath.StartsWith("http", StringComparison.OrdinalIgnoreCase))
            {
                var uri = DMFUtilities.UrlUtility.CreateUri(sourceUrlOrPath);

                // If CreateUri returns null, the original string is used as a path.
                if (uri != null && uri.Scheme != "file")
                {
                    DMFUtilities.Trace.WriteInformation($"Downloading file from web source Id:\"{requestId}\" SourceFileUrl:\"{sourceUrlOrPath}\"");

                    var urlSource = sourceUrlOrPath;

                    // Naming the temp file after requestId keeps concurrent downloads from writing
                    // to the same file.
                    sourceUrlOrPath = Path.Combine(DMFUtilities.FileHelper.TempDownloadDirectory(), requestId.ToString());

                    await DMFServiceAsync.Current.GetFileAsync(urlSource, sourceUrlOrPath, Guid.Empty, cancellationToken);

                    isTempFile = true;
                }
            }

            // A missing file is only logged; the path is still returned and later steps fail when
            // they open it.
            if (!System.IO.File.Exists(sourceUrlOrPath))
            {
                DMFUtilities.Trace.WriteWarning($"Could not verify if source file exists! SourcePath:\"{sourceUrlOrPath}\" RequestId:{requestId}");
            }

            return (sourceUrlOrPath, isTempFile);
        }

        /// <summary>
        /// Returns the list item at UploadUrl and whether this call uploaded the file. A missing
        /// file is detected in one of two ways: Exists is false, or a ServerException reports "not
        /// found".
        /// </summary>
        private static async Task<(ListItem item, bool newFile)> EnsureSharePointFileItemAsync(ClientContext context, UploadJobCreationInfo creationInfo, string localFilePath, Guid requestId, CancellationToken cancellationToken)
        {
            DMFUtilities.Trace.WriteInformation($"Verifying File exists at URL \"{creationInfo.UploadUrl}\" RequestId:{requestId}");

            // More working with target url directly.
            var relativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(creationInfo.UploadUrl);
            // 365 servers take a decoded ResourcePath; other servers use the plain server-relative
            // URL overload.
            var file = ServiceUtils.Is365Server(creationInfo.WebUrl)
                ? context.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(relativeUrl))
                : context.Web.GetFileByServerRelativeUrl(relativeUrl);
            // ListItemAllFields is only a client-side proxy here; nothing is fetched until a query
            // executes.
            ListItem item = file.ListItemAllFields;

            bool newUpload = false;

            try
            {
                // Skipping the check saves a round trip, but the file is then always uploaded as
                // new.
                if (!creationInfo.SkipExistingFileCheck)
                {
                    context.Load(file, f => f.Exists);
                    await context.ExecuteQueryAsync();
                }

                if (creationInfo.SkipExistingFileCheck || !file.Exists)
                {
                    // No file exists upload new one.
                    newUpload = true;

                    DMFUtilities.Trace.WriteInformation($"File not found at url, uploading new file SkipExistingFileCheck:{creationInfo.SkipExistingFileCheck} RequestId:{requestId}");
                    await PutOrChunkedUploadFileAsync(context, creationInfo, localFilePath, cancellationToken);
                }

                // Both the existing and the freshly uploaded path load the same item fields, so
                // the caller sees the same shape either way.
                await LoadAndExecuteEnsureFileItemAsync(context, file, item);
            }
            catch (ServerException spEx)
            {
                // A not-found ServerException, such as from the Exists query, is treated like
                // Exists being false: upload, load, and mark as new.
                if (ServerExceptionIsNewUploadException(spEx))
                {
                    DMFUtilities.Trace.WriteInformation($"File not found at url, uploading new file RequestId:{requestId}");
                    await PutOrChunkedUploadFileAsync(context, creationInfo, localFilePath, cancellationToken);
                    await LoadAndExecuteEnsureFileItemAsync(context, file, item);
                    newUpload = true;
                }
                else
                {
                    DMFUtilities.Trace.WriteError($"A ServerException occurred attempting to for existing File SkipExistingFileCheck:{ creationInfo.SkipExistingFileCheck} RequestId:{requestId} Exception Message:{spEx.Message}");
                    throw;
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception checking for existing File RequestId:{requestId} Exception Message:{ex.Message}");
                throw;
            }

            return (item, newUpload);
        }

        /// <summary>
        /// Slices are used only on a 365 server and only when the file exceeds UploadBlockSize.
        /// On-premises files of any size, and 365 files of exactly that size or smaller, go through
        /// a single PUT.
        /// </summary>
        private static async Task PutOrChunkedUploadFileAsync(ClientContext ctx, UploadJobCreationInfo creationInfo, string localFilePath, CancellationToken cancellationToken, File existingFile = null)
        {
            var fileInfo = new FileInfo(localFilePath);

            if (!ServiceUtils.Is365Server(creationInfo.WebUrl) || fileInfo.Length <= UploadBufferPoolPolicy.UploadBlockSize)
            {
                await PutFileAsync(creationInfo, localFilePath, cancellationToken);
            }
            else
            {
                await UploadFileSlicePerSliceAsync(ctx, creationInfo, localFilePath, cancellationToken, existingFile);
            }
        }

        /// <summary>
        /// Sends the whole file in one HTTP PUT to UploadUrl and reports send progress through the
        /// service callback.
        /// </summary>
        private static async Task PutFileAsync(UploadJobCreationInfo creationInfo, string localFilePath, CancellationToken cancellationToken)
        {
            FileStream content = System.IO.File.OpenRead(localFilePath);

            var streamContent = new StreamContent(content);
            var message = new HttpRequestMessage();

            message.Method = HttpMethod.Put;
            // The "Overwrite: T" header asks the server to replace any file already at the URL.
            message.Headers.Add("Overwrite", "T");
            message.Content = streamContent;

            message.RequestUri = DMFUtilities.UrlUtility.CreateUri(creationInfo.UploadUrl);

            var progressHandler = new ProgressMessageHandler();

            // TotalBytes can be null when the length is unknown; it is reported as 0.
            progressHandler.HttpSendProgress += (sender, e) =>
                DMFServiceAsync.Current.HandleFileProgressNotificationAsync(
                                          new FileProgressNotification(
                                          creationInfo.CallbackId
                                          , creationInfo.UploadUrl
                                          , e.ProgressPercentage
                                          , e.TotalBytes ?? 0
                                          , FileTransferType.Put));

            var client = new mvHttpClient(new[] { progressHandler }, creationInfo.WebUrl);

            // -1 milliseconds means no timeout, so large uploads are limited only by the
            // cancellation token.
            client.Timeout = TimeSpan.FromMilliseconds(-1); // no timeout

            // The continuation disposes the stream, content, message and client first, whatever
            // the outcome. Any exception thrown inside it surfaces through the await.
            await client.SendAsync(message, cancellationToken).ContinueWith((task) =>
            {
                content.Close();
                streamContent.Dispose();
                message.Dispose();
                client.Dispose();

                if (!task.IsFaulted)
                {
                    // Handles 401 errors from REST URLs when on-prem
                    if (!task.Result.IsSuccessStatusCode && (task.Result.StatusCode == HttpStatusCode.Forbidden || task.Result.StatusCode == HttpStatusCode.Unauthorized))
                    {
                        throw new HttpException(401, "401 - Access denied");
                    }

                    // Any other non-success status throws here.
                    task.Result.EnsureSuccessStatusCode();

                    return;
                }

                HandlePutFileAsyncFault(task, creationInfo.WebUrl, creationInfo.UploadUrl);

            }, cancellationToken);
        }
         
        /// <summary>
        /// Turns a faulted PUT into the exception the caller sees. A 405 response combined with an
        /// over-long destination URL becomes a localized length-limit message; every other fault is
        /// rethrown as-is.
        /// </summary>
        private static void HandlePutFileAsyncFault(Task task, string webPath, string destinationFilePath)
        {
            if (task.Exception == null)
                throw new AggregateException("Upload failed");

            if (task.Exception.InnerException?.Message != null && task.Exception.InnerException.Message.Contains("405 (Method Not Allowed)") && DMFUtilities.UrlUtility.UrlTooLong(destinationFilePath))
            {
                var serverBuildType = DMFUtilities.ServerCollection.GetServerBuildType(webPath);

                var maxUrlSize = DMFUtilities.UrlUtility.GetMaxUrlLengthForServerType(serverBuildType).ToString(CultureInfo.InvariantCulture);
                var maxFilenameSize = DMFUtilities.DMFStringProcessing.GetMaxFilenameLengthForServerType(serverBuildType).ToString(CultureInfo.InvariantCulture);

                // The resource is a format string; argument 0 is the maximum URL length and
                // argument 1 is the maximum file name length for the server's build type.
                string context = Application.Current.Resources["_DMF_FileOrFolderTooLong"].ToString();
                var badUploadEx = string.Format(context, maxUrlSize, maxFilenameSize);

                throw new AggregateException(badUploadEx);
            }
            else
            {
                throw task.Exception;
            }
        }

        /// <summary>
        /// Uploads the file in buffer-sized slices using one upload session keyed by uploadId. The
        /// first slice calls StartUpload, middle slices call ContinueUpload, and the slice that
        /// reaches fileSize calls FinishUpload. Each call sends the offset the server returned for
        /// the previous slice.
        /// </summary>
        private static async Task<File> UploadFileSlicePerSliceAsync(ClientContext context, UploadJobCreationInfo creationInfo, string localFilePath, CancellationToken cancellationToken, File existingFile = null)
        {
            // Saved so the finally can restore the context's timeout after it is set to -1 below.
            int currentContextTimeout = context.RequestTimeout;
            Guid uploadId = Guid.NewGuid();
            // Rented from the shared pool and returned in the finally, on success or failure.
            byte[] buffer = s_bufferPool.Get();
            // Decides both the StartUpload target and whether the catch deletes the file.
            bool isNewFile = existingFile == null;
            File uploadFile = null;

            // FileShare.ReadWrite lets the file be read even while another process holds it open
            // for writing.
            using (var fs = System.IO.File.Open(localFilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))
            using (System.IO.BinaryReader br = new System.IO.BinaryReader(fs))
            {
                try
                {
                    // Prepare context
                    string fileName = System.IO.Path.GetFileName(creationInfo.UploadUrl);
                    // Slices are added to the containing folder, so the folder URL is derived from
                    // UploadUrl, and the file name is taken from its last segment.
                    var destinationUrl = DMFUtilities.UrlUtility.GetContainerUrl(creationInfo.UploadUrl);
                    var serverRelativeUrl = LiteServerUtils.GetServerRelativeURLForLiteServer(creationInfo.WebUrl, destinationUrl);
                    long fileSize = new System.IO.FileInfo(localFilePath).Length;
                    long fileOffset = 0;
                    long totalBytesRead = 0;
                    bool isFirstSlice = true;


                    Folder folder = await GetFolderAsync(context, serverRelativeUrl, f => f.UniqueId);

                    // -1 disables the request timeout for the slice calls only.
                    context.RequestTimeout = -1;
                    int bytesRead;

                    while ((bytesRead = br.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        // Progress is reported before this slice is counted, so the first report
                        // is 0. For example, with fileSize 250 and 100 bytes already read, it
                        // reports (100*100)/250 = 40.
                        DMFServiceAsync.Current.HandleFileProgressNotificationAsync(
                                       new FileProgressNotification(creationInfo.CallbackId
                                       , creationInfo.UploadUrl
                                       , (100 * totalBytesRead) / fileSize
                                       , fileSize
                                       , FileTransferType.Put));

                        totalBytesRead += bytesRead;

                        // Cancellation is checked once per slice, before the slice is sent.
                        // Cancelling ends the session through the catch below.
                        cancellationToken.ThrowIfCancellationRequested();

                        // Do for each slice
                        if (isFirstSlice)
                        {

                            using (var startUploadContent = new MemoryStream())
                            {
                                // Must create a new file to allow ContinueUpload and FinishUplaod to operate various calls further down.
                                File startUploadFile = isNewFile == false ? existingFile : folder.Files.AddUsingPath(ResourcePath.FromDecodedUrl(fileName), new FileCollectionAddParameters { Overwrite = true }, startUploadContent);

                                using (var ms = new MemoryStream(buffer))
                                {
                                    ClientResult<long> bytesUploaded = startUploadFile.StartUpload(uploadId, ms);
                                    context.Load(startUploadFile, file => file.UniqueId); //action to do after result processed
                                    await context.ExecuteQueryAsync();
                                    uploadFile = startUploadFile;
                                    // The server's byte count becomes the offset for the next
                                    // ContinueUpload or FinishUpload call.
                                    fileOffset = bytesUploaded.Value;
                                }
                            }

                            isFirstSlice = false;
                            continue;
                        }

                        // Do operations on non-first slices.
                        uploadFile = context.Web.GetFileById(uploadFile.UniqueId);

                        // Check if last slice
                        if (totalBytesRead == fileSize)
                        {

                            // Only bytesRead bytes are sent, because the last read can be shorter
                            // than the buffer.
                            using (var endUploadContent = new MemoryStream(buffer, 0, bytesRead))
                            {
                                uploadFile = uploadFile.FinishUpload(uploadId, fileOffset, endUploadContent);
                                context.Load(uploadFile, file => file.UniqueId);
                                await context.ExecuteQueryAsync();
                            }
                        }
                        else
                        {
                            using (var continueUploadContent = new MemoryStream(buffer))
                            {
                                ClientResult<long> bytesUploaded = uploadFile.ContinueUpload(uploadId, fileOffset, continueUploadContent);
                                context.Load(uploadFile, file => file.UniqueId);
                                await context.ExecuteQueryAsync();
                                fileOffset = bytesUploaded.Value;
                            }
                        }
                    }

                    return uploadFile;
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError(ex);

                    // Cleanup runs only once StartUpload has returned a file. It cancels the
                    // session and deletes the file only if this call created it, leaving an
                    // existing file in place.
                    if (uploadFile != null)
                    {
                        uploadFile.CancelUpload(uploadId);

                        if (isNewFile)
                        {
                            uploadFile.DeleteObject();
                        }

                        await context.ExecuteQueryAsync();
                    }

                    throw;
                }
                finally
                {
                    // Runs even on failure, so the pool gets its buffer back and the shared
                    // context regains its original timeout.
                    s_bufferPool.Return(buffer);
                    context.RequestTimeout = currentContextTimeout;
                }
            }
        }

        /// <summary>
        /// Loads the folder at the given server-relative URL with the requested properties in a
        /// single round trip.
        /// </summary>
        private static async Task<Folder> GetFolderAsync(ClientContext context, string serverRelativeFolderUrl, params Expression<Func<Folder, object>>[] retrievals)
        {
            Folder folder;

            if(ServiceUtils.Is365Server(context.Url))
            {
                folder = context.Web.GetFolderByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeFolderUrl));
            }
            else
            {
                // The URL overload is given a decoded path, which matches what FromDecodedUrl
                // expects on the 365 branch.
                folder = context.Web.GetFolderByServerRelativeUrl(HttpUtility.UrlDecode(serverRelativeFolderUrl));
            }

            context.Load(folder, retrievals);
            await context.ExecuteQueryAsync();

            return folder;
        }
        #endregion

        /// <summary>
        /// Casts the integer straight to CheckinType, and the result is passed to check-in as
        /// given.
        /// </summary>
        private static CheckinType GetCheckinTypeFromInt(int checkinType)
        {
            try
            {
                return (CheckinType)checkinType;
            }
            catch { return CheckinType.OverwriteCheckIn; }
        }

        /// <summary>
        /// Loads, in one round trip, the file, item and parent-list properties that UploadFileAsync
        /// reads afterwards.
        /// </summary>
        private static async Task LoadAndExecuteEnsureFileItemAsync(ClientContext context, File file, ListItem item)
        {
            context.Load(file, f => f.Exists, f => f.CheckOutType);
            context.Load(item, i => i["UniqueId"], i => i.Id);
            context.Load(item.ParentList, l => l.BaseType);

            await context.ExecuteQueryAsync();
        }



        /// <summary>
        /// Returns true if sp exception matches not found exception types.
        /// </summary>
        /// <remarks>
        /// Exception type returned by both sp and legacy service is "The file ? is not found." ; however sp exception message includes a non-breaking space (&nbsp; ascii char 160), whereas legacy exception includes a space (ascii char 32). So try to simplify the test.
        /// </remarks>
        private static bool ServerExceptionIsNewUploadException(ServerException spEx)
        {
            // Upper-casing and removing ordinary spaces lets differently spaced messages match.
            // For example, "The file /a.docx is not found." becomes "THEFILE/A.DOCXISNOTFOUND.",
            // which contains "NOTFOUND".
            if (!string.IsNullOrWhiteSpace(spEx.Message) && spEx.Message.ToUpperInvariant().Replace(" ", "").Contains("NOTFOUND"))
            {
                return true;
            }

            // When the message does not match, the server's error type name is tested the same
            // way.
            if (!string.IsNullOrWhiteSpace(spEx.ServerErrorTypeName) && spEx.ServerErrorTypeName.ToUpperInvariant().Replace(" ", "").Contains("NOTFOUND"))
            {
                return true;
            }

            return false;
        }
        #endregion
    }
}
