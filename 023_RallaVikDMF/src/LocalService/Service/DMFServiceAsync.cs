/*
 * Exposes one shared WCF service object whose operations mostly pass work to static helpers:
 * SharePoint REST and client-object calls, identity, licensing, central configuration, views,
 * search, alerts and favorites. Synchronous helpers are often wrapped in Task.Run. File downloads
 * go either through the SharePoint client object model or through an HTTP client whose
 * receive-progress events become FileProgressNotification messages. Those notifications reach
 * clients through ProcessCallbacks, which walks the static s_callbackSubscribers dictionary filled
 * by Subscribe and drops channels that are no longer open. A client must call Subscribe before it
 * can receive progress updates.
 */
using UrlUtility = DMFUtilities.UrlUtility;
using RallaVik.DMF.LocalService.FileTransfer;
using RallaVik.DMF.LocalService.Licensing;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.Core;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Handlers;
using System.Threading;
using System.Threading.Tasks;
using RallaVik.DMF.LocalService.Versioning;
using System.ServiceModel;
using DMFUtilities;
using RallaVik.DMF.LocalService.Identity;
using RallaVik.DMF.ServiceTypes.Identity;
using RallaVik.DMF.LocalService.ConfigurationData;
using System.Xml.Linq;
using System.Net;
using System.ComponentModel;
using RallaVik.DMF.LocalService.ViewOperations;
using RallaVik.DMF.ServiceTypes.Rest;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.LocalService.Standardization;
using RallaVik.DMF.LocalService.Search;
using RallaVik.DMF.LocalService.Alerting;

