/*
 * Forwards taxonomy, link, folder and checkout requests from the local service to a SharePoint
 * web, and clears or saves the local caches. Most remote methods trim a trailing slash from
 * webUrl, build an endpoint URL, call RequestHelper with a fresh request Guid that also tags their
 * log lines, and on an exception log it and return null, an empty collection, an empty string or
 * false instead of throwing. The cache methods share static semaphores: ClearCachesAsync,
 * ClearServersAndStoreCacheAsync and PersistCachesAsync all wait on s_cacheSemaphore, so they
 * never overlap, while clearing favorites uses its own semaphore plus a file lock. The
 * two-argument DiscardCheckout chains a checkout check, an undo call and a second check.
 */
using TaxonomyTerm = RallaVik.DMF.ServiceTypes.Rest.TaxonomyTerm;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Management;
using System.Net;
using System.Reflection;
using System.ServiceModel;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Threading;
using System.Xml.Linq;
using log4net;
using RallaVik.DMF.Cache;
using RallaVik.DMF.LocalService.Jobs;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using Newtonsoft.Json;
using Owin;
using ContentType = RallaVik.DMF.ServiceTypes.Rest.ContentType;
using File = System.IO.File;
using Path = System.IO.Path;

namespace RallaVik.DMF.LocalService.Service
{
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices,
        IRegistryServicesNoCallBack
    {
        /// <summary>
        /// Posts the term set, store, anchor and language to GetTermSetWAnchorTerm and picks the
        /// returned term whose Id equals anchorId. It returns null when the response, its d or its
        /// Content is null, when no term matches, or when the call throws.
        /// </summary>
        public TaxonomyTerm GetTermSetAnchorInfo(string webUrl, Guid termSetId, Guid sspId, Guid anchorId, int lcid)
        {
            // Only used to tag the request and the error log line, so both can be matched in the
            // trace.
            var requestId = Guid.NewGuid();

            try
            {
                webUrl = webUrl.TrimEnd('/');
                var url = $"{webUrl}/_vti_bin/taxonomyinternalservice.json/GetTermSetWAnchorTerm";

                var queryInfo = new TaxonomyTermSetAnchorQueryInfo
                {
                    termSetId = termSetId,
                    sspId = sspId,
                    lcid = lcid,
                    anchorId = anchorId
                };

                var results =
                    RequestHelper
                        .GetJsonPostRequestData<RootObject<TaxonomyTerms>>(url, webUrl, queryInfo.ToString(),
                            false, requestId);

                // Id is nullable; terms without an Id are skipped rather than compared, and
                // FirstOrDefault gives null when nothing matches.
                return results?.d?.Content?.FirstOrDefault(t => t.Id is { } && t.Id.Value == anchorId);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(
                    $"webUrl:{webUrl} termSetId:{termSetId} sspId:{sspId} anchorId:{anchorId} lcid:{lcid} RequestId:{requestId} Exception:{ex}");
                return null;
            }
        }

        /// <summary>
        /// Returns the Content list from GetChildTermsInTermSetWithPaging for the given term set.
        /// Callers never get null: a missing response part or any exception yields an empty list.
        /// </summary>
        public IList<TaxonomyTerm> GetChildTermsInTermSet(string webUrl, Guid termSetId, Guid sspId, int lcid)
        {
            var guid = Guid.NewGuid();

            try
            {
                webUrl = webUrl.TrimEnd('/');
                var url = $"{webUrl}/_vti_bin/taxonomyinternalservice.json/GetChildTermsInTermSetWithPaging";

                var infoQuery = new TaxonomyTermSetChildrenQueryInfo
                {
                    guid = termSetId,
                    sspId = sspId,
                    lcid = lcid
                }
                    .ToString();

                // The null-conditional chain plus ?? turns a null response, d or Content into an
                // empty list instead of a null return.
                var results =
                    RequestHelper
                        .GetJsonPostRequestData<RootObject<TaxonomyTerms>>(url, webUrl, infoQuery, false,
                            guid)?.d?.Content ??
                    new List<TaxonomyTerm>();

                return results;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(
                    $"webUrl:{webUrl} termSetId:{termSetId} sspId:{sspId} lcid:{lcid} RequestId:{guid} Exception:{ex}");
                return new List<TaxonomyTerm>();
            }
        }

        /// <summary>
        /// Fetches the children of currentTermId inside termSetId from
        /// GetChildTermsInTermWithPaging. Like GetChildTermsInTermSet, it falls back to an empty
        /// list on a null response part or on any exception.
        /// </summary>
        public IList<TaxonomyTerm> GetTaxonomyChildTerms(string webUrl, Guid termSetId, Guid sspId, Guid currentTermId,
            bool isKeyword, int lcid)
        {
            var guid = Guid.NewGuid();

            try
            {
                webUrl = webUrl.TrimEnd('/');

                // Logged before the request with the same RequestId as the catch block, so a
                // failure can be traced back to this attempt.
                DMFUtilities.Trace.WriteInformation(
                    string.Format(
                        "Attempting to retrieve Taxonomy Suggestions for TermSetId {0} at web {1}. RequestId:{2}",
                        termSetId, webUrl, guid));

                var query = new TaxonomyTermChildrenQueryInfo
                {
                    guid = currentTermId,
                    termsetId = termSetId,
                    sspId = sspId,
                    lcid = lcid
                };

                var result =
                    RequestHelper
                        .GetJsonPostRequestData<RootObject<TaxonomyTerms>>(
                            webUrl + "/_vti_bin/taxonomyinternalservice.json/GetChildTermsInTermWithPaging",
                            webUrl, query.ToString(), false, guid)?.d?.Content ??
                    new List<TaxonomyTerm>();

                return result;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(
                    $"Exception occured attempting to retrieve Taxonomy Suggestions for TermSetId {termSetId} at web {webUrl}. RequestId:{guid}\n{ex}");

                return new List<TaxonomyTerm>();
            }
        }

        /// <summary>
        /// Posts a new label under parentId, passing parentType through unchanged, and returns the
        /// created term from the response Content. The result can be null even without an
        /// exception, when the service returns no content.
        /// </summary>
        public TaxonomyTerm CreateTaxonomyItem(string webUrl, Guid sspId, Guid termSetId, Guid parentId, int parentType,
            string label, int lcid)
        {
            var guid = Guid.NewGuid();

            try
            {
                webUrl = webUrl.TrimEnd('/');

                var url = $"{webUrl}/_vti_bin/taxonomyinternalservice.json/CreateTaxonomyItem";

                var queryInfo = new TaxonomyCreateItemQueryInfo
                {
                    sspId = sspId,
                    termsetId = termSetId,
                    parentId = parentId,
                    newName = label,
                    lcid = lcid,
                    parentType = parentType
                }.ToString();

                var result = RequestHelper.GetJsonPostRequestData<RootObject<NewTaxonomyItemResult>>(url, webUrl,
                    queryInfo, false, guid);

                var taxonomyTerm = result?.d?.Content;

                // The two checks are independent. A response with both content and an Error string
                // still returns the term, after a warning, and an empty response returns null
                // after an error.
                if (taxonomyTerm is null)
                {
                    DMFUtilities.Trace.WriteError(string.Format(
                        "Invalid response sspId:{0} termSetId:{1} webUrl:{2} label:{3} lcid:{4}. RequestId:{5}",
                        sspId, termSetId, webUrl, label, lcid, guid));
                }

                if (!string.IsNullOrEmpty(result?.d?.Error))
                {
                    DMFUtilities.Trace.WriteWarning(string.Format(
                        "Invalid response sspId:{0} termSetId:{1} webUrl:{2} label:{3} lcid:{4}. RequestId:{5}",
                        sspId, termSetId, webUrl, label, lcid, guid));
                }

                return taxonomyTerm;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(string.Format(
                    "Exception occured attempting to create Taxonomy Term sspId:{0} termSetId:{1} webUrl:{2} label:{3} lcid:{4}. RequestId:{5}\n{6}",
                    sspId, termSetId, webUrl, label, lcid, guid, ex));
                // Logs the exception object on its own as well as inside the formatted message.
                DMFUtilities.Trace.WriteError(ex);
                return null;
            }
        }

        /// <summary>
        /// Resolves the target of a link item in one of two ways. For shortcut files
        /// (isUrlLinkType) it downloads the file and reads its "URL=" line. Otherwise it reads the
        /// URL field of the list item through REST. On an empty file, no matching line or any
        /// exception it returns an empty string.
        /// </summary>
        public string GetLinkItemShortcutUrl(string webUrl, Guid listId, int itemId, bool isUrlLinkType)
        {
            try
            {
                webUrl = webUrl.TrimEnd('/');

                if (isUrlLinkType)
                {
                    var content = GetListItemFileContent(webUrl, listId, itemId);

                    // Content is in IniFile format. e.g [InternetShortcut] URL=<link target>
                    // Parse the content to extract the URL value

                    if (string.IsNullOrWhiteSpace(content))
                    {
                        return string.Empty;
                    }

                    // Splitting on both Environment.NewLine and "\n" handles CRLF and LF files,
                    // and RemoveEmptyEntries drops blank lines before the scan.
                    var lines = content.Split(new[] { Environment.NewLine, "\n" }, StringSplitOptions.RemoveEmptyEntries);

                    foreach (var line in lines)
                    {
                        if (line.StartsWith("URL=", StringComparison.OrdinalIgnoreCase) && line.Length > 4)
                        {
                            return line.Substring(4);
                        }
                    }

                    return string.Empty;
                }

                // If the response object itself is null, reading .Url throws, and the catch below
                // turns that into an empty string; a null Url alone becomes empty through ??.
                return RequestHelper.GetJsonRequestData<UrlProperty>(
                    $"{webUrl}/_api/web/lists(guid'{listId}')/items({itemId})/URL", webUrl, false, Guid.NewGuid()).Url ?? string.Empty;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(string.Format(
                    "An Exception occured attempting to retrieve Shortcut URL for itemId:{0} at List:{1} at Web:{2} Exception:{3}",
                    itemId, listId, webUrl, ex));

                return string.Empty;
            }
        }

        /// <summary>
        /// Downloads the raw file body of a list item as a string. It has no try block, so web
        /// errors propagate to the caller, which is GetLinkItemShortcutUrl.
        /// </summary>
        private string GetListItemFileContent(string webUrl, Guid listId, int itemId)
        {
            var request = (mvWebRequest)mvWebRequest.Create(
                $"{webUrl}/_api/web/lists(guid'{listId}')/items({itemId})/File/$value?binaryStringResponseBody=true");

            // Adds the gzip header only when it is missing, so a header already set on the request
            // is not duplicated.
            if (!request.Headers.ContainsKey("Accept-Encoding"))
                request.Headers.Add("Accept-Encoding", "gzip");

            // The using block disposes the response, and with it the connection, once the body
            // string has been read.
            using (var response = (HttpWebResponse)request.GetResponse())
            {
                return RequestHelper.GetResponseString(response, Guid.NewGuid());
            }
        }

        /// <summary>
        /// Uses the same helper as CreateNewFolderOrDocSet, but with an empty content type id and
        /// Guid.Empty for the list.
        /// </summary>
        public int CreateNewFolder(string webUrl, string serverRelativeUrl)
        {
            return LiteServerUtils.AddFolderOrDocSet(webUrl, serverRelativeUrl, string.Empty, Guid.Empty);
        }

        public int CreateNewFolderOrDocSet(string webUrl, string serverRelativeUrl, string contentTypeId, Guid listId)
        {
            return LiteServerUtils.AddFolderOrDocSet(webUrl, serverRelativeUrl, contentTypeId, listId);
        }

        public bool FolderExists(string webUrl, string url)
        {
            return LiteServerUtils.FolderExists(webUrl, url);
        }

        public IList<string> GetFileVersionLabels(string webUrl, string url)
        {
            return LiteServerUtils.GetFileVersionLabels(webUrl, url);
        }

        /// <summary>
        /// Checks, in a single RenderListData POST, which of the given names exist as subfolders
        /// under rootFolderUrl. Each requested name maps to true when any returned row's
        /// FileLeafRef equals it, ignoring case. A null or empty name list returns an empty
        /// dictionary without a request.
        /// </summary>
        public IDictionary<string, bool> FoldersAlreadyExist(string webUrl, string rootFolderUrl,
            IList<string> folderNames)
        {
            var guid = Guid.NewGuid();
            var rslt = new Dictionary<string, bool>();

            try
            {
                if (folderNames is not { } || !folderNames.Any())
                {
                    return rslt;
                }

                webUrl = webUrl.TrimEnd('/');

                // The server-relative form is used twice: as the root folder query parameter and
                // inside the filtered view XML.
                var serverRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(rootFolderUrl);

                var queryString = SharePointRESTData.GetRenderListDataEndpoint
                    (webUrl, serverRelativeUrl, ViewQueryHelper.EnsureRootFolderQueryStringParameter(string.Empty, serverRelativeUrl));

                var viewQueryRequestBody = ViewQueryHelper.GetViewXmlForSubFoldersFiltered(serverRelativeUrl, folderNames);

                var results = RequestHelper.GetJsonPostRequestData<RenderListDataResults>(queryString, webUrl, RenderListDataPostBody.AsString(viewQueryRequestBody), false, guid);

                var listItems = results?.ListData?.Row ?? new List<ListItem>();

                foreach (var folderName in folderNames)
                {
                    var folderExists = listItems.Any(i => folderName.Equals(i.GetStringPropertyValue("FileLeafRef"), StringComparison.OrdinalIgnoreCase));
                    // The dictionary uses the default case-sensitive comparer. A name listed twice
                    // makes Add throw, and the catch then returns only the entries added so far;
                    // "Docs" and "docs" count as separate keys.
                    rslt.Add(folderName, folderExists);
                }

                return rslt;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(string.Format("WebUrl:{0} RootFolderUrl:{1} RequestId:{2} Exception:{3}",
                    webUrl, rootFolderUrl, guid, ex));
                return rslt;
            }
        }

        /// <summary>
        /// Drops the "SyncedFavorites" entry from the in-memory cache and deletes the synced
        /// favorites XML file. Exceptions are logged, not rethrown.
        /// </summary>
        public async Task ClearSyncedFavoritesCacheAsync()
        {
            try
            {
                await s_favouritesCacheSemaphore.WaitAsync();

                // Task.Run keeps the file deletion off the calling thread while the semaphore is
                // held.
                await Task.Run(() =>
                {
                    LocalServiceCache.Default.Remove("SyncedFavorites");

                    // Holding s_favouritesFileLock keeps the deletion from running while other
                    // code holding the same lock is using the file.
                    lock (s_favouritesFileLock)
                    {
                        if (File.Exists(LocalServiceTray.SyncedFavoritesXmlFilePath))
                        {
                            File.Delete(LocalServiceTray.SyncedFavoritesXmlFilePath);
                        }
                    }
                });
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred while trying to clear synced favorites cache: {ex}");
            }
            finally
            {
                s_favouritesCacheSemaphore.Release();
            }
        }

        /// <summary>
        /// Fully resets cached state under s_cacheSemaphore: it invalidates the in-memory cache,
        /// clears the forms authentication cache, deletes licence files and TreeCache.xml, and then
        /// reloads store data. The reload runs last and still inside the semaphore, so it starts
        /// from emptied caches and no persist or other clear can run in between.
        /// </summary>
        public async Task ClearCachesAsync()
        {
            try
            {
                await s_cacheSemaphore.WaitAsync();

                await Task.Run(async () =>
                {
                    LocalServiceCache.Default.Invalidate();

                    FormsAuthentication.ClearCache();

                    foreach (var file in Directory.GetFiles(DMFUtilities.WindowsUtils.LicenceLocation(),
                                 "FARMLICENCE_*"))
                    {
                        // Each licence file is deleted on its own, so one file that cannot be
                        // deleted logs a warning and does not stop the rest or the reload.
                        try
                        {
                            File.Delete(file);
                        }
                        catch (Exception ex)
                        {
                            DMFUtilities.Trace.WriteWarning($"Could not delete license file {file}. {ex}");
                        }
                    }

                    //delete tree cache since we are reloading all servers and tore data.
                    var destinationCacheFilePath = Path.Combine(DMFUtilities.WindowsUtils.CacheLocation(), "TreeCache.xml");
                    if (File.Exists(destinationCacheFilePath))
                    {
                        File.Delete(destinationCacheFilePath);
                    }

                    await LocalServiceApplication.Current.TrayApp.LoadStoreDataAsync();
                });
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
            finally
            {
                s_cacheSemaphore.Release();
            }
        }

        /// <summary>
        /// Same steps as ClearCachesAsync, except that TreeCache.xml is kept and the reload covers
        /// servers as well as store data.
        /// </summary>
        public async Task ClearServersAndStoreCacheAsync()
        {
            try
            {
                await s_cacheSemaphore.WaitAsync();

                await Task.Run(async () =>
                {
                    LocalServiceCache.Default.Invalidate();

                    FormsAuthentication.ClearCache();

                    foreach (var file in Directory.GetFiles(DMFUtilities.WindowsUtils.LicenceLocation(),
                                 "FARMLICENCE_*"))
                    {
                        try
                        {
                            File.Delete(file);
                        }
                        catch (Exception ex)
                        {
                            DMFUtilities.Trace.WriteWarning("Could not delete license file " + file + ". " + ex);
                        }
                    }

                    await LocalServiceApplication.Current.TrayApp.LoadServersAndStoreDataAsync();
                });
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
            finally
            {
                s_cacheSemaphore.Release();
            }
        }

        /// <summary>
        /// Writes the in-memory tree, favorites, recents, QAT and last search to disk, then saves
        /// the settings. It runs under s_cacheSemaphore, so it cannot overlap a clear that deletes
        /// TreeCache.xml. The steps run in sequence, so an exception in one skips all later steps
        /// and is only logged.
        /// </summary>
        public async Task PersistCachesAsync()
        {
            try
            {
                await s_cacheSemaphore.WaitAsync();

                await Task.Run(() =>
                {
                    LocalServiceTray.SaveTreeFromMemoryCacheToFile();

                    PersistCachedFavoritesToFile();

                    PersistRecents();

                    PersistQAT();

                    PersistLastSearch();

                    DMFUtilities.DMFSettings.Current.Update();
                });
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
            finally
            {
                s_cacheSemaphore.Release();
            }
        }

        /// <summary>
        /// Loads the job type by reflection and registers it with its cron expression, returning
        /// the id from RecurringJobManager. GetType is called with throwOnError true, and the type
        /// needs a public parameterless constructor. A type that does not implement IRecurringJob
        /// fails the cast. None of these errors are caught here.
        /// </summary>
        public string AddRecurringJob(RecurringJobInfo jobInfo)
        {
            var assembly = Assembly.LoadFrom(jobInfo.AssemblyLocation);
            var job = (RallaVik.DMF.Extensibility.Jobs.IRecurringJob)Activator.CreateInstance(assembly.GetType(jobInfo.TypeFullName, true));

            return RecurringJobManager.AddOrUpdate(job, jobInfo.CronScheduleExpression);
        }

        public void RemoveRecurringJob(string jobId)
        {
            RecurringJobManager.RemoveIfExists(jobId);
        }

        /// <summary>
        /// Reads only CheckOutType for the file, and any value other than 2 counts as checked out.
        /// Any failure, including a null response, returns false, so callers treat an unreadable
        /// file as not checked out.
        /// </summary>
        private bool IsFileCheckedOut(string webUrl, string serverRelativeFileUrl, Guid requestId)
        {
            try
            {
                var file = RequestHelper.GetJsonRequestData<RallaVik.DMF.ServiceTypes.Rest.File>((SharePointRESTData.GetFilePropertyByServerRelativeUrl(webUrl, serverRelativeFileUrl, string.Empty)) + "&$select=CheckOutType", webUrl, false, requestId);

                DMFUtilities.Trace.WriteInformation(string.Format("RequestId:{0} CheckOutType:{1}", requestId, file.CheckOutType));

                return file.CheckOutType != 2;
            }
            catch (WebException ex)
            {
                DMFUtilities.Trace.WriteWarning(string.Format("WebException RequestId:{0} WebUrl:{1} serverRelativeFileUrl:{2} Exception:{3}", requestId, webUrl, serverRelativeFileUrl, ex));
                return false;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                DMFUtilities.Trace.WriteError(string.Format("DiscardCheckout error RequestId:{0} WebUrl:{1} serverRelativeFileUrl:{2} Exception:{3}", requestId, webUrl, serverRelativeFileUrl, ex));
                return false;
            }
        }

        /// <summary>
        /// Posts UndoCheckout() with an empty body and reads the reply as a property bag. If
        /// "odata.null" is present, success requires its value to parse as true. Otherwise, if
        /// "UndoCheckOut" is present, success requires it to be empty. Any other reply counts as
        /// success. Web errors log a warning and other errors log an error, and both return false.
        /// </summary>
        public bool DiscardCheckout(string webUrl, string serverRelativeFileUrl, Guid requestId)
        {
            try
            {
                var result = RequestHelper
                    .GetJsonPostRequestData<ItemProperties>(
                        SharePointRESTData.GetFilePropertyByServerRelativeUrl(webUrl, serverRelativeFileUrl,
                            "UndoCheckout()"), webUrl, string.Empty, false, requestId);

                if (result.ContainsKey("odata.null"))
                    return bool.TryParse(result["odata.null"]?.ToString(), out var isNull) && isNull;

                if (result.ContainsKey("UndoCheckOut"))
                    return string.IsNullOrWhiteSpace(result["UndoCheckOut"]?.ToString());

                return true;
            }
            catch (WebException ex)
            {
                DMFUtilities.Trace.WriteWarning(string.Format(
                    "WebException RequestId:{0} WebUrl:{1} serverRelativeFileUrl:{2} Exception:{3}", requestId, webUrl,
                    serverRelativeFileUrl, ex));
                return false;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                DMFUtilities.Trace.WriteError(string.Format(
                    "DiscardCheckout error RequestId:{0} WebUrl:{1} serverRelativeFileUrl:{2} Exception:{3}", requestId,
                    webUrl, serverRelativeFileUrl, ex));
                return false;
            }
        }

        /// <summary>
        /// Returns true at the first point the file is known not to be checked out. With no
        /// checkout it returns at once; an undo reported as successful also returns true; otherwise
        /// a second check decides. Since IsFileCheckedOut returns false on errors, a file whose
        /// state cannot be read also counts as success.
        /// </summary>
        public bool DiscardCheckout(string webUrl, string fileUrl)
        {
            var requestId = Guid.NewGuid();

            DMFUtilities.Trace.WriteInformation(string.Format("RequestId:{0} WebUrl:{1} FileUrl:{2}", requestId, webUrl,
                fileUrl));

            var serverRelativeFileUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(fileUrl);

            if (!IsFileCheckedOut(webUrl, serverRelativeFileUrl, requestId))
            {
                return true;
            }

            if (DiscardCheckout(webUrl, serverRelativeFileUrl, requestId))
            {
                return true;
            }

            return !IsFileCheckedOut(webUrl, serverRelativeFileUrl, requestId);
        }

        /// <summary>
        /// These handlers only forward the item to the matching delete method.
        /// </summary>
        private void OnDeleteRecentFile(RecentFileItem item)
        {
            DeleteRecentFile(item);
        }

        private void OnDeleteRecentSearch(SearchVM item)
        {
            DeleteRecentSearch(item);
        }

        /// <summary>
        /// True only when Is365 has a value and it is true, and SPOUtility does not classify the
        /// server path as OneDrive; a null Is365 gives false.
        /// </summary>
        internal static bool IsSharePointOnlineServer(Server x) =>
            x.Is365 is { } && x.Is365.Value && !SPOUtility.IsOneDrive(x.path);
    }
}
