/*
 * Implements service-contract operations that mostly talk to SharePoint: reading effective
 * permissions, caching content-type XML and web URLs, renaming and moving list items, creating and
 * polling SharePoint Online copy jobs, converting times with the server's offset, and gathering
 * OneDrive "shared with me" items. Most operations open a miveRenClientContext or a REST request,
 * run one batched query, and turn any exception into a logged fallback value such as 0, false,
 * null or an empty list. Results are written to, and sometimes read from,
 * LocalServiceCache.Default under keys built by LocalServiceCache.BuildCacheKey. The shared-items
 * path runs in a fixed order: pick the 365 servers, derive each one's OneDrive host, fetch its
 * sharedWithMe feed, then sort the entries into file and folder nodes.
 */
using log4net;
using RallaVik.DMF.Cache;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.Identity.Client;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Search;
using Microsoft.SharePoint.Client.Taxonomy;
using Microsoft.SharePoint.Client.UserProfiles;
using Microsoft.VisualStudio.Threading;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition.Hosting;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.Caching;
using System.ServiceModel;
using System.Web;
using System.Windows;
using System.Xml.Linq;
using MessageBox = System.Windows.MessageBox;


namespace RallaVik.DMF.LocalService.Service
{
    public partial class LocalDMFService : ServiceTypes.ServiceContracts.ILocalDMFService, ServiceTypes.ServiceContracts.ILocalDMFServiceNoCallBack, ServiceTypes.ServiceContracts.IRegistryServices, ServiceTypes.ServiceContracts.IRegistryServicesNoCallBack
    {
        /// <summary>
        /// Retrieve the latest permissions for itemVM
        /// </summary>
        /// <param name="itemVM">Folder or List</param>
        /// <returns>Updated permissions</returns>
        public ulong UpdatePermissions(TreeItemVM itemVM)
        {
            // One id is reused in the REST call and in every log line, so a failed lookup can be
            // matched to its request.
            Guid requestId = Guid.NewGuid();
            try
            {
                // Stays null for any item type not handled below, so such items fall through to
                // the warning and return 0 without a request.
                var EffectiveBasePermissions = default(ServiceTypes.Rest.EffectiveBasePermissions);

                if (itemVM is FolderVM)
                {
                    var folderVM = (FolderVM)itemVM;
                    // A blank WebUrl is resolved from the item's path instead, so the REST call
                    // always has a web to run against.
                    string webUrl = string.IsNullOrWhiteSpace(itemVM.WebUrl) ? this.GetWebUrlFromUrl(itemVM.Path) : itemVM.WebUrl;
                    var serverRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(folderVM.Path);

                    // Asks for the folder's list item and selects only EffectiveBasePermissions.
                    var rest = RequestHelper.GetJsonRequestData<ServiceTypes.Rest.ListItemRootObject>(SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, serverRelativeUrl, "ListItemAllFields") + "&$select=EffectiveBasePermissions", webUrl, false, requestId);
                    EffectiveBasePermissions = rest.EffectiveBasePermissions;
                }
                else if (itemVM is ListVM)
                {
                    var listVM = (ListVM)itemVM;
                    string webUrl = string.IsNullOrWhiteSpace(itemVM.WebUrl) ? this.GetWebUrlFromUrl(itemVM.Path) : itemVM.WebUrl;

                    // Lists are found by their GUID rather than by URL.
                    var rest = RequestHelper.GetJsonRequestData<ServiceTypes.Rest.List>(string.Format("{0}/_api/web/lists(guid'{1}')?$select=EffectiveBasePermissions", webUrl, listVM.List.ID), webUrl, false, requestId);
                    EffectiveBasePermissions = rest.EffectiveBasePermissions;
                }
                else if(itemVM is WebVM || itemVM is SiteVM)
                {
                    // Webs and sites return the raw value straight away, after any trailing slash
                    // is trimmed, so they skip the null check below.
                    return LiteServerUtils.GetEffectiveBasePermissionsRaw(itemVM.Path.TrimEnd(DMFUtilities.Constants.ForwardSlash));
                }
                
                if (EffectiveBasePermissions == null)
                {
                    DMFUtilities.Trace.WriteWarning($"Could not determine permissions for url \"{itemVM.Path}\". \tWebUrl:{itemVM.WebUrl}. \tRequestId:{requestId}");
                    return 0UL;
                }
                // The high and low 32-bit words of the REST mask are combined by
                // ServiceUtils.GetPermissionsFromMask and returned as one ulong.
                return (ulong)ServiceUtils.GetPermissionsFromMask(EffectiveBasePermissions.High, EffectiveBasePermissions.Low);
            }
            catch (Exception ex)
            {
                //Can't fail here because failing updating permissions is not a big deal - might lead to bad file save errors but nothing really urgent.
                DMFUtilities.Trace.WriteError($"An Exception occured attempting to retrieve permissiosn for Path \"{itemVM.Path}\". \tWebUrl:{itemVM.WebUrl} \tRequestId:{requestId} \tException Message:{ex.Message}");
                // 0 is also the value for unknown item types and missing masks, so a caller cannot
                // tell a failure from an item that has no permissions.
                return 0UL;
            }
        }