namespace RallaVik.DMF.LocalService.Service
{
    /// <summary>
    /// With one instance and multiple concurrency, a single object serves calls on many threads at
    /// once. Any field shared between calls must tolerate concurrent access, as the
    /// ConcurrentDictionary below does. UseSynchronizationContext=false means calls are not
    /// marshalled onto a captured synchronization context.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single,
        IncludeExceptionDetailInFaults = true,
        UseSynchronizationContext = false,
        ConcurrencyMode = ConcurrencyMode.Multiple,
        Namespace = "http://rallavik.com.au/localservices")]
    [CallbackBehavior(ConcurrencyMode = ConcurrencyMode.Multiple,
        UseSynchronizationContext = false)]
    public class DMFServiceAsync
        : ServiceTypes.ServiceContracts.IDMFServiceAsync,
          ServiceTypes.ServiceContracts.IDMFServiceAsyncCallbacks,
          ServiceTypes.ServiceContracts.IDMFServiceCallbacks
    {
        /// <summary>
        /// Assigned once by the static constructor. With the private constructor, this is the only
        /// instance the class itself creates.
        /// </summary>
        public static DMFServiceAsync Current { get; }

        /// <summary>
        /// Keys are the callback channels of subscribed clients, and values are always null. TryAdd
        /// returns false when the same channel object is added twice, so a client cannot be
        /// registered twice.
        /// </summary>
        private static readonly ConcurrentDictionary<ServiceTypes.ServiceContracts.IDMFServiceCallbacks, object>
            s_callbackSubscribers =
                new ConcurrentDictionary<ServiceTypes.ServiceContracts.IDMFServiceCallbacks, object>();

        static DMFServiceAsync()
        {
            Current = new DMFServiceAsync();
        }

        private DMFServiceAsync()
        {
        }

        /// <summary>
        /// Has an empty body, so a call returns as soon as the service dispatches it.
        /// </summary>
        public void CheckReady()
        {
        }

        /// <summary>
        /// Converts the full folder URL to a server-relative one for the helper, then runs the
        /// synchronous REST check on the thread pool so the WCF thread is not blocked.
        /// </summary>
        public async Task<bool> FolderHasDocumentSetContentType(string weburl, string fullfolderurl, string listId,
            string itemId)
        {
            return await Task.Run(() =>
            {
                return SharePointRESTData.FolderHasDocumentSetContentType(weburl,
                    LiteServerUtils.GetServerRelativeURLForLiteServer(weburl, fullfolderurl), listId, itemId);
            });
        }

        public async Task<string> GetWebUrlFromUrl(string url)
        {
            return await Task.Run(() =>
            {
                return LiteServerUtils.GetWebUrlFromUrl(url);
            });
        }

        /// <summary>
        /// Picks one of two download routes. For 365 servers, a path containing '%' or '#' is
        /// fetched through the client object model. Every other path goes through GetFileAsync over
        /// HTTP, which reports progress under the given id; the first route sends no progress
        /// notifications.
        /// </summary>
        public async Task DownloadFile(string filePath, string localpath, Guid id)
        {
            var webUrl = await GetWebUrlFromUrl(filePath);

            if (ServiceUtils.Is365Server(webUrl) &&
                (filePath.Contains('%') || filePath.Contains('#')))
            {
                using var context = new miveRenClientContext(webUrl, false);
                Microsoft.SharePoint.Client.File sharePointFile = null;

                // ResourcePath.FromDecodedUrl treats the path as already decoded, so '%' and '#'
                // stay literal characters of the file name. They are not read as escape sequences
                // or a fragment.
                sharePointFile = context.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(LiteServerUtils.GetServerRelativeURLForLiteServer(webUrl, filePath)));
                // OpenBinaryStream only queues the request. data.Value is not filled until
                // ExecuteQuery runs, which is why the stream is read after the query.
                var data = sharePointFile.OpenBinaryStream();
                context.Load(sharePointFile);
                context.ExecuteQuery();

                // Both the server stream and the local file are disposed after the copy.
                // FileMode.Create overwrites any existing file at localpath.
                using (data.Value)
                using (var writeStream = System.IO.File.Open(localpath, FileMode.Create))
                    await data.Value.CopyToAsync(writeStream);

                return;
            }

            await GetFileAsync(filePath, localpath, id, CancellationToken.None);
        }

        /// <summary>
        /// Streams a file over HTTP to localFilePath and raises a progress notification for each
        /// receive-progress event. The cancellation token stops both the request and the copy;
        /// there is no timeout of its own.
        /// </summary>
        internal async Task GetFileAsync(
            string sourceFilePath,
            string localFilePath,
            Guid id,
            CancellationToken cancellationToken)
        {
            var uri = UrlUtility.CreateUri(
                sourceFilePath);

            // ProgressMessageHandler sits in the client's handler pipeline and raises
            // HttpReceiveProgress while the response body is read.
            var ph = new ProgressMessageHandler();

            // Progress is fire-and-forget, so a slow subscriber cannot stall the download.
            // TotalBytes is null when the response has no Content-Length, and it is then reported
            // as 0.
            void OnHttpResponseProgress(object sender, HttpProgressEventArgs e)
            {
                _ = HandleFileProgressNotificationAsync(
                    new ServiceTypes.FileProgressNotification(
                        id,
                        uri.AbsoluteUri,
                        e.ProgressPercentage,
                        e.TotalBytes.GetValueOrDefault(),
                        ServiceTypes.FileTransferType.FileDownload));
            }

            ph.HttpReceiveProgress += OnHttpResponseProgress;

            using var client = new mvHttpClient(new[] { ph }, null);

            // Minus one millisecond is the infinite timeout, so a large download is not cut off by
            // HttpClient's default of 100 seconds.
            client.Timeout = TimeSpan.FromMilliseconds(-1);

            // ResponseHeadersRead returns once the headers arrive. The body is then streamed
            // during CopyToAsync rather than buffered in memory, which is also when progress
            // events fire.
            var response = await client.GetAsync(uri.AbsoluteUri, HttpCompletionOption.ResponseHeadersRead, cancellationToken);

            using (response)
            {
                // A non-success status throws here, before the local file is opened, so an
                // existing local file is left untouched.
                response.EnsureSuccessStatusCode();
                using var responseStream = await response.Content.ReadAsStreamAsync();
                using var writeStream = System.IO.File.Open(localFilePath, FileMode.Create);
                await responseStream.CopyToAsync(writeStream, 81920, cancellationToken);
            }
        }

        /// <summary>
        /// Moves the callback fan-out onto the thread pool so the download loop does not wait on
        /// client channels. ProcessCallbacks logs its own exceptions.
        /// </summary>
        internal Task HandleFileProgressNotificationAsync(ServiceTypes.FileProgressNotification notification)
        {
            return Task.Run(() =>
            {
                UpdateProgressPercent(notification);
            });
        }

        /// <summary>
        /// The returned UploadJobInfo is a snapshot from GetJobInfo; later job progress has to be
        /// read through GetUploadJobAsync.
        /// </summary>
        public async Task<ServiceTypes.UploadJobInfo> CreateUploadJobAsync(ServiceTypes.UploadJobCreationInfo creationinfo)
        {
            var job = await UploadPipeline.AddUploadJobAsync(creationinfo);

            return job.GetJobInfo();
        }

        /// <summary>
        /// An unknown job id yields a placeholder with State None instead of null, so callers can
        /// poll without null checks.
        /// </summary>
        public async Task<ServiceTypes.UploadJobInfo> GetUploadJobAsync(Guid jobId)
        {
            return await Task.Run(() =>
            {
                var job = UploadPipeline.GetUploadJob(jobId)?.GetJobInfo() ??
                    new ServiceTypes.UploadJobInfo
                    {
                        JobId = jobId,
                        State = ServiceTypes.UploadJobState.None
                    };

                return job;
            });
        }

        /// <summary>
        /// An unknown job id is ignored silently.
        /// </summary>
        public async Task CancelUploadJobAsync(Guid jobId)
        {
            await Task.Run(() =>
            {
                var job = UploadPipeline.GetUploadJob(jobId);

                job?.Cancel();
            });
        }

        /// <summary>
        /// Finds the version whose label matches exactly (ordinal string equality) and writes its
        /// content to localSavePath. If no label matches, nothing is written and no error is
        /// raised. For lite servers, the passed webUrl is replaced by one derived from fileUrl, and
        /// fileUrl is made server-relative.
        /// </summary>
        public async Task DownloadFileVersion(string webUrl, string fileUrl, string localSavePath, string versionLabel, Guid callbackId)
        {
            if (ServiceUtils.IsLiteServer(webUrl))
            {
                webUrl = await GetWebUrlFromUrl(fileUrl);
                fileUrl = LiteServerUtils.GetServerRelativeURLForLiteServer(webUrl, fileUrl);
            }

            using var context = new miveRenClientContext(webUrl);

            var file = context.Web.GetFileByServerRelativeUrl(fileUrl);

            // Loading the file and its Versions together fetches both in one round trip at the
            // first ExecuteQueryAsync.
            context.Load(file);
            context.Load(file.Versions);

            await context.ExecuteQueryAsync();

            foreach (var version in file.Versions)
            {
                if (version.VersionLabel == versionLabel)
                {
                    // Opening the stream needs a second round trip before data.Value holds
                    // content. The break stops at the first label match.
                    using var data = version.OpenBinaryStream();
                    await context.ExecuteQueryAsync();
                    using var writeStream = System.IO.File.Open(localSavePath, FileMode.Create);
                    await data.Value.CopyToAsync(writeStream);
                    break;
                }
            }
        }

        #region IDMFServiceCallbacks
        /// <summary>
        /// Registers the channel of the calling client. It returns false if that channel is already
        /// registered or if anything throws, for example when OperationContext.Current is null
        /// outside a WCF call. Nothing is logged in that case.
        /// </summary>
        public bool Subscribe()
        {
            try
            {
                var callback = OperationContext.Current.GetCallbackChannel<ServiceTypes.ServiceContracts.IDMFServiceCallbacks>();

                return s_callbackSubscribers.TryAdd(callback, null);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns false when the channel was not registered. Unlike Subscribe, it logs any
        /// exception before returning false.
        /// </summary>
        public bool Unsubscribe()
        {
            try
            {
                var callback =
                    OperationContext.Current.GetCallbackChannel<ServiceTypes.ServiceContracts.IDMFServiceCallbacks>();

                return s_callbackSubscribers.TryRemove(callback, out _);
            }
            catch (Exception ex)
            {
                Trace.WriteError("An exception occurred attempting to Unsubscribe! Exception Message:" + ex.Message);

                return false;
            }
        }

        /// <summary>
        /// Calls the action on every key whose channel is Opened and collects the rest for removal.
        /// Each key is cast to ICommunicationObject; a key that is not one throws inside the
        /// per-item try, is logged, and stays in the dictionary. An exception thrown by the action
        /// is also logged and leaves that channel registered. For example, with three subscribers
        /// of which one is Faulted, the action runs twice and the faulted one is removed.
        /// </summary>
        internal static void ProcessCallbacks<T>(ConcurrentDictionary<T, object> callbacks, Action<T> action)
        {
            try
            {
                var faulted = new List<T>();

                foreach (var callback in callbacks)
                {
                    try
                    {
                        if (((ICommunicationObject)callback.Key).State == CommunicationState.Opened)
                        {
                            action(callback.Key);
                        }
                        else
                        {
                            faulted.Add(callback.Key);
                        }
                    }
                    catch (Exception e)
                    {
                        Trace.WriteError(e.ToString());
                    }
                }

                // Removal happens after the loop. A channel that Unsubscribe already removed
                // simply makes TryRemove return false.
                faulted.ForEach(c =>
                {
                    callbacks.TryRemove(c, out _);
                });
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex.ToString());
            }
        }

        /// <summary>
        /// Percent values of zero or below are dropped, so a 0% event at the start of a transfer
        /// never reaches clients. Every positive value is pushed to each open subscriber, one after
        /// another on the calling thread.
        /// </summary>
        public void UpdateProgressPercent(ServiceTypes.FileProgressNotification notification)
        {
            if (notification.Percent <= default(long))
                return;

            ProcessCallbacks(s_callbackSubscribers, (callback) =>
            {
                callback.UpdateProgressPercent(notification);
            });
        }
        #endregion

        /// <summary>
        /// Same pattern as FolderHasDocumentSetContentType: the folder URL is made server-relative
        /// and the synchronous check runs on the thread pool.
        /// </summary>
        public async Task<bool> FolderHasCustomFolderContentTypes(string weburl, string fullfolderurl, string listId,
            string itemId)
        {
            return await Task.Run(() =>
            {
                return SharePointRESTData.FolderHasCustomFolderContentTypes(weburl,
                    LiteServerUtils.GetServerRelativeURLForLiteServer(weburl, fullfolderurl), listId, itemId);
            });
        }

        /// <summary>
        /// Root-folder checks take only the web URL and list id; no folder path is involved.
        /// </summary>
        public async Task<bool> RootFolderHasDocumentSetContentType(string weburl, string listid)
        {
            return await Task.Run(() =>
            {
                return SharePointRESTData.RootFolderHasDocumentSetContentType(weburl, listid);
            });
        }

        public async Task<bool> RootFolderHasCustomFolderContentTypes(string weburl, string listid)
        {
            return await Task.Run(() =>
            {
                return SharePointRESTData.RootFolderHasCustomFolderContentTypes(weburl, listid);
            });
        }

        /// <summary>
        /// Removes the "LastSearch" entry from the default local service cache.
        /// </summary>
        public async Task ClearLastSearch()
        {
            await Task.Run(() => LocalServiceCache.Default.Remove("LastSearch"));
        }

        #region Identity
        /// <summary>
        /// The identity operations below pass straight through to AadAuthenticationManager and
        /// return its results unchanged.
        /// </summary>
        public async Task SignOutAsync(string path)
        {
            await AadAuthenticationManager.SignOutAsync(path);
        }

        public async Task<AuthenticationResult> SwitchAccountAsync(string path, IntPtr parentWindow)
        {
            return await AadAuthenticationManager.SwitchAccountAsync(path, parentWindow);
        }

        public async Task<AuthenticationResult> SignInAsync(string path)
        {
            return await AadAuthenticationManager.SignInAsync(path);
        }

        public async Task<AuthenticationResult> SignInSilentAsync(string path)
        {
            return await AadAuthenticationManager.SignInSilentAsync(path);
        }

        public async Task<AuthenticationResult> AcquireTokenSilentAsync(string path, string[] scopes)
        {
            return await AadAuthenticationManager.AcquireTokenSilentAsync(path, scopes);
        }
        #endregion Identity

        #region Central Configuration
        /// <summary>
        /// The arguments are checked before any task starts, so an invalid argument throws at the
        /// call rather than inside the returned task. An empty string throws ArgumentNullException
        /// just as null does. The relative path must use backslashes. The destination must start
        /// with the roaming AppData root, compared case-insensitively.
        /// </summary>
        public Task<string> DownloadFileFromCentralConfigurationLocationAsync(string relativeFilePath, string downloadLocation)
        {
            if(string.IsNullOrEmpty(relativeFilePath))
                throw new ArgumentNullException(nameof(relativeFilePath));

            if (string.IsNullOrEmpty(downloadLocation))
                throw new ArgumentNullException(nameof(downloadLocation));

            if (relativeFilePath.Contains("/"))
                throw new ArgumentException("Relative file or directory path must use Windows path separator.", nameof(relativeFilePath));

            if (!downloadLocation.StartsWith(WindowsUtils.RallaVikRoamingAppDataRoot(), StringComparison.OrdinalIgnoreCase))
                throw new ArgumentException("Download location must be in DMF AppData directory.", nameof(downloadLocation));

            return DownloadFileFromCentralConfigurationLocationInternalAsync(relativeFilePath, downloadLocation);
        }

        /// <summary>
        /// When no central location is configured, the local copy at that relative path is deleted
        /// and an empty string is returned. Otherwise the result of RefreshUtility's download is
        /// passed back.
        /// </summary>
        private static async Task<string> DownloadFileFromCentralConfigurationLocationInternalAsync(string relativeFilePath, string downloadLocation)
        {
            var centralConfigurationLocation = WPFExtensions.Utilities.ConfigurationUtility.GetCentralConfigurationLocation();

            if (String.IsNullOrEmpty(centralConfigurationLocation))
            {
                Trace.WriteWarning($"Central configuration location is not defined. Clearing local file/folder with relative path '{relativeFilePath}'");

                RefreshUtility.DeleteLocalFileOrFolder(downloadLocation, relativeFilePath);

                return String.Empty;
            }

            return await RefreshUtility.DownloadToLocalDestinationAsync(centralConfigurationLocation, downloadLocation, relativeFilePath);
        }
        #endregion Central Configuration

        /// <summary>
        /// Sends a HEAD request, so only headers are fetched. Any non-2xx status counts as "does
        /// not exist", including authorisation failures. Exceptions are logged and also give false.
        /// </summary>
        public async Task<bool> FileExistsAsync(string webUrl, string filePath)
        {
            try
            {
                using var client = new mvHttpClient(webUrl);
                var requestMessage = new HttpRequestMessage(HttpMethod.Head, filePath);
                using var response = await client.SendAsync(requestMessage);
                return response.IsSuccessStatusCode;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred while trying to determine whether file '{filePath}' exists: {ex}");
                return false;
            }
        }

        /// <summary>
        /// Refreshes extension licences (with true passed to RefreshAsync) and then evaluation
        /// licences, in sequence. An exception from the first refresh skips the second.
        /// </summary>
        public async Task RefreshLicencesAsync()
        {
            await LicenceManager.ExtensionLicensing.RefreshAsync(true);
            await EvaluationLicenseManager.RefreshAsync();
        }

        /// <summary>
        /// Writes one information trace line describing the server, and never throws to the caller.
        /// Missing input, an unknown server and any failure are only logged.
        /// </summary>
        public async Task LogServerInfoAsync(string url)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(url))
                {
                    DMFUtilities.Trace.WriteError("url is null or empty. Cannot log server info");
                    return;
                }

                var server = ServerCollection.Current[url];

                if (server == null)
                {
                    DMFUtilities.Trace.WriteError($"Could not find server from url \"{url}\"");
                    return;
                }

                var dmfServiceVersion = "N/A";

                string clientContextVersion;

                // Executing an empty query is enough to make the context fill ServerVersion from
                // the server's response.
                using (var ctx = new miveRenClientContext(url, true))
                {
                    await ctx.ExecuteQueryAsync();

                    clientContextVersion = ctx.ServerVersion.ToString();
                }

                var isLite = server.IsLiteServer;

                // The DMF service version is queried only for servers that are not lite. If that
                // query fails, it stays "N/A" and the rest of the line is still logged.
                if (!isLite)
                {
                    try
                    {
                        var proxy = new RallaVik.DMF.LocalService.Service.DMFServiceWrapper(url, server, 1);
                        dmfServiceVersion = proxy.Version();
                    }
                    catch (Exception exce)
                    {
                        DMFUtilities.Trace.WriteWarning($"Could not find DMF Service Version for Url:\"{url}\" {exce}");
                    }
                }

                // GetLeftPart(UriPartial.Authority) keeps only the scheme, host and port of the
                // server path and drops the path.
                DMFUtilities.Trace.WriteInformation($"ServerTitle:{server.Title} ServerUrl:{server.path?.GetLeftPart(UriPartial.Authority)} Lite:{isLite} DMFServiceVersion:{dmfServiceVersion} ClientContextVersion:{clientContextVersion} Url:{url}");
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"GetServerConfig failed for {url}. {ex}");
            }
        }

        public bool TryOpenWithUncPath(string itemUrl)
        {
            return UncHelper.TryOpen(itemUrl);
        }

        /// <summary>
        /// The success flag of TryEnsureUncPathAndCookies is ignored. The caller gets whatever the
        /// out parameter holds, whether or not the call succeeded.
        /// </summary>
        public string EnsureUncPathAndCookies(string itemUrl)
        {
            UncHelper.TryEnsureUncPathAndCookies(itemUrl, out var uncPath);

            return uncPath;
        }

        /// <summary>
        /// The result of TrySetAuthCookies is discarded, so a failure is not visible to the caller.
        /// </summary>
        public void SetAuthCookiesForShell(string itemUrl)
        {
            _ = UncHelper.TrySetAuthCookies(itemUrl);
        }

        /// <summary>
        /// Only the boolean is returned; the out value from ServiceAuthenticator is discarded.
        /// </summary>
        public bool IsAadAuth(string path)
        {
            return ServiceAuthenticator.IsAadAuth(path, out _);
        }

        /// <summary>
        /// Delegates to ConfigurationDataManager, which deletes and then re-fetches all
        /// configuration files and directories.
        /// </summary>
        public async Task RefreshConfigurationDataAsync()
        {
            await ConfigurationDataManager.DeleteAndRefreshAllFilesAndDirectoriesAsync();
        }

        public async Task<bool> IsCentralConfigurationLocationValidAsync(string path)
        {
            return await RefreshUtility.IsConfigurationLocationValidAsync(path);
        }

        /// <summary>
        /// The view operations below delegate to ViewOperations and return its results unchanged.
        /// </summary>
        public async Task<bool> SaveViewAsync(string newViewName, string currentViewName, ServiceTypes.FilterInfo filterInfo, string[] columns, Guid listId)
        {
            return await ViewOperations.ViewOperations.SaveViewAsync(newViewName, currentViewName, filterInfo, columns, listId);
        }

        public async Task<bool> DeleteViewAsync(string viewName, string webUrl, Guid listId)
        {
            return await ViewOperations.ViewOperations.DeleteViewAsync(viewName, webUrl, listId);
        }

        public async Task<bool> RenameViewAsync(string newViewName, string currentViewName, string webUrl, Guid listId)
        {
            return await ViewOperations.ViewOperations.RenameViewAsync(newViewName, currentViewName, webUrl, listId);
        }
        
        public async Task<List<ServiceTypes.ViewFieldInfo>> GetAvailableViewFieldsAsync(string webUrl, Guid listId)
        {
            return await ViewOperations.ViewOperations.GetAvailableViewFieldsAsync(webUrl, listId);
        }

        public async Task<List<ServiceTypes.ViewInfo>> GetFilteredViewsAsync(string webUrl, Guid listId)
        {
            return await ViewOperations.ViewOperations.GetFilteredViewsAsync(webUrl, listId);
        }

        /// <summary>
        /// Returns the first content type, in the list's own order, whose id starts with one of the
        /// candidate ids. Content type ids extend their parent's id, so a type derived from a
        /// candidate also matches. The result is null when nothing matches or when any step throws.
        /// </summary>
        public async Task<ServiceTypes.ContentTypeData> GetEmailContentTypeFromListAsync(string webUrl, Guid listId)
        {
            try
            {
                using var context = new miveRenClientContext(webUrl);

                var emailContentTypes = new List<string>
                {
                    "0x01005C0130DE17ED7042A6BC84CEE94BCF88", // Microsoft Outlook Email Message

                    "0x01005C0130DE17ED7042A6BC84CEE94BCF8800D6647F4629A9FC4F8C5D1DD3E2B9A5F9", // Office 365 Email
                    "0x01005C0130DE17ED7042A6BC84CEE94BCF8800D6647F4629A9FC4F8C5D1DD3E2B9A5F9005447121C19F0C04AB98C2404CF0EECBE", // Office 365 Message
                    "0x01005C0130DE17ED7042A6BC84CEE94BCF8800D6647F4629A9FC4F8C5D1DD3E2B9A5F9005447121C19F0C04AB98C2404CF0EECBE002734EAC71D1F4E41AA6B809E713FDE9F", // P2PSharing Sent Mail 12.00.6510.5000
                    "0x01005C0130DE17ED7042A6BC84CEE94BCF8800D6647F4629A9FC4F8C5D1DD3E2B9A5F9005447121C19F0C04AB98C2404CF0EECBE002734EAC71D1F4E41AA6B809E713FE57" // Custom Message Class: Office 365 Message with Send Now
                };

                // Shared-mailbox lists get one more accepted prefix.
                if (DMFUtilities.ListUtility.IsSharedMailbox(listId, context))
                {
                    emailContentTypes.Add("0x01005C0130DE17ED7042A6BC84CEE94BCF8800108903");
                }

                var list = context.Web.Lists.GetById(listId);

                // Only the ContentTypes collection of the list is requested, and it arrives with
                // the ExecuteQueryAsync below.
                context.Load(list, x => x.ContentTypes);

                await context.ExecuteQueryAsync();

                // Orders the candidates longest first, so more specific ids are tried before
                // shorter ones in the Any check.
                emailContentTypes.Sort((a, b) => b.Length - a.Length);

                foreach (var contentType in list.ContentTypes)
                {
                    if (emailContentTypes.Any(x => contentType.Id.StringValue.StartsWith(x)))
                    {
                        return new ServiceTypes.ContentTypeData
                        {
                            Id = contentType.Id.StringValue,
                            Name = contentType.Name,
                            Description = contentType.Description,
                            Hidden = contentType.Hidden
                        };
                    }
                }

                return null;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Unexpected error occurred in DMFServerProxy while attempting to execute GetFileTextFromRelativeUrl! Exception Message: {ex.Message}");
                return null;
            }
        }

        /// <summary>
        /// Delegates to EmailStandardizer; the arguments are passed in a different order from this
        /// method's parameters.
        /// </summary>
        public async Task<bool> StandardizeEmailAsync(string webUrl, Guid listId, string filePath, ServiceTypes.ContentTypeData emailContentType)
        {
            return await EmailStandardizer.TryStandardizeEmailAsync(webUrl, filePath, listId, emailContentType);
        }

        /// <summary>
        /// The following search, alert and versioning operations pass through to their helpers
        /// unchanged.
        /// </summary>
        public async Task<System.Collections.Generic.List<RallaVik.DMF.ServiceTypes.SearchResult>> SearchTreeAsync(string webUrl, string queryText, string serverRelativeSearchUrl, int rowLimit, string refinementFilters)
        {
            return await TreeSearch.SearchAsync(webUrl, queryText, serverRelativeSearchUrl, rowLimit, refinementFilters);
        }

        public async Task<bool> CreateAlertAsync(string webUrl, RallaVik.DMF.ServiceTypes.AlertData alertData)
        {
            return await AlertCreation.CreateAlertAsync(webUrl, alertData);
        }

        public async Task<IList<ServiceTypes.FileVersionInformation>> GetFileVersionsAsync(string webUrl, string fullFilePath)
        {
            return await FileVersioning.GetFileVersionsAsync(webUrl, fullFilePath);
        }

        #region Classification
        public async Task<List<RetentionLabel>> GetAvailableRetentionLabelsAsync(string webUrl)
        {
            return await Task.Run(() =>
            {
                var requestId = Guid.NewGuid();

                try
                {
                    webUrl = webUrl?.TrimEnd('/');

                    if (!webUrl.Is365())
                        return new List<RetentionLabel>();

                    var request = $"{webUrl}/_api/SP.CompliancePolicy.SPPolicyStoreProxy.GetAvailableTagsForSite(siteUrl=@a1)?@a1='{UrlUtility.EncodeUrlComponents(webUrl)}'";

                    var results = RequestHelper.GetJsonRequestData<RetentionLabels>(request, webUrl, requestId: requestId);

                    return results?.results ?? new List<RetentionLabel>();
                }
                catch (Exception ex)
                {
                    Trace.WriteError($"Exception attempting to retrieve Web Retention Labels WebUrl:{webUrl} RequestId:{requestId} Exception:{ex}");

                    return new List<RetentionLabel>();
                }

            });
        }

        /// <summary>
        /// Reads the compliance tag field from the item's FieldValuesAsText through the folder or
        /// file endpoint, as isFolder selects. An empty string comes back for non-365 webs, for a
        /// missing field and on errors, so those cases look the same to the caller.
        /// </summary>
        public async Task<string> GetSelectedRetentionLabelAsync(string webUrl, string fileOrFolderUrl, bool isFolder)
        {
            return await Task.Run(() =>
            {
                var requestId = Guid.NewGuid();

                try
                {
                    webUrl = webUrl?.TrimEnd('/');

                    if (!webUrl.Is365())
                        return string.Empty;

                    var serverRelativeUrl = UrlUtility.GetServerRelativeUrlFromUrl(fileOrFolderUrl);

                    var request = isFolder ?
                        $"{SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, serverRelativeUrl, "ListItemAllFields/FieldValuesAsText")}&$select=OData__x005f_ComplianceTag"
                        :
                        $"{SharePointRESTData.GetFilePropertyByServerRelativeUrl(webUrl, serverRelativeUrl, "ListItemAllFields/FieldValuesAsText")}&$select=OData__x005f_ComplianceTag";

                    var result = RequestHelper.GetJsonRequestData<ItemProperties>(request, webUrl, requestId: requestId);

                    if (result.TryGetStringValue("OData__x005f_ComplianceTag", out var complianceTag))
                    {
                        return complianceTag;
                    }

                    return string.Empty;
                }
                catch (Exception ex)
                {
                    Trace.WriteError($"Exception attempting to retrieve Selected Retention Label for WebUrl:{webUrl} FileOrFolderUrl:{fileOrFolderUrl} IsFolder:{isFolder} RequestId:{requestId} Exception:{ex}");

                    return string.Empty;
                }
            });
        }

        /// <summary>
        /// Returns an empty string on success and an error message otherwise. A WebException is
        /// turned into the server's REST error text looked up by this call's request id. Any other
        /// exception is logged and its message returned. setInfo.ToString() is sent as the POST
        /// body.
        /// </summary>
        public Task<string> SetRetentionLabelAsync(string webUrl, string fileOrFolderUrl, bool isFolder, RetentionLabelSetInfo setInfo)
        {
            return Task.Run(() =>
            {
                var requestId = Guid.NewGuid();

                try
                {
                    webUrl = webUrl?.TrimEnd('/');

                    if (!webUrl.Is365())
                        return string.Empty;

                    var serverRelativeUrl = UrlUtility.GetServerRelativeUrlFromUrl(fileOrFolderUrl);

                    var request = isFolder ?
                        SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, serverRelativeUrl, "ListItemAllFields/SetComplianceTag()")
                        :
                        SharePointRESTData.GetFilePropertyByServerRelativeUrl(webUrl, serverRelativeUrl, "ListItemAllFields/SetComplianceTag()");

                    RequestHelper.GetJsonPostRequestData<EmptyRestResponseObject>(request, webUrl, setInfo.ToString(), requestId: requestId);

                    return string.Empty;
                }
                catch (WebException)
                {
                    return RequestHelper.GetRestErrorMessage(requestId).Message.Value;
                }
                catch (Exception ex)
                {
                    Trace.WriteError($"Exception attempting to set Retention Label \"{setInfo?.complianceTag}\" Web Retention Labels WebUrl:{webUrl} Url:{fileOrFolderUrl} IsFolder:{isFolder} RequestId:{requestId} Exception:{ex}");

                    return ex.Message;
                }
            });
        }
        #endregion Classification

        /// <summary>
        /// URLs are compared ignoring a trailing slash and case; for example, "…/Shared Documents/"
        /// equals "…/shared documents". Only when they match is the library id looked up.
        /// Guid.Empty from that lookup means no such library, and the result is then false.
        /// </summary>
        public async Task<bool> IsLocationTeamsSharedLibraryRoot(string webUrl, string listUrl, Guid listId, string locationUrl)
        {
            if (!listUrl.TrimEnd('/').Equals(locationUrl.TrimEnd('/'), StringComparison.OrdinalIgnoreCase))
                return false;

            var teamsListId = await LiteServerUtils.GetTeamsSharedLibraryId(webUrl);
            
            return teamsListId != Guid.Empty && teamsListId == listId;
        }

        /// <summary>
        /// Builds location info step by step: web, then site and hub, then list root, then folder.
        /// Each failure returns what is known so far or an empty info, and exceptions are logged at
        /// information level. When url is itself the web URL (exact, case-sensitive match), only
        /// site-level info comes back. For example, with url ".../sites/a/Docs/Sub" and list root
        /// "/sites/a/Docs", ListUrl becomes ".../sites/a/Docs" and FolderUrl becomes the url.
        /// </summary>
        public async Task<RallaVik.DMF.ServiceTypes.RestrictedLocationInfo> GetRestrictedLocationInfo(string url)
        {
            var requestId = Guid.NewGuid();

            try
            {
                url = url?.TrimEnd('/');

                Trace.WriteInformation($"Checking for restricted location info RequestId:{requestId} Url:{url}");

                var webUrl = await GetWebUrlFromUrl(url);

                if (string.IsNullOrWhiteSpace(webUrl))
                {
                    Trace.WriteInformation($"Could not obtain WebUrl from RequestId:{requestId} Url:{url}");

                    return new RallaVik.DMF.ServiceTypes.RestrictedLocationInfo();
                }

                // HubSiteId is selected only for 365 webs. Elsewhere it stays unset and falls back
                // to Guid.Empty below.
                var siteRequest = webUrl.Is365() ? $"{webUrl}/_api/site?$select=HubSiteId,Url" : $"{webUrl}/_api/site?$select=Url";

                var site = await RequestHelper.GetJsonRequestDataAsync<RallaVik.DMF.ServiceTypes.Rest.Site>(siteRequest, webUrl, requestId: requestId);

                var siteUrl = site?.Url;
                var hubSiteId = site?.HubSiteId ?? Guid.Empty;

                if (string.IsNullOrWhiteSpace(siteUrl))
                {
                    Trace.WriteInformation($"Could not obtain Site from RequestId:{requestId} Url:{url}");

                    return new RallaVik.DMF.ServiceTypes.RestrictedLocationInfo();
                }

                var info = new RallaVik.DMF.ServiceTypes.RestrictedLocationInfo
                {
                    SiteUrl = siteUrl,
                    HubSiteId = hubSiteId,
                    WebUrl = webUrl
                };

                if (webUrl.Equals(url))
                    return info;

                var serverRelativeUrlFromUrl = UrlUtility.GetServerRelativeUrlFromUrl(url);

                var folderProperties = await RequestHelper.GetJsonRequestDataAsync<RallaVik.DMF.ServiceTypes.Rest.FolderProperties>(SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, serverRelativeUrlFromUrl, "Properties"), webUrl, requestId: requestId);

                // The folder's properties yield the id of the list that contains it. Guid.Empty
                // means the url is not inside a list, and the site-level info is returned.
                var listId = folderProperties.ListId;

                if (listId == Guid.Empty)
                {
                    Trace.WriteInformation($"Could not verify ListId for Url:{url} RequestId:{requestId}");

                    return info;
                }

                var folder = await RequestHelper.GetJsonRequestDataAsync<RallaVik.DMF.ServiceTypes.Rest.Folder>($"{webUrl}/_api/web/lists(guid'{listId}')/RootFolder?$select=ServerRelativeUrl", webUrl, requestId: requestId);

                if (string.IsNullOrWhiteSpace(folder.ServerRelativeUrl))
                {
                    Trace.WriteInformation($"Could not verify List root Folder Url for Url:{url} RequestId:{requestId}");

                    return new RallaVik.DMF.ServiceTypes.RestrictedLocationInfo();
                }

                // The list root's server-relative URL is prefixed with the server part of the web
                // URL, and the trailing slash is trimmed so it compares with url.
                var listUrl = $"{UrlUtility.GetServerUrlFromUrl(webUrl)}{folder.ServerRelativeUrl}".TrimEnd('/');

                info.ListUrl = listUrl;

                // FolderUrl is set only when url points below the list root. The comparison here
                // is case-insensitive.
                if (!listUrl.Equals(url, StringComparison.OrdinalIgnoreCase))
                    info.FolderUrl = url;

                return info;
            }
            catch (Exception ex)
            {
                Trace.WriteInformation($"Failed RequestId:{requestId} Url:{url} {ex}");

                return new RallaVik.DMF.ServiceTypes.RestrictedLocationInfo();
            }
        }

        /// <summary>
        /// Hub site lookups delegate to HubSiteUtility; clearCache is passed through to that
        /// helper.
        /// </summary>
        public async Task<IList<ServiceTypes.Rest.HubSiteIdInfo>> GetAllHubSiteIdsAsync(string webUrl, bool clearCache)
        {
            return await HubSiteUtility.GetAllHubSiteIdsAsync(webUrl, clearCache);
        }

        public async Task<IList<Guid>> GetAllChildHubSiteIdsAsync(string webUrl, Guid parentHubSiteId)
        {
            return await HubSiteUtility.GetAllChildHubSiteIdsAsync(webUrl, parentHubSiteId);
        }

        /// <summary>
        /// Licence requests and checks below delegate to SPOLicenceUtility and
        /// EvaluationLicenseManager.
        /// </summary>
        public async Task<string> GetSpoLicenceAsync(Guid tenantId, string userLoginName)
        {
            return await SPOLicenceUtility.RequestLicenceAsync(tenantId, userLoginName);
        }

        public async Task<RallaVik.DMF.ServiceTypes.EvaluationLicense> GetExistingEvaluationLicenseAsync(Guid tenantId, Guid userId, string productCode)
        {
            return await EvaluationLicenseManager.GetExistingEvaluationLicenseAsync(tenantId, userId, productCode);
        }

        public async Task<RallaVik.DMF.ServiceTypes.EvaluationLicense> RequestNewEvaluationLicenseAsync(RallaVik.DMF.ServiceTypes.EvaluationUser evaluationUser)
        {
            return await EvaluationLicenseManager.RequestNewEvaluationLicenseAsync(evaluationUser);
        }

        public async Task<bool> DoesValidEvaluationLicenseExistAsync()
        {
            return await EvaluationLicenseManager.DoesValidEvaluationLicenseExistAsync();
        }

        /// <summary>
        /// The empty default for serverPath is passed on as is. The favorite operations that follow
        /// delegate to FavoriteSyncManager and return its results unchanged.
        /// </summary>
        public async Task<string> GetDefaultSyncFavoriteLocationAsync(string serverPath = "")
        {
            return await Sync.FavoriteSyncManager.GetDefaultSyncFavoriteLocationAsync(serverPath);
        }

        public async Task<bool> ResetLocalFavoritesAsync(bool purgeLocalFavorites, string remoteSyncLocation)
        {
            return await Sync.FavoriteSyncManager.ResetLocalFavoritesAsync(purgeLocalFavorites, remoteSyncLocation);
        }

        public async Task<bool> MergeLocalAndRemoteFavoritesAsync(string remoteSyncLocation)
        {
            return await Sync.FavoriteSyncManager.MergeLocalAndRemoteFavoritesAsync(remoteSyncLocation);
        }

        public async Task<bool> LocalFavoritesExistAsync()
        {
            return await Sync.FavoriteSyncManager.LocalFavoritesExistAsync();
        }

        public async Task<bool> RemoteFavoritesExistAsync(string remoteSyncLocation)
        {
            return await Sync.FavoriteSyncManager.RemoteFavoritesExistAsync(remoteSyncLocation);
        }

        public async Task<bool> LocalAndRemoteFavoritesExistAsync(string remoteSyncLocation)
        {
            return await Sync.FavoriteSyncManager.LocalAndRemoteFavoritesExistAsync(remoteSyncLocation);
        }

        public async Task<bool> RestoreOrMigrateFavoritesAsync(bool isRemoteSyncEnabled, string remoteSyncLocation)
        {
            return await Sync.FavoriteSyncManager.RestoreOrMigrateFavoritesAsync(isRemoteSyncEnabled, remoteSyncLocation);
        }

        public async Task<bool> IsFavoriteSyncLocationValidAsync(string remoteSyncLocation)
        {
            return await Sync.FavoriteSyncManager.IsFavoriteSyncLocationValidAsync(remoteSyncLocation);
        }

        /// <summary>
        /// Delegates to LiteServerUtils to build the open link for the given file URL.
        /// </summary>
        public async Task<string> CreateOneDriveOpenLinkAsync(string fileUrl)
        {
            return await LiteServerUtils.CreateOneDriveOpenLinkAsync(fileUrl);
        }
    }
}
