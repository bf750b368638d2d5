/*
 * Provides lightweight SharePoint helpers that check whether a file or folder exists, update list
 * item fields, and list the libraries and subwebs under a web as artifacts. Existence checks use
 * either the REST Exists property or an item Id lookup, depending on the server build type. The
 * REST route runs GetWebs and GetLibraries side by side, each capped by GetMaxRestTop. The search
 * route builds one query, reads webs straight from the result rows, and passes list ids to
 * BatchGetLists. Most failures are logged and become -1, false or an empty list, but "too many"
 * WebTimeOutFaults are rethrown to the caller.
 */
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.DataContracts;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.Rest.Search;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Utilities;
using RallaVik.SharePoint.WebServices.DMF;
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.Threading.Tasks;

namespace RallaVik.DMF.LocalService.Utilities
{
    public partial class LiteServerUtils
    {
        /// <summary>
        /// Validate and Update specified Item Properties for the specified Item
        /// </summary>
        /// <param name="webUrl"></param>
        /// <param name="serverRelativeUrl"></param>
        /// <param name="fieldUpdates"></param>
        /// <returns></returns>
        static int ValidateUpdateListItem(string webUrl, string serverRelativeUrl, bool isFolder, ValidateUpdateListItemFields fieldUpdates, Guid requestId)
        {
            // Posts the serialized field updates to the item behind the file or folder, and
            // returns the item id from the first result, or -1 when there is none.
            try
            {
                const string action = "ListItemAllFields/ValidateUpdateListItem()";

                // The folder and file endpoints differ, so isFolder must match the target or the
                // call fails and is caught below as -1.
                var url = isFolder ? SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, serverRelativeUrl, action)
                                    : SharePointRESTData.GetFilePropertyByServerRelativeUrl(webUrl, serverRelativeUrl, action);
                
                var fieldUpdateResult = RequestHelper.GetJsonPostRequestData<ValidateUpdateListItemResults>(url, webUrl, fieldUpdates.ToString(), false, requestId);

                // Only the first result decides the returned id, even when several field results
                // come back.
                var result = fieldUpdateResult?.results?.FirstOrDefault();
                // A null response, a null results collection or an empty one all end up here and
                // give -1.
                if (result == null)
                {
                    DMFUtilities.Trace.WriteWarning($"Update result did not return a type of ValidateUpdateListItemField for WebUrl:{webUrl} ServerRelativeUrl:{serverRelativeUrl} RequestId:{requestId}");
                    return -1;
                }
                //check for errors
                foreach (var item in fieldUpdateResult?.results)
                {
                    // Field-level errors are only logged, so a partly failed update still returns
                    // the item id when the first result has one.
                    if (item != null && (item.HasException || !string.IsNullOrEmpty(item.ErrorMessage)))
                    {
                        DMFUtilities.Trace.WriteWarning($"ValidateUpdateListItem FieldName:{item.FieldName} FieldValue:{item.FieldValue} Error:{item.ErrorMessage} RequestId:{requestId}");
                    }
                }
                //item was added/updateded
                return (result.ItemId.HasValue && result.ItemId.Value > 0) ? result.ItemId.Value : -1;
            }
            catch (Exception e)
            {
                // Any exception, from the request or the parsing, is logged and turned into -1.
                // The message mentions content type whatever the update was.
                DMFUtilities.Trace.WriteWarning($"An error occured updating folder content type. RequestId:{requestId} Message:{e.Message}");
                return -1;
            }
        }

        /// <summary>
        /// Check if the folder with the specified URL exists
        /// </summary>
        /// <param name="webUrl"></param>
        /// <param name="url"></param>
        /// <returns></returns>
        internal static bool FolderExists(string webUrl, string url)
        {
            return FileOrFolderExists(webUrl, url, true);
        }

        /// <summary>
        /// Check if the file with the specified URL to the file exists
        /// </summary>
        /// <param name="webUrl"></param>
        /// <param name="url"></param>
        /// <returns></returns>
        internal static bool FileExists(string webUrl, string url)
        {
            return FileOrFolderExists(webUrl, url, false);
        }