        /// <summary>
        /// Calls GetLiteContentTypes with useCache being false. 
        /// This will get and cache the raw XML contenttypes
        /// </summary>
        /// <param name="webUrl">Web Url</param>
        /// <param name="listId">List Id</param>
        public void CacheLiteContentTypes(string webUrl, string listId)
        {
            // With useCache false the cached copy is ignored and replaced, so this always
            // refreshes the entry.
            this.GetLiteContentTypes(webUrl, listId, false);
        }

        /// <summary>
        /// Call Rest API to get XML contenttypes for list.
        /// This should be cached once retreived.
        /// </summary>
        /// <param name="webUrl">Web Url</param>
        /// <param name="listId">List Id</param>
        internal XDocument GetLiteContentTypes(string webUrl, string listId, bool useCache)
        {
            try
            {
                webUrl = webUrl.TrimEnd('/');
                string restUrl = SharePointRESTData.GetListContentTypesEndPoint(webUrl, listId);
                string key = LocalServiceCache.BuildCacheKey("RESTUrl", restUrl);
                XDocument xDocument;
                // The cache is checked in every case, but the cached copy is returned only when
                // useCache is true; otherwise a fresh request overwrites it.
                if (LocalServiceCache.Default.TryGetValue(key, out xDocument) && useCache) return xDocument;

                xDocument = RequestHelper.GetXmlRequestData(restUrl, webUrl);
                // A null response is not cached, so the next call tries the request again.
                if (xDocument != null) LocalServiceCache.Default.Set(key, xDocument, null);
                return xDocument;
            }
            catch
            {
                // Just return null upon failure.
            }
            // Reached after any exception, including a null webUrl, so callers must expect null.
            return null;
        }

        /// <summary>
        /// Add WebUrl to Local Service cache.
        /// </summary>
        /// <param name="weburl">Web URL</param>
        /// <param name="fullurl">Full URL</param>
        public void CacheLiteWebForUrl(string weburl, string fullurl)
        {
            // The caller supplies the web URL, so nothing is resolved here; the key is the full
            // URL under the WebUrl prefix.
            string key = LocalServiceCache.BuildCacheKey(DMFUtilities.Constants.WebUrl, fullurl);
            LocalServiceCache.Default.Set(key, weburl, null);
        }

        /// <summary>
        /// Add WebUrl to Local Service cache
        /// </summary>
        /// <param name="url">URL</param>
        public void CacheLiteWebUrl(string url)
        {
            // Uses the same key form as CacheLiteWebForUrl, but the web URL is resolved from the
            // given URL first.
            string key = LocalServiceCache.BuildCacheKey(DMFUtilities.Constants.WebUrl, url);
            string webUrl = LiteServerUtils.GetWebUrlFromUrl(url);
            LocalServiceCache.Default.Set(key, webUrl, null);
        }

        public void ShowToastNotificationAboveSystemTray(string title, string message)
        {
            // Shows a tray toast with the given title and message.
            ToastNotification.Show(title, message);
        }

        public string GetWebUrlFromUrl(string url)
        {
            // Thin wrapper, also used by UpdatePermissions and IsFileTooLargeForPreview.
            return LiteServerUtils.GetWebUrlFromUrl(url);
        }

        public ulong GetEffectiveBasePermissionsRaw(string webUrl)
        {
            // Returns 0 unless the URL belongs to a lite server.
            ulong permissions = 0UL;
            if (ServiceUtils.IsLiteServer(webUrl))
            {
                permissions = LiteServerUtils.GetEffectiveBasePermissionsRaw(webUrl);
            }
            return permissions;
        }

        /// <summary>
        /// The folder variants turn the full folder URL into a server-relative one before the
        /// check; the root-folder variants need only the web and list.
        /// </summary>
        public bool FolderHasDocumentSetContentType(string weburl, string fullfolderurl, string listId, string itemId)
        {
            return SharePointRESTData.FolderHasDocumentSetContentType(weburl, LiteServerUtils.GetServerRelativeURLForLiteServer(weburl, fullfolderurl), listId, itemId);
        }

        public bool RootFolderHasDocumentSetContentType(string weburl, string listId)
        {
            return SharePointRESTData.RootFolderHasDocumentSetContentType(weburl, listId);
        }

        public bool FolderHasCustomFolderContentTypes(string weburl, string fullfolderurl, string listId, string itemId)
        {
            return SharePointRESTData.FolderHasCustomFolderContentTypes(weburl, LiteServerUtils.GetServerRelativeURLForLiteServer(weburl, fullfolderurl), listId, itemId);
        }

        public bool RootFolderHasCustomFolderContentTypes(string weburl, string listId)
        {
            return SharePointRESTData.RootFolderHasCustomFolderContentTypes(weburl, listId);
        }

        public List<string> GetClientSideSiteCollectionsToIgnore(Server server)
        {
            // Created before the try, so the catch returns whatever was added before the failure.
            List<string> results = new List<string>();
            try
            {
                // Reads SiteCollectionsToIgnore.xml from the local store location; a missing file
                // throws and ends in the warning with an empty list.
                using (var fs = new FileStream(Path.Combine(DMFUtilities.WindowsUtils.StoreLocation(), "SiteCollectionsToIgnore.xml"), FileMode.Open))
                {
                    // Keeps only sitecollection elements whose server attribute equals the
                    // server's original URL string exactly, so a different case or a trailing
                    // slash will not match.
                    foreach (var sc in XDocument.Load(fs)
                        .Descendants("sitecollection")
                        .Where(sc => sc.Attribute("server").Value == server.path.OriginalString))
                    {
                        // An element without a path attribute throws here, and the list collected
                        // so far is returned as is.
                        results.Add(sc.Attribute("path").Value);
                    }
                }
                return results;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning("Failed to retrieve client side site collections to ignore. " + ex.ToString());
                return results;
            }
        }

        public bool RenameItem(string webUrl, Guid listId, int itemId, bool isFolder, string itemNewFullUrl)
        {
            try
            {
                DMFUtilities.Trace.WriteInformation(string.Format("Attempting to rename an item webUrl:{0} listId:{1} ItemId:{2} newFullUrl:{3}", webUrl, listId, itemId, itemNewFullUrl));

                // Folders on servers at or below major version 15 are renamed by editing fields;
                // every other case goes through MoveTo.
                if (isFolder && LiteServerUtils.GetServerMajorVersion(webUrl) <= DMFUtilities.Constants.VERSION_15_MAJOR)
                {
                    // In normal circumstances, we would attempt to use the client side object model's MoveTo function for moving and renaming both files and folders.
                    // In certain situations (legacy user profile urls), the encoded chars (eg: %2c), will get decoded to normal chars and result in a broken rename.
                    // For this reason, we are renaming folders through SharePoint's file and folder object properties.
                    using (var clientContext = new miveRenClientContext(webUrl))
                    {
                        var itm = clientContext.Web.Lists.GetById(listId).GetItemById(itemId);
                        string newName = itemNewFullUrl.Substring(itemNewFullUrl.LastIndexOf('/') + 1);

                        // Both Title and FileLeafRef are set, so the displayed title and the
                        // stored name change together.
                        itm[DMFUtilities.Constants.Title] = newName;
                        itm[DMFUtilities.Constants.FileLeafRef] = newName;

                        itm.Update();
                        // The load is queued in the same batch as the update, so one ExecuteQuery
                        // sends both.
                        clientContext.Load(itm, i => i[DMFUtilities.Constants.FileLeafRef], i => i[DMFUtilities.Constants.Title]);
                        clientContext.ExecuteQuery();
                    }
                    return true;
                }

                // The new full URL is passed on unchanged as the move target.
                return MoveTo(webUrl, listId, itemId, isFolder, itemNewFullUrl);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(string.Format("An Exception occured attempting to move an item to \"{0}\" webUrl:{1} listId:{2} ItemId:{3} Exception Message:{4}", itemNewFullUrl, webUrl, listId, itemId, ex.Message));
                // Any failure, in the field rename or in MoveTo, is logged and reported as false.
                return false;
            }
        }