        /// <summary>
        /// Each call gets a fresh requestId so that its trace lines can be matched with the REST
        /// calls it makes.
        /// </summary>
        internal static bool FileOrFolderExists(string webUrl, string url, bool isFolder)
        {
            var requestId = Guid.NewGuid();
            try
            {
                DMFUtilities.Trace.WriteInformation($"Checking if File or Folder exists at Url:{url} RequestId:{requestId}");

                // The REST endpoints take a server relative path, so the absolute url is reduced
                // before the endpoints are built.
                var serverRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(url);
                var serverBuildType = DMFUtilities.ServerCollection.GetServerBuildType(webUrl);
                // Only these three build types ask for the Exists property directly. Every other
                // type, Unknown included, falls through to the item Id lookup below.
                if (serverBuildType == ServerBuildType.Classic || serverBuildType == ServerBuildType.BigSingle || serverBuildType == ServerBuildType.OXWorks)
                {
                    //Call Exists from REST API
                    var result = RequestHelper.GetJsonRequestData<ExistsResponse>(isFolder ? SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, serverRelativeUrl, "Exists") : SharePointRESTData.GetFilePropertyByServerRelativeUrl(webUrl, serverRelativeUrl, "Exists"), webUrl, false, requestId);
                    // A null response would throw here, and the catch below would turn that into
                    // false.
                    return result.Exists;
                }

                // An Unknown build type only adds a warning and still uses the Id lookup.
                if (serverBuildType == ServerBuildType.Unknown)
                {
                    DMFUtilities.Trace.WriteWarning($"No Server BuildType specified RequestId:{requestId}");
                }

                //Do a get item request if it exists.
                var item = RequestHelper.GetJsonRequestData<ListItemRootObject>(isFolder ? SharePointRESTData.GetFolderListItemWithQueryStringParameter(webUrl, serverRelativeUrl, $"&$select=Id") : SharePointRESTData.GetFileListItemWithQueryStringParameter(webUrl, serverRelativeUrl, $"&$select=Id"), webUrl, false, requestId);

                // Only a positive Id counts as existing. A null item or a missing Id becomes -1,
                // which gives false.
                return (item?.Id ?? -1) > 0;
            }
            catch (Exception ex)
            {
                // Every exception is read as "not found" and logged at information level rather
                // than as an error.
                DMFUtilities.Trace.WriteInformation($"An error occurred checking if the File or Folder exists at Url:{url} Item may not exist RequestId:{requestId} {ex.Message}");
                return false;
            }
        }



        /// <summary>
        /// Internal method to retreive subwebs and libraries
        /// </summary>
        /// <param name="web"></param>
        /// <returns></returns>
        internal static System.Collections.Generic.List<miveRenArtifact> GetWebChildren(string webUrl, Guid siteId, bool ignoreNodesToTrigger, bool getWebs, bool getLists)
        {
            //Run tasks simultaneously
            var tasks = new List<Task>();
            // Starts as an empty list, so the result is still valid when getWebs is false. The
            // task lambda replaces this captured variable.
            List<miveRenArtifact> webs = new List<miveRenArtifact>();
            if (getWebs)
            {
                // Tasks are created cold and then started. If GetWebs throws its too-many fault,
                // Task.WaitAll rethrows it wrapped in an AggregateException.
                var getWebsTask = new Task(() => { webs = GetWebs(webUrl, siteId, ignoreNodesToTrigger); });
                tasks.Add(getWebsTask);
                getWebsTask.Start();
            }

            var libs = new List<miveRenArtifact>();
            if (getLists)
            {
                var getListsTask = new Task(() => { libs = GetLibraries(webUrl, siteId, ignoreNodesToTrigger); });
                tasks.Add(getListsTask);
                getListsTask.Start();
            }

            //Wait for Tasks
            if (tasks.Any())
            {
                // The join is needed before reading webs and libs, because the lambdas assign them
                // on other threads.
                Task.WaitAll(tasks.ToArray());
            }
            // Libraries come before webs in the combined list.
            var list = new List<miveRenArtifact>();
            list.AddRange(libs);
            list.AddRange(webs);
            return list;
        }

        /// <summary>
        /// Returns a list of <see cref="miveRenList"/> to the caller for the specified Site
        /// </summary>
        /// <param name="webUrl"></param>
        /// <param name="siteId"></param>
        /// <returns></returns>
        public static System.Collections.Generic.List<miveRenArtifact> GetLibraries(string webUrl, Guid siteId, bool ignoreNodesToTrigger)
        {
            var artifacts = new List<miveRenArtifact>();
            var requestId = Guid.NewGuid();
            // Computed outside the try so that the fault handler can report the limit.
            var maxRestTop = GetMaxRestTop(ignoreNodesToTrigger);
            try
            {
                // Trailing slashes are removed before the url is used as a REST base.
                webUrl = webUrl.TrimEnd(new char[] { '/' });

                #region fetch libraries

                const int docLibraryBaseTemplate = 100;
                var checkForTypes = new List<int> { docLibraryBaseTemplate };

                // Builds the OData filter from the server's configured templates. The flag is true
                // only when the document library template is among them.
                var listFilter = GetListsBaseTemplateSearchFilter(webUrl, checkForTypes);
                var baseTemplateFilter = listFilter.searchFilter;
                var hiddenDocLibExcluded = listFilter.searchFilterHasTypeAndExludesHiden;

                var lists = RequestHelper.GetJsonRequestData<ServiceTypes.Rest.Lists>($"{SharePointRESTData.GetListsEndPoint(webUrl)}&$filter={baseTemplateFilter}" + "&$top=" + maxRestTop, webUrl, false, requestId);
                // maxRestTop is the allowed count plus one, so a full page or a next link means
                // the limit was passed. For example, NodestoBlock 200 gives a top of 201, and 201
                // returned lists raise the fault.
                if (!string.IsNullOrWhiteSpace(lists.__next) || lists.results.Count >= maxRestTop)
                {
                    throw new FaultException<WebTimeOutFault>(new WebTimeOutFault(string.Empty, string.Empty));
                }

                //Lists of other base templates are taken as they are
                var _lists = lists.results.Where(l => l.BaseTemplate != docLibraryBaseTemplate).ToList();
                // Lists with other templates are added as they are, hidden ones included.
                artifacts.AddRange(SharePointRESTData.GetListArtifactsFromRestLists(webUrl, siteId, _lists));
                // Document libraries are added only when their template was configured, and hidden
                // ones are left out.
                if (hiddenDocLibExcluded)
                {
                    var _staticLists = lists.results.Where(l => l.BaseTemplate == docLibraryBaseTemplate && !l.Hidden).ToList();
                    artifacts.AddRange(SharePointRESTData.GetListArtifactsFromRestLists(webUrl, siteId, _staticLists));
                }
                #endregion
            }
            catch (FaultException<WebTimeOutFault> ex)
            {
                // Subtracts the one added by GetMaxRestTop, so the message shows the configured
                // count. For the default of 5000 it shows 4999.
                var limit = maxRestTop - 1;
                DMFUtilities.Trace.WriteWarning($"Too many Lists at this location {webUrl}. Limit={limit}");
                throw new FaultException<WebTimeOutFault>(new WebTimeOutFault("Too many Lists", webUrl), new FaultReason($"More than {limit} Lists at this location"));
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"An Exception occurred retrieving Web Libraries. RequestId:{requestId} Exception Message:{ex.Message}");
                // Any other failure drops the partly filled list and returns an empty one.
                artifacts = new List<miveRenArtifact>();
            }
            return artifacts;
        }




        /// <summary>
        /// Builds an OData "or" filter from the configured template strings. For example,
        /// ["100","101","x"] gives "BaseTemplate eq 100 or BaseTemplate eq 101" and a true flag
        /// when 100 is checked. The original string is inserted, not the parsed number.
        /// </summary>
        private static (string searchFilter, bool searchFilterHasTypeAndExludesHiden) GetListsBaseTemplateSearchFilter(string url, IList<int> checkForTypes)
        {
            var webUrl = DMFUtilities.ServerCollection.Current[url];
            var hasTypeAndExludesHiden = false;
            // A null checkForTypes leaves the flag false while the filter is still built.
            checkForTypes = checkForTypes ?? new List<int>();

            var searchFilterParts = new List<string>();
            foreach (var typeString in webUrl.ListsBaseTemplates)
            {
                // Entries that are blank, not integers or negative are skipped and add nothing to
                // the filter.
                if (!string.IsNullOrWhiteSpace(typeString) && int.TryParse(typeString, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out int typeInt) && typeInt >= 0)
                {
                    hasTypeAndExludesHiden = hasTypeAndExludesHiden || checkForTypes.Any(i => i == typeInt);
                    searchFilterParts.Add($"BaseTemplate eq {typeString}");
                }
            }
            var searchFilter = string.Join(" or ", searchFilterParts);

            return (searchFilter, hasTypeAndExludesHiden);
        }

        /// <summary>
        /// Returns the page size, which is one more than the limit so that reaching it means
        /// exceeding the limit. With NodestoBlock 300, NodestoTrigger 100 and ignore false, the
        /// result is 101. With ignore true it is 301. A NodestoBlock of 0 gives 5000, and 6000
        /// gives 6001, which is clamped to 5000.
        /// </summary>
        private static int GetMaxRestTop(bool ignoreNodesToTrigger)
        {
            var maxBlock = DMFUtilities.DMFSettings.Current.NodestoBlock.Value <= 0 ? 5000 : DMFUtilities.DMFSettings.Current.NodestoBlock.Value + 1;
            var maxTrigger = (DMFUtilities.DMFSettings.Current.NodestoTrigger.Value <= 0 || ignoreNodesToTrigger) ? maxBlock : DMFUtilities.DMFSettings.Current.NodestoTrigger.Value + 1;
            maxTrigger = maxTrigger > 5000 ? 5000 : maxTrigger; //sharepoint 2016 limitation
            return maxTrigger;
        }


        /// <summary>
        /// Returns a list of subwebs for the specified siteId
        /// </summary>
        /// <param name="siteUrl"></param>
        /// <param name="siteId"></param>
        /// <returns></returns>
        public static System.Collections.Generic.List<miveRenArtifact> GetWebs(string webUrl, Guid siteId, bool ignoreNodesToTrigger)
        {
            var requestId = Guid.NewGuid();
            var maxRestTop = GetMaxRestTop(ignoreNodesToTrigger);
            try
            {
                webUrl = webUrl.TrimEnd(new char[] { '/' });
                // Asks only for the fields AddRestWebsToWebCollection reads, with the same
                // top-plus-one cap as the libraries.
                var webs = RequestHelper.GetJsonRequestData<Webs>($"{webUrl}/_api/web/WebInfos?$select=Description,Id,Title,ServerRelativeUrl&$top={maxRestTop}", webUrl, false, requestId);

                // Uses the same overflow test as GetLibraries: a next link or a full page means
                // too many subsites.
                if (!string.IsNullOrWhiteSpace(webs.__next) || webs.results.Count >= maxRestTop)
                {
                    throw new FaultException<WebTimeOutFault>(new WebTimeOutFault(string.Empty, string.Empty));
                }

                //build the serverUrl from the webUrl this is used for FullPathString
                var serverUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(webUrl);

                //Create the webCollection
                var webCollection = new System.Collections.Generic.List<miveRenArtifact>();
                AddRestWebsToWebCollection(webs, siteId, serverUrl, webCollection);

                return webCollection;
            }
            catch (FaultException<WebTimeOutFault> ex)
            {
                var limit = maxRestTop - 1;
                DMFUtilities.Trace.WriteWarning($"Too many SubSites at this location {webUrl}. Limit={limit}");
                throw new FaultException<WebTimeOutFault>(new WebTimeOutFault("Too many SubSites", webUrl), new FaultReason($"More than {limit} SubSites at this location"));
            }
            catch (Exception ex)
            {
                // Any other error is logged, and the caller receives an empty list instead of an
                // exception.
                DMFUtilities.Trace.WriteError($"An Exception occurred attempting to retrieve webs for web \"{webUrl}\". RequestId:{requestId} Exception Message:{ex.Message}");
                return new System.Collections.Generic.List<miveRenArtifact>();
            }
        }

        /// <summary>
        /// Turns each REST web into a lite web artifact. A null collection makes it a no-op, and a
        /// failing row is logged without stopping the rest.
        /// </summary>
        private static void AddRestWebsToWebCollection(Webs webs, Guid serverId, string serverUrl, System.Collections.Generic.List<miveRenArtifact> webCollection)
        {
            if (webCollection == null)
            {
                return;
            }

            var count = webs.results.Count;

            for (var i = 0; i < count; i++)
            {
                try
                {
                    //cache
                    var w = webs.results[i];

                    // Children is 0, permissions are set to FullMask, and the change token is
                    // built from the web id and the current UTC ticks. SiteID receives the siteId
                    // passed in by GetWebs. The path is joined with its slashes trimmed, so
                    // "/sites/a/" gives "{serverUrl}/sites/a".
                    var web = new miveRenWeb
                    {
                        Children = 0,
                        Description = w.Description,
                        DisplayText = w.Title,
                        ChangeToken = $"1;2;{w.Id};{System.DateTime.UtcNow.Ticks};-1",
                        EffectiveBasePermissions = SPBasePermissions.FullMask,
                        ID = w.Id,
                        IsLite = true,
                        SiteID = serverId, //Server Guid
                        FullPathString = $"{serverUrl}/{w.ServerRelativeUrl.Trim(new[] { '/' })}"
                    };

                    webCollection.Add(web);
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError("An Exception occurred attempting to add a web to the collection for parent web Exception Message: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Keeps only the rows that GetWebFromSearchResult accepts and sorts them by DisplayText.
        /// </summary>
        private static System.Collections.Generic.List<miveRenArtifact> GetWebsFromSearchResults(SearchResults searchResults, miveRenWeb parentWeb)
        {
            var webs = new System.Collections.Generic.List<miveRenArtifact>();
            foreach (var row in searchResults.query.PrimaryQueryResult.RelevantResults.Table.Rows.results)
            {
                var web = GetWebFromSearchResult(row, parentWeb);
                if (web == null)
                {
                    continue;
                }

                webs.Add(web);
            }

            webs = webs.OrderBy(w => w.DisplayText).ToList();
            return webs;
        }

        private static miveRenWeb GetWebFromSearchResult(Row row, miveRenWeb parentWeb)
        {
            // Turns the cells into a key/value lookup. A duplicate cell key would make
            // ToDictionary throw, and that exception is not caught here.
            var results = row.Cells.results.ToDictionary(item => item.Key, item => item.Value);

            //ContentClass
            if (!results.ContainsKey("ContentClass") || results["ContentClass"].StartsWith("STS_List_"))
            {
                return null;
            }

            //Title
            if (!results.ContainsKey("Title") || string.IsNullOrEmpty(results["Title"]))
            {
                return null;
            }

            var title = results["Title"];

            //WebId
            if (!results.ContainsKey("WebId") || string.IsNullOrEmpty(results["WebId"]))
            {
                return null;
            }

            var webId = results["WebId"];

            //Path
            if (!results.ContainsKey("Path") || string.IsNullOrEmpty(results["Path"]))
            {
                return null;
            }

            var path = results["Path"];

            //Description
            var description = string.Empty;
            // Description is optional and stays empty when it is absent.
            if (results.ContainsKey("Description") && !string.IsNullOrEmpty(results["Description"]))
            {
                // ReSharper disable once RedundantAssignment
                description = results["Description"]; //Needed as AssignmentIsFullyDiscarded
            }

            //should be a web, add it to the collection
            var web = new miveRenWeb
            {
                ID = new Guid(webId),
                SiteID = parentWeb.SiteID,
                FullPathString = path,
                DisplayText = title,
                Description = description,
                Children = -1,
                ChangeToken = $"1;2;{webId};{System.DateTime.UtcNow.Ticks};-1", //make up a change token
                SiteChangeToken = parentWeb.ChangeToken,
                EffectiveBasePermissions = 0,
                IsLite = true
            };

            return web;
        }

        /// <summary>
        /// Finds the child webs and lists of parentWeb through search, applying URL and
        /// pipe-separated title filters. It raises a fault when the total number of hits is above
        /// the row cap.
        /// </summary>
        public static System.Collections.Generic.List<miveRenArtifact> GetWebChildren(miveRenWeb parentWeb, string filter, string urlFilter, System.Collections.Generic.List<string> contentClassFilters)
        {
            var webChildrenCollection = new System.Collections.Generic.List<miveRenArtifact>();

            // Search rows are capped at 500. A NodestoTrigger of zero or below means no trigger
            // limit, so the cap is used.
            var maxSearchRows = DMFUtilities.DMFSettings.Current.NodestoTrigger.Value;

            maxSearchRows = (maxSearchRows <= 0 || maxSearchRows > 500) ? 500 : maxSearchRows; //SP limit

            //if content Class not specified use STS_Web and STS_List_*
            contentClassFilters = contentClassFilters != null && contentClassFilters.Any()
                ? contentClassFilters
                : new System.Collections.Generic.List<string> { "STS_Web", "STS_List_*" };

            //format the content classes for querying
            var searchContentClassStrings = contentClassFilters.Select(ccFilter => $"ContentClass:\"{ccFilter}\"").ToList();

            // Escapes & and " so that the path can sit inside a quoted query term within the
            // request url.
            var fullPath = parentWeb.FullPathString.Replace("&", "%26").Replace("\"", "%22"); //transform url query

            // With the default filters, QueryText becomes (ContentClass:"STS_Web" OR
            // ContentClass:"STS_List_*"). Duplicates are kept so that no child is dropped.
            var requestUrl = new SearchRequestUrl(fullPath)
            {
                QueryText = "(" + string.Join(" OR ", searchContentClassStrings) + ")",
                RowLimit = maxSearchRows,
                SelectProperties = "ParentLink,Title,Path,WebId,Description,ContentClass,UniqueId,ListId,Id,ListUrl,WebUrl",
                TrimDuplicates = false,
                IncludeTeamSites = true
            };

            // Splits the filter text on '|' and trims each part, giving the title terms used both
            // in the query and for list selection.
            var titleFilters = DMFUtilities.StringUtils.GetPipeSeparatedTrimmedSplitCollection(filter);

            // Must run after QueryText is set, because it appends the ParentLink restriction to
            // it.
            SetWebSearchUrlFilters(requestUrl, fullPath, urlFilter);
            SetWebSearchTitleFilters(requestUrl, titleFilters);

            //Execute
            var searchResultsResults = RequestHelper.GetJsonRequestData<SearchResults>(requestUrl.ToString(), parentWeb.FullPathString);

            // Only exact, case-insensitive matches of the two default classes turn on lists or
            // webs. Any other filter sets neither, and the method then returns an empty list.
            var getLists = contentClassFilters.Any(s => s.Equals("STS_List_*", StringComparison.OrdinalIgnoreCase));
            var getWebs = contentClassFilters.Any(s => s.Equals("STS_Web", StringComparison.OrdinalIgnoreCase));
            
            //Get list of lists, so that tasks are not using the results object, to be thread safe.
            var listIds = (getLists ? GetListIdsFromSearchResults(searchResultsResults, parentWeb.DisplayText, titleFilters) : new List<string>());
            // Webs are extracted before the row check below, but they are discarded when the fault
            // is thrown.
            var webs = (getWebs ? GetWebsFromSearchResults(searchResultsResults, parentWeb) : new List<miveRenArtifact>());
            
            // TotalRows can exceed the rows returned. Only a count strictly above the cap faults,
            // and a null anywhere in the chain skips the check.
            if (searchResultsResults?.query?.PrimaryQueryResult?.RelevantResults?.TotalRows > maxSearchRows)
            {
                throw new FaultException<WebTimeOutFault>(new WebTimeOutFault("Too many results", parentWeb.FullPathString, searchResultsResults.query.PrimaryQueryResult.RelevantResults.TotalRows), new FaultReason($"More than {maxSearchRows} webs at this location"));
            }

            // Lists are fetched by id in a batch, and the title filters are passed along with
            // them.
            var libraries = getLists ? BatchGetLists(listIds, parentWeb, titleFilters) : new List<miveRenArtifact>();


            // As in the REST route, libraries come before webs.
            webChildrenCollection.AddRange(libraries);
            webChildrenCollection.AddRange(webs);

            return webChildrenCollection;
        }

        /// <summary>
        /// Without urlFilter, the search is limited to direct children of the web. With it,
        /// ParentLink becomes the part of urlFilter before its last '/'. For example,
        /// "{web}/lib/sub" gives "{web}/lib". urlFilter must contain a '/' for that Substring.
        /// </summary>
        private static void SetWebSearchUrlFilters(SearchRequestUrl searchRequestUrl, string webUrl, string urlFilter)
        {
            if (string.IsNullOrWhiteSpace(urlFilter))
            {
                searchRequestUrl.QueryText += " ParentLink:\"" + webUrl + "\""; //Restrict search to "Parent" server path
                searchRequestUrl.Path = webUrl;
            }
            else
            {
                // Escaped the same way as the parent path, since this url also ends up in the
                // quoted query text.
                urlFilter = urlFilter.Replace("&", "%26").Replace("\"", "%22"); //transform url query
                searchRequestUrl.QueryText += " ParentLink:\"" + urlFilter.Substring(0, urlFilter.LastIndexOf('/')) + "\""; //Restrict search to the last of server path
                searchRequestUrl.Path = urlFilter;
            }
        }

        private static void SetWebSearchTitleFilters(SearchRequestUrl searchRequestUrl, System.Collections.Generic.IList<string> filters)
        {
            // An empty filter list leaves FilterQuery unset, so no title restriction applies.
            if (!filters.Any())
            {
                return;
            }
            
            // A configured custom managed property replaces FilterProperty. Otherwise the value
            // already set on the request is kept.
            if (!string.IsNullOrEmpty(DMFUtilities.DMFSettings.Current.CustomTitleManagedProperty.Value))
            {
                searchRequestUrl.FilterProperty = DMFUtilities.DMFSettings.Current.CustomTitleManagedProperty.Value;
            }
            var filter = searchRequestUrl.FilterProperty;


            System.Collections.Generic.IList<string> searchFilterParts = new System.Collections.Generic.List<string>();
            foreach (var filterString in filters)
            {
                var filterStringEscaped = SPOUtility.EscapeReservedUriCharacters(filterString);

                // Each term matches as a prefix or as an exact value. "Fin" gives (P:"Fin*" OR
                // P:"Fin"), where P is the filter property.
                searchFilterParts.Add($"({filter}:\"" + filterStringEscaped + "*\" OR " + filter + ":\"" + filterStringEscaped + "\")"); 
            }
            // The terms are OR'd, so a hit on any one title filter is enough.
            searchRequestUrl.FilterQuery = "(" + string.Join(" OR ", searchFilterParts) + ")";
        }
    }
}