        private bool MoveTo(string webUrl, Guid listId, int itemId, bool isFolder, string moveToFullUrl)
        {
            try
            {
                DMFUtilities.Trace.WriteInformation(string.Format("Attempting to move an item to \"{0}\" webUrl:{1} listId:{2} ItemId:{3}", moveToFullUrl, webUrl, listId, itemId));

                // The context is opened on the web URL without its trailing slash.
                using (var clientContext = new miveRenClientContext(webUrl.TrimEnd(DMFUtilities.Constants.ForwardSlash)))
                {
                    var itm = clientContext.Web.Lists.GetById(listId).GetItemById(itemId);
                    //We are extracting the serverRelativeUrl directly from the url, without escaping or decoding chars
                    // (such as decoding %2c to commas) since this serverRelativeUrl is used again later as new url in MoveTo method.
                    string serverRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(moveToFullUrl);
                    // The build type is taken from the target URL, not from the web URL.
                    ServerBuildType serverType = DMFUtilities.ServerCollection.GetServerBuildType(moveToFullUrl);
                    // SharePoint Online and 2013 servers use the ResourcePath-based calls; older
                    // builds use the string overloads.
                    bool isServerType2013Online = serverType == ServerBuildType.SharePointOnline || serverType == ServerBuildType.SharePoint2013_Server;

                    //Do not encode characters in serverRelativeUrl.
                    if (isFolder)
                    {
                        // ResourcePath.FromDecodedUrl() is used here to convert this string path into a ResourcePath format.
                        if (isServerType2013Online)
                        { 
                            // FromDecodedUrl takes the path as given, so encoded sequences such as
                            // %2c are not decoded a second time.
                            itm.Folder.MoveToUsingPath(ResourcePath.FromDecodedUrl(serverRelativeUrl));
                        }
                        else
                        {
                            // Older builds get the raw server-relative string.
                            itm.Folder.MoveTo(serverRelativeUrl);
                        }

                        // Loading Exists puts a read into the batch after the queued move.
                        clientContext.Load(itm.Folder, f => f.Exists);
                    }
                    else
                    {
                        if (isServerType2013Online)
                        {
                            // MoveOperations.None sets no move flags, so no overwrite is
                            // requested.
                            itm.File.MoveToUsingPath(ResourcePath.FromDecodedUrl(serverRelativeUrl), MoveOperations.None);
                        }
                        else
                        {
                            itm.File.MoveTo(serverRelativeUrl, MoveOperations.None);
                        }

                        clientContext.Load(itm.File, f => f.Exists);
                    }
                    // All queued moves and loads go to the server in this one ExecuteQuery;
                    // success means it threw nothing.
                    clientContext.Load(itm, i => i.Id);
                    clientContext.ExecuteQuery();
                }
                // true is returned without reading the loaded Exists value.
                return true;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(string.Format("An Exception occured attempting to move an item to \"{0}\" webUrl:{1} listId:{2} ItemId:{3} Exception Message:{4}", moveToFullUrl, webUrl, listId, itemId, ex.Message));
                // A failed move is logged with target and source details and reported as false.
                return false;
            }
        }

        public string GetMatchedUrlFromRegexRule(IMatchedRule matchedRule)
        {
            // Delegates to the email-filing save-location search.
            return Search.EmailFilingSaveLocationSearch.GetMatchedUrlFromRegexRule(matchedRule);
        }
        public List<String> GetAuthCookies(Uri path)
        {
            // The bool result is dropped; the list is empty when no cookies apply.
            List<String> strCookies;
            TryGetAuthCookies(path, out strCookies);
            return strCookies;
        }

        internal static bool TryGetAuthCookies(Uri path, out List<string> cookies)
        {
            try
            {
                // Assigned first so the out value is never null, even when an early check returns
                // false.
                cookies = new List<string>();
                // Only SharePoint Online URLs with modern authentication turned on can have cached
                // cookies.
                if (false == SPOUtility.IsSharePointOnline(path.OriginalString)) return false;
                if (false == DMFUtilities.DMFSettings.Current.EnableModernAuthentication.Value) return false;

                // The cookie cache is keyed by the request URI.
                var cachedCookie = ServiceAuthenticator.CookieCache[path];
                if (cachedCookie != null)
                {
                    // Each cookie is turned into a string with ToString, one entry per cookie.
                    var cookieString = cachedCookie.Container.GetCookies(path);
                    foreach (var c in cookieString)
                    {
                        cookies.Add(c.ToString());
                    }
                }

                // true only when at least one cookie was found.
                return cookies.Any();
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"An Exception occured attempting to retrieve authentication cookies.\t Exception:{ex}");
                // The out list is reset after a failure, so a partly filled list is not returned.
                cookies = new List<string>();
                return false;
            }
        }

        public CopyMigrationInfo CreateSharePointOnlineCopyJob(string sourceWebUrl, List<string> sourceFileFullPaths, string destinationLibraryPath, bool isMoveMode, bool allowSchemaMismatch, bool allowSmallerVersionLimitOnDestination)
        {
            // Each source path is made into an encoded absolute URI before it goes into the job.
            string[] absolutePathArray = sourceFileFullPaths.Select(x => DMFUtilities.UrlUtility.CreateEncodedAbsoluteUri(x)).ToArray();

            // Name conflicts make the job fail, and version history is kept.
            CopyMigrationOptions copyMigrationOptions = new CopyMigrationOptions
            {
                IsMoveMode = isMoveMode,
                AllowSchemaMismatch = allowSchemaMismatch,
                AllowSmallerVersionLimitOnDestination = allowSmallerVersionLimitOnDestination,
                IgnoreVersionHistory = false,
                NameConflictBehavior = MigrationNameConflictBehavior.Fail,
            };

            IList<CopyMigrationInfo> copyMigrationInfoResult;
            
            using (var clientContext = new miveRenClientContext(sourceWebUrl, true))
            {
                // Only queues the request; nothing is sent until ExecuteQuery.
                copyMigrationInfoResult = clientContext.Site.CreateCopyJobs(
                    absolutePathArray,
                    DMFUtilities.UrlUtility.CreateEncodedAbsoluteUri(destinationLibraryPath),
                    copyMigrationOptions);

                // Logged before the query runs, so this line appears even when the request then
                // fails.
                DMFUtilities.Trace.WriteInformation("Trying to create copy job for destination " + destinationLibraryPath + " with options: "
                    + $"AllowSchemaMismatch: {copyMigrationOptions.AllowSchemaMismatch}, AllowSmallerVersionLimitOnDestination: {copyMigrationOptions.AllowSmallerVersionLimitOnDestination}, " +
                    $"IgnoreVersionHistory: {copyMigrationOptions.IgnoreVersionHistory}");

                // There is no catch here, so an exception reaches the caller, unlike the progress
                // method, which logs it and returns null.
                clientContext.ExecuteQuery();
            }

            // Several sources produce one job, so only the first result is returned; an empty or
            // null result gives null.
            if (copyMigrationInfoResult == null || !copyMigrationInfoResult.Any()) return null;
            return copyMigrationInfoResult[0];
        }

        public CopyJobProgress GetSharePointOnlineCopyJobProgress(CopyMigrationInfo copyMigrationInfo, string sourceWebUrl)
        {
            try
            {
                using (var clientContext = new miveRenClientContext(sourceWebUrl, true))
                {
                    // The ClientResult is filled only after ExecuteQuery.
                    ClientResult<CopyJobProgress> copyJobProgressResult = clientContext.Site.GetCopyJobProgress(copyMigrationInfo);

                    clientContext.ExecuteQuery();

                    // The null-conditional covers a missing result; failures return null from the
                    // catch.
                    return copyJobProgressResult?.Value;
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred while trying get copy job progress in SharePoint Online: {ex}");
                return null;
            }
        }

        public DateTime LocalTimeToUtc(Server server, string webUrl, DateTime localDateTime)
        {
            try
            {
                // Uses the server's time-zone offset for the web.
                var serverTimeZoneOffset = LiteServerUtils.GetTimeZoneOffset(webUrl);
                // Subtracts the offset and marks the result UTC: local 10:00 with offset +02:00
                // gives 08:00 UTC.
                return DateTime.SpecifyKind(localDateTime.Subtract(serverTimeZoneOffset), DateTimeKind.Utc);
            }
            catch(Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred while calling LocalTimeToUtc on web url: {webUrl} with local date time {localDateTime}: {ex}");
                // On failure the input is returned unchanged, with its original Kind.
                return localDateTime;
            }
        }

        public DateTime UtcToLocalTime(Server server, string webUrl, DateTime utcDateTime)
        {
            try
            {
                var serverTimeZoneOffset = LiteServerUtils.GetTimeZoneOffset(webUrl);
                // Adds the offset and marks the result Unspecified: 08:00 UTC with offset +02:00
                // gives 10:00.
                return DateTime.SpecifyKind(utcDateTime.Add(serverTimeZoneOffset), DateTimeKind.Unspecified);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred while calling UtcToLocalTime on web url: {webUrl} with UTC date time {utcDateTime}: {ex}");
                // On failure the UTC value is returned as it was.
                return utcDateTime;
            }
        }

        public bool IsFileTooLargeForPreview(string sitePath, string folderName, string fileName)
        {
            try
            {
                string relativeUrl = $"{sitePath.Trim('/')}/{folderName}/{fileName}";
                string webUri = GetWebUrlFromUrl(sitePath);
                string filePath = LiteServerUtils.GetServerRelativeURLForLiteServer(webUri, relativeUrl);

                using (var clientContext = new miveRenClientContext(webUri))
                {
                    var web = clientContext.Web;
                    // 365 servers use the path-based lookup; others get the URL-decoded string.
                    var file = ServiceUtils.Is365Server(webUri) ? web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(filePath)) : web.GetFileByServerRelativeUrl(HttpUtility.UrlDecode(filePath));
                    clientContext.Load(file, f => f.Length);
                    clientContext.ExecuteQuery();

                    long maximumPreviewFileSizeInBytes = DMFUtilities.DMFSettings.Current.MaximumPreviewFileSizeInBytes.Value;
                    // A file exactly at the limit counts as too large.
                    bool isFileTooLargeForPreview = file.Length >= maximumPreviewFileSizeInBytes;

                    DMFUtilities.Trace.WriteInformation($"Requested preview for file: {fileName}. File size in bytes: {file.Length}. Is file too large for preview: {isFileTooLargeForPreview}");
                    return isFileTooLargeForPreview;
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred while trying to check whether file: {fileName} is too large for preview: {ex}");
                // Any failure reports the file as too large, so no preview is attempted.
                return true;
            }
        }

        public List<TreeItemVM> GetItemsSharedWithMeFromAll365Servers(bool processOnlyFiles)
        {
            var sharedWithMeItems = new List<TreeItemVM>();
            // A single files node is shared by every server, so shared files from all tenants
            // collect under it.
            SharedFilesVM sharedWithMeFiles = new SharedFilesVM();

            // Servers whose Is365 is unset or false are left out, and so are OneDrive hosts.
            bool Is365SharePointServer(Server x)
            {
                if (x.Is365.HasValue)
                {
                    if (x.Is365.Value)
                    {
                        return !SPOUtility.IsOneDrive(x.path);
                    }
                }

                return false;
            }

            // The filter runs on a snapshot of the server list.
            foreach (var server in DMFUtilities.ServerCollection.Current.GetServers().Where(Is365SharePointServer).ToList())
            {
                try
                {
                    var oneDrivePath = GetOneDriveUrl(server);
                    var driveItems = RetrieveSharedWithMeItems(oneDrivePath);
                    // A failure on one server is logged, and the loop moves on to the next.
                    ProcessSharedItems(driveItems, sharedWithMeItems, sharedWithMeFiles, server, processOnlyFiles);
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError($"An Exception occured attempting to retrieve OneDrive items for server \"{server.path}\". \tException Message:{ex.Message}");
                }
            }
            // Empty when no 365 SharePoint server exists or every server failed.
            return sharedWithMeItems;
        }

        private static string GetOneDriveUrl(Server server)
        {
            var sharePointOnlineSubdomain = server.path.Host.Substring(0, server.path.Host.IndexOf('.'));
            var suffix = server.path.Host.Substring(server.path.Host.IndexOf('.'));
            return $@"{server.path.Scheme}://{sharePointOnlineSubdomain}-my{suffix}";
        }

        private IEnumerable<ServiceTypes.OneDrive.DriveItem> RetrieveSharedWithMeItems(string oneDrivePath)
        {
            // The setting is turned into the lowercase query-string values the endpoint expects.
            string showExternallySharedFiles = DMFUtilities.DMFSettings.Current.ShowExternallySharedFiles.Value ? "true" : "false";
            // The shared default user agent is switched to the non-SharePoint value only for this
            // request and set back afterwards.
            ServiceManager.DefaultUserAgent = ServiceConstants.DefaultNonSharePointUserAgent;
            var driveItemsJson = RequestHelper.GetJsonRequestData<ServiceTypes.OneDrive.DriveItems>(
                $@"{oneDrivePath}/_api/v2.0/me/drive/sharedWithMe?allowExternal={showExternallySharedFiles}", oneDrivePath);
            ServiceManager.DefaultUserAgent = ServiceConstants.DefaultUserAgent;
            // Returns the deserialized value collection of drive items.
            return driveItemsJson.value;
        }

        private static void ProcessSharedItems(IEnumerable<ServiceTypes.OneDrive.DriveItem> driveItems,
            List<TreeItemVM> sharedWithMeItems, SharedFilesVM sharedWithMeFiles, Server server, bool processOnlyFiles)
        {
            // The files node is added only once, though this method runs once per server.
            if (!sharedWithMeItems.Any(x => x is SharedFilesVM))
            {
                sharedWithMeItems.Add(sharedWithMeFiles);
            }

            foreach (var remoteShared in driveItems)
            {
                // Null entries are skipped without logging.
                if (remoteShared != null)
                {
                    // Entries without remoteItem or sharepointIds are logged and skipped.
                    if (remoteShared.remoteItem == null || remoteShared.remoteItem.sharepointIds == null)
                    {
                        DMFUtilities.Trace.WriteError(
                            $"Deserialized shared item: {remoteShared.name} does not contain enough information to be displayed.");
                        continue;
                    }

                    // An entry with a file facet and a non-empty MIME type is a file; anything
                    // else is treated as a folder.
                    if (remoteShared.file != null && !string.IsNullOrEmpty(remoteShared.file.mimeType)
                    ) // Create file
                    {
                        CreateAndAddSharedListItem(server, remoteShared, sharedWithMeFiles);
                    }
                    else if (!processOnlyFiles)  // Create folder
                    {
                        // Folders are skipped when only files were asked for.
                        CreateAndAddFolder(sharedWithMeItems, remoteShared);
                    }
                }
            }
        }
    }
}
