/*
 * Loads SharePoint list items in lite form for the local service, with caching, list view
 * threshold fallbacks and grouped-view support. GetLiteListItems returns a cached collection when
 * the server reports no change since its stored change token, and otherwise rebuilds it through
 * ReloadLiteItems. ReloadLiteItems resolves the web URL, culture, list, view and view fields, then
 * builds field mappings. It queries the list data, retrying with a fallback query when a list view
 * threshold fault is raised, and fills a DMFLiteItemsCollection. List, view and field lookups
 * share LocalServiceCache.Default under keys built from the trimmed web URL and list ID.
 * GetLiteListItemsByGroupByName expands a single group by writing paging info into the filter,
 * reloading, and merging the result into an existing collection.
 */
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.SharePoint.Types;
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.ServiceModel;
using System.Web;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Rest;
using System.Runtime.Caching;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.ServiceTypes.DataContracts;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.ServiceTypes.Rest.Rldas;
using RallaVik.DMF.WPFExtensions.Models;
using System.Globalization;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.ServiceProxy;
using Microsoft.Identity.Client;
using View = RallaVik.DMF.ServiceTypes.Rest.View;
using Field = RallaVik.SharePoint.Types.Field;

namespace RallaVik.DMF.LocalService.Service
{
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
    {
        #region ILocalDMFService Implementation

        /// <summary>
        /// Gets the lite list items.
        /// </summary>
        public IDMFItemsCollection GetLiteListItems(SPListFilter filter, bool useCache)
        {
            // Taken before any work so the elapsed time traced at the end covers the cached,
            // reloaded and failed paths alike.
            var preTime = DateTime.Now;
            IDMFItemsCollection col;
            try
            {
                // Applied to the calling thread first so that anything produced further down uses
                // the configured language.
                DMFUtilities.DMFLanguageCentre.SetLanguageForCurrentThread();

                // A cached collection is only reused when it has a non-blank change token and a
                // non-null items collection. Anything else, including useCache false, goes to a
                // full reload.
                if (useCache && TryGetCachedItems(filter, out col) && !string.IsNullOrWhiteSpace(col.ChangeToken) && col.ItemsCollection != null)
                {
                    // Given the test above, the cached token is the one used here. A start token
                    // built from the filter's list ID is used only when the cached one is blank.
                    var changeToken = string.IsNullOrWhiteSpace(col.ChangeToken) ? ChangeQuery.CreateChangeStartToken(ChangeTokenType.List, filter.ListId) : col.ChangeToken;

                    // Asks the server whether the list changed since the token. If it did, the
                    // collection is rebuilt, reading lookups from the cache when caching is
                    // enabled. If not, the cached collection is returned unchanged.
                    if (LiteServerUtils.ContainsChangedItems(filter.WebUrl, filter.ListId, changeToken))
                        col = ReloadLiteItems(filter, CachingEnabled);
                }
                else
                {
                    // Lookups are read from the cache only when the caller asked for it and
                    // caching is enabled. For example, useCache true with CachingEnabled false
                    // gives fresh reads.
                    col = ReloadLiteItems(filter, useCache && CachingEnabled);
                }

                // set the correlationId from the filter
                col.CorrelationId = filter.CorrelationId;
            }
            catch (FaultException<ListViewThresholdFault> ex)
            {
                // Threshold faults are the one failure passed on to the caller. They are rethrown
                // as a new fault carrying the same detail, reason and code.
                DMFUtilities.Trace.WriteError($"A List View ListViewThresholdFault has occured. cannot display desired items. \tException:{ex}");
                throw new FaultException<ListViewThresholdFault>(ex.Detail, ex.Reason, ex.Code);
            }
            catch (Exception ex)
            {
                // Every other failure is swallowed. The caller gets an empty collection, and the
                // correlation id is not copied onto it.
                DMFUtilities.Trace.WriteError($"An unknown exception occured attempting to get list items. Returning empty collection. \tException:{ex}");
                col = new DMFLiteItemsCollection();
            }

            var postTime = DateTime.Now;
            // Logs the elapsed time in milliseconds for every outcome except a rethrown threshold
            // fault.
            DMFUtilities.Trace.WriteInformation($"RefreshLiteListItems: {postTime.Subtract(preTime).TotalMilliseconds.ToString()}");

            return col;
        }

        /// <summary>
        /// Looks up the collection under the string GetFilterXML produces for the filter. It
        /// returns true only for a non-null entry and leaves the out value null on a miss.
        /// </summary>
        private bool TryGetCachedItems(SPListFilter filter, out IDMFItemsCollection items)
        {
            var filterXML = GetFilterXML(filter);
            if (LocalServiceCache.Default.TryGetValue(filterXML, out items) && items != null)
                return true;

            items = null;
            return false;
        }

        /// <summary>
        /// Gets the lite list items by group by name.
        /// </summary>
        /// <param name="existingItems">The existing items.</param>
        /// <param name="filter">The filter.</param>
        /// <param name="groupExpanderDetails">The group expander details.</param>
        /// <param name="groupByCurrentPage">The group by current page.</param>
        /// <param name="movePrevious">if set to <c>true</c> [move previous].</param>
        /// <param name="useCache">if set to <c>true</c> [use cache].</param>
        [SuppressMessage("Microsoft.Analyzers.DMF3005", "DMF3005:TryCatchingSpecificExceptionTypes", Justification = "This methods catches a broad range of exceptions so that the driving search does not compeltely break.")]
        public IDMFItemsCollection GetLiteListItemsByGroupByName(IDMFItemsCollection existingItems, SPListFilter filter, GroupByItem groupExpanderDetails, int groupByCurrentPage, bool movePrevious, bool useCache)
        {
            // if this is a clean replacement no group by query strings are required.
            bool cleanRepoSet = groupExpanderDetails == null || existingItems == null;

            // This will be quicker then trying to run the query as it will return immediately
            if (!(filter.TreeModel is ListVM || filter.TreeModel is FolderVM || filter.TreeModel is ChoiceVM || filter.TreeModel is TermVM))
                return existingItems;

            // WebUrl should be part of the filter always, but including this fallback anyway.
            var webUrl = string.IsNullOrWhiteSpace(filter.WebUrl) ? LiteServerUtils.GetWebUrlFromUrl(filter.LocationUriString) : filter.WebUrl.TrimEnd('/');
            // Written back so that ReloadLiteItems and the group-by helpers, which all take the
            // filter, read the trimmed or derived URL.
            filter.WebUrl = webUrl;  // if new web Url is present after fallback reset filter.weburl

            // With no group to expand or no existing collection, or when the cache is bypassed,
            // the group headers are rebuilt into existingItems. For a clean replacement that
            // rebuild is the whole result.
            if (cleanRepoSet || !useCache)
            {
                // In a clean replacement existingItems may be null here, because cleanRepoSet is
                // also true when existingItems is null.
                GroupByServiceUtils.CreateNewGroupByItems(filter, webUrl, groupByCurrentPage, movePrevious, existingItems, useCache);
                if (cleanRepoSet)
                    return existingItems;
            }

            // Any failure while expanding the group is only traced. existingItems is returned as
            // it stands, either untouched or partly merged.
            try
            {
                // Calculate the group point(set the page info) this is the point in the query where we tell the query to start retrieveing items.
                var serverBuildType = DMFUtilities.ServerCollection.GetServerBuildType(webUrl);

                // A blank PageInfo gets a new query string for this group. An existing one is
                // filtered for the group instead, so the query starts reading at the group's
                // position.
                filter.PageInfo = string.IsNullOrWhiteSpace(filter.PageInfo) ? GroupByServiceUtils.GetNewGroupByQueryString(groupExpanderDetails) : GroupByServiceUtils.GetFilteredGroupQueryString(filter.PageInfo, groupExpanderDetails);

                // add the group by values to the filter, this will act to instruct the query to return only results
                // where the field value contains the group by Name value
                if (serverBuildType != ServerBuildType.UNIFIED_MODERN && serverBuildType != ServerBuildType.UNIFIED)
                    GroupByServiceUtils.AddGroupByValuesToFilter(filter, groupExpanderDetails);

                // get the query result with the replaced elements
                // Load the Items
                var response = ReloadLiteItems(filter, useCache);

                // insert the group by items into the relevant Items collection
                // get the service Items
                // filter the results based on the group by field values provided, this step is essential
                // to ensure group continuations work.
                GroupByServiceUtils.FilterGroupByItemsByGroupName(filter, groupExpanderDetails, response);

                // Merges the fetched items, already narrowed to this group's values, into the
                // caller's collection.
                GroupByServiceUtils.InsertGroupByItems(existingItems, response, groupExpanderDetails);
            }
            catch (Exception ex)
            {
                // flag if there is an exception an exception
                DMFUtilities.Trace.WriteError(ex.ToString());
            }

            // Returns the same instance the caller passed in, possibly modified, rather than a new
            // collection.
            return existingItems;
        }


        /// <summary>
        /// Gets the lite list.
        /// </summary>
        /// <param name="webUrl">The web URL.</param>
        /// <param name="listId">The list identifier.</param>
        /// <param name="siteId">The site identifier.</param>
        [SuppressMessage("Microsoft.Analyzers.DMF3001", "DMF3001:AwaitGlobalUiSynchronizationThread", Justification = "This method does need to switch back to the main UI thread.")]
        public miveRenLiteList GetLiteList(string webUrl, Guid listId, Guid siteId)
        {
            // useCache is fixed to true, so the list comes from the cache whenever caching is
            // enabled.
            return GetList(webUrl, listId, siteId, CachingEnabled, true);
        }

        /// <summary>
        /// Gets the current user.
        /// </summary>
        /// <param name="webUrl">The web URL.</param>
        /// <returns>The <see cref="SPLiteUser"/>.</returns>
        public SPLiteUser GetCurrentUser(string webUrl)
        {
            // Same result as GetCurrentLiteUser; both go through GetUser.
            return GetUser(webUrl);
        }

        /// <summary>
        /// Gets the current user.
        /// </summary>
        /// <param name="webUrl">The web URL.</param>
        /// <returns>The <see cref="SPLiteUser"/>.</returns>
        public SPLiteUser GetCurrentLiteUser(string webUrl)
        {
            // Same result as GetCurrentUser; both go through GetUser.
            return GetUser(webUrl);
        }

        private static SPLiteUser GetUser(string webUrl)
        {
            return LiteServerUtils.GetCurrentUser(webUrl);
        }

        /// <summary>
        /// Builds a complete collection for the filter. It resolves the URL and culture, then the
        /// list, view and fields, then the mappings, group headers, list data, per-item status and
        /// finally the cache entry.
        /// </summary>
        private IDMFItemsCollection ReloadLiteItems(SPListFilter filter, bool useCache)
        {
            // A single id per reload, passed to the view, field and data calls and to the traces
            // so their log entries can be matched up.
            var requestId = Guid.NewGuid();
            var webUrl = string.IsNullOrWhiteSpace(filter.WebUrl) ? LiteServerUtils.GetWebUrlFromUrl(filter.LocationUriString) : filter.WebUrl.TrimEnd('/');
            // The filter keeps the trimmed but still encoded URL. The decoded form below is used
            // only within this method.
            filter.WebUrl = webUrl; // if new web Url is present after fallback reset filter.weburl

            webUrl = DMFUtilities.UrlUtility.DecodeAndTrim(webUrl);

            // The culture supplies the LCID and the date and time patterns stored on the
            // collection.
            var cultureInfo = GetLiteCultureInfo(webUrl);

            // CachingEnabled controls whether the result is stored, while useCache controls
            // whether a stored value may be read.
            var list = GetListFromFilter(filter, webUrl, CachingEnabled, useCache);
            list.WebUrl = webUrl;

            // A blank view name is resolved to the list's default view inside GetView.
            var view = GetView(webUrl, filter.ListId.ToString(), filter.ViewName, CachingEnabled, useCache, requestId);

            // The view counts as grouped only when it groups and the EnableGroupByViews setting
            // converts to true. A missing setting gives Convert.ToBoolean(null), which is false.
            var isGroupedView = ViewQueryHelper.IsGroupedView(view) && Convert.ToBoolean(DMFUtilities.DMFSettings.Current.EnableGroupByViews?.Value);

            // A grouped view's first request has no page info yet. Later pages and group
            // expansions carry page info, so they skip the group-header step.
            var isInitialGroupedViewRequest = isGroupedView && string.IsNullOrWhiteSpace(filter.PageInfo);

            // Fields the query needs but the user does not see: group-by fields (grouped views
            // only), order-by fields and the fixed extra fields.
            var hiddenAdditionalFieldNames = GetHiddenAdditionalFieldNames(isGroupedView, view.ViewQuery);

            // Columns given on the filter replace the view's own field list entirely.
            var visibleViewFieldNames = new List<string>(filter.Columns.Any() ? filter.Columns : view.ViewFields.Items.results);
            var allViewFieldNamesWithDupes = new List<string>(visibleViewFieldNames);
            allViewFieldNamesWithDupes.AddRange(hiddenAdditionalFieldNames);
            // The combined list may name a field twice. GetViewFields removes repeats before
            // building its cache key and request.
            var viewFields = GetViewFields(webUrl, filter.ListId.ToString(), allViewFieldNamesWithDupes, cultureInfo.LCID, CachingEnabled, useCache, requestId);

            list.Fields = viewFields;

            // Visible names are mapped first, so a name in both lists stays visible. The hidden
            // pass only adds names not yet mapped.
            var fieldMappings = GetFieldMappings(list.Fields, visibleViewFieldNames, hiddenAdditionalFieldNames, true, cultureInfo.LCID);


            // DateTimeFormat joins the culture's short date and short time patterns with a space.
            // For example, "M/d/yyyy" and "h:mm tt" give "M/d/yyyy h:mm tt".
            var items = new DMFLiteItemsCollection
            {
                FieldNameMappings = fieldMappings,
                CultureID = cultureInfo.LCID.ToString(),
                DateOnlyFormat = cultureInfo.DateTimeFormat.ShortDatePattern,
                DateTimeFormat = $"{cultureInfo.DateTimeFormat.ShortDatePattern} {cultureInfo.DateTimeFormat.ShortTimePattern}",
                List = list,
                Views = list.Views,
                ViewName = view.Title,
                Fields = list.Fields.ToList(),
                ChangeToken = !string.IsNullOrWhiteSpace(list.ChangeToken) ? list.ChangeToken : ChangeQuery.CreateChangeStartToken(ChangeTokenType.List, list.ID),
                FileTypes = filter.FileTypes
            };

            var listServerRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(list.FullPathString);
            var baseUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(filter.LocationUriString);
            // When the filter's location yields no server-relative URL, the query is scoped to the
            // list root.
            baseUrl = string.IsNullOrWhiteSpace(baseUrl) ? listServerRelativeUrl : baseUrl;

            // Set when the group-header query hits the threshold. It makes the row limit and view
            // query below use the fallback form.
            var groupByViewException = false;

            if (isInitialGroupedViewRequest)
            {
                // Header creation may throw a threshold fault. That case is handled by continuing
                // with a plain item query instead of failing the reload.
                try
                {
                    // Get the group counts if its an initial grouped view request
                    GroupByServiceUtils.CreateNewGroupByItems(filter, webUrl, view, 0, false, items, false);

                    // if the repository is not set to display expanded records nothing further is required.
                    if (!items.GroupBy.GroupByExpanded)
                        return items;
                }
                catch (FaultException<ListViewThresholdFault> lvEx)
                {
                    // The message tells the caller that the view was altered to stay under the
                    // threshold.
                    items.LoadMessages = LoadMessages.ViewModifiedForLvt;
                    groupByViewException = true;
                    DMFUtilities.Trace.WriteWarning($"Current GroupBy View triggers an LVT. Using overwrite View as a fallback. \tList:{list.DisplayText} \tView:{view.Title} \tFolderServerRelativeUrl:{baseUrl} \tRequestId:{requestId} \tException Message:{lvEx.Message}");
                }
            }

            // Render query has the pagingInfo string
            var renderListDataQuery = ViewQueryHelper.GetRenderListDataQueryString(filter, baseUrl, filter.PageSize);

            // The view's own row limit is used only for a grouped, collapsed view whose header
            // step did not fault. Otherwise the filter's page size applies: for example, RowLimit
            // 30 and page size 100 give 30 for a collapsed grouped view and 100 for any other.
            var rowLimit = isGroupedView && !groupByViewException && !GroupByServiceUtils.IsExpandedGroupByView(view.ViewQuery) ? view.RowLimit : filter.PageSize;

            // Folders and document sets are queried to sit on top only when the setting is on and
            // the list's base template is not 100.
            var queryFolders = DMFUtilities.DMFSettings.Current.DisplayFoldersAndDocumentSetsOnTop.Value && list.BaseTemplate != 100;

            var viewQuery = ViewQueryHelper.CreateViewQuery(view, filter, list.Fields.ToList(), rowLimit, groupByViewException, queryFolders);

            RenderResults results;
            try
            {
                // This call may raise a threshold fault, which is handled below by a single retry.
                results = LiteServerUtils.GetListData(webUrl, listServerRelativeUrl, viewQuery, baseUrl, renderListDataQuery, requestId);
            }
            catch (FaultException<ListViewThresholdFault> lvEx)
            {
                DMFUtilities.Trace.WriteWarning($"Current View triggers an LVT. Using overwrite View as a fallback. List:{list.DisplayText} View:{view.Title} FolderServerRelativeUrl:{baseUrl} RequestId:{requestId} \tException Message:{lvEx.Message}");
                // The retry uses the page size and the fallback flag, and turns off folder
                // querying. A second threshold fault is not caught here and propagates to the
                // caller.
                viewQuery = ViewQueryHelper.CreateViewQuery(view, filter, list.Fields.ToList(), filter.PageSize, true, false);
                results = LiteServerUtils.GetListData(webUrl, listServerRelativeUrl, viewQuery, baseUrl, renderListDataQuery, requestId);
                // Set only after the retry succeeds, so the collection records that a modified
                // view produced it.
                items.LoadMessages = LoadMessages.ViewModifiedForLvt;
            }

            items.ContentTypeTemplates = GetTemplatesFromAvailableContentTypes(results);

            // The current user is fetched again here and passed in for the per-item conversion.
            items.ItemsCollection = GetItemsCollectionFromRenderListData(results.ListData, list, fieldMappings, GetUser(webUrl), requestId);

            // NextHref becomes the paging token for requesting the next page.
            items.nextPageInfo = results.ListData.NextHref;

            // If this is a search then we should build the current Scope:
            // We don't want to do this on page load:
            items.CurrentViewScope = ViewQueryHelper.GetCurrentViewScopeFromFilter(filter, view.Scope);

            // Hold status is looked up on the server only for requests not marked client-side
            // only.
            if (!filter.IsClientSideOnly)
                SetOnPremHoldStatusForItems(webUrl, items.ItemsCollection);

            // Per-item permission checks run only when the setting is on.
            if (DMFUtilities.DMFSettings.Current.CheckForUniquePermissions.Value)
                SetHasUniqueRoleAssignments(webUrl, list.ID, viewQuery, baseUrl, items.ItemsCollection); //EXPENSIVE operation.

            // The PageRequestInfo should be set where the IProvider has access to the filter
            CacheListItems(filter, items);

            // Reached after caching. The collapsed grouped-view early return above skips both the
            // item query and this caching step.
            return items;
        }
        /// <summary>
        /// Picks the configured server whose decoded, slash-trimmed, lower-cased path equals the
        /// lower-cased server URL. The server is null when none match and is passed on as such.
        /// </summary>
        internal static CultureInfo GetLiteCultureInfo(string webUrl)
        {
            var serverUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(webUrl).ToLowerInvariant();
            var server = LocalServiceTray.GetServers().FirstOrDefault(a => HttpUtility.UrlDecode(a.path.OriginalString.Trim('/')).ToLowerInvariant() == serverUrl);
            var data = LiteServerUtils.GetRegionalSettingsData(webUrl, server);
            return GetLiteCultureInfo(webUrl, server, data);
        }

        /// <summary>
        /// Gets the lite culture information.
        /// </summary>
        /// <param name="webUrl">The web URL.</param>
        /// <param name="server">The server.</param>
        /// <param name="regionalSettingsData">The regional settings data.</param>
        /// <returns>CultureInfo.</returns>
        private static CultureInfo GetLiteCultureInfo(string webUrl, Server server, RegionalSettingsInfo regionalSettingsData)
        {
            // Regional settings are fetched here when the caller did not supply them.
            if (regionalSettingsData == null)
                regionalSettingsData = LiteServerUtils.GetRegionalSettingsData(webUrl, server);

            // A non-zero LocaleId builds the culture directly, with user overrides off (false).
            // Otherwise the culture comes from the web URL and server.
            var cultureInfo = regionalSettingsData != null && regionalSettingsData.LocaleId != 0
                ? new CultureInfo(Convert.ToInt32(regionalSettingsData.LocaleId), false)
                : WPFExtensions.Utilities.CultureInfoUtils.GetCultureInfo(webUrl, server, true);

            // The site's 24-hour flag picks "HH:mm"; anything else, including no settings, picks
            // "hh:mm tt".
            var timeFormat = regionalSettingsData != null && regionalSettingsData.Time24 ? "HH:mm" : "hh:mm tt";

            // The short time pattern is replaced only when the chosen format is one of the
            // culture's own 't' patterns. If it is absent, the culture's default stays.
            foreach (var pattern in cultureInfo.DateTimeFormat.GetAllDateTimePatterns('t'))
            {
                if (timeFormat == pattern)
                {
                    cultureInfo.DateTimeFormat.ShortTimePattern = timeFormat; // is in the current culture avail list...
                    return cultureInfo;
                }
            }

            return cultureInfo;
        }

        private static miveRenLiteList GetListFromFilter(SPListFilter filter, string webUrl, bool cacheIsEnabled, bool useCache)
        {
            ImvSPList list = null;
            // Each tree-model type holds its list in its own place. For a term it is the parent
            // term set's list.
            switch (filter.TreeModel)
            {
                case ListVM lvm:
                    list = lvm.List;
                    break;
                case ContentTypeVM ctvm:
                    list = ctvm.List;
                    break;
                case ChoiceVM cvm:
                    list = cvm.List;
                    break;
                case TermVM tvm:
                    list = tvm.ParentTermSet.List;
                    break;
                case FolderVM fvm:
                    list = fvm.List;
                    break;
                default:
                    // Other models fall back to the navigation term's term set list when all links
                    // in that chain are present.
                    var itemFilter = filter.NavigationTerm;
                    var newSPobj = itemFilter?.Term?.ParentTermSet?.List;
                    if (newSPobj != null) list = newSPobj;
                    break;
            }

            // The tree model's own list object is reused without a server call when reading from
            // cache is allowed and it is a lite list with items and a change token. cacheIsEnabled
            // is not consulted on this path.
            if (useCache && list is miveRenLiteList localList && list.ItemCount > 0 && !string.IsNullOrWhiteSpace(localList.ChangeToken))
            {
                return localList;
            }

            if (list != null)
            {
                // Otherwise the list is loaded by its ID and site ID.
                return GetList(webUrl, list.Id, list.SiteID, cacheIsEnabled, useCache);
            }
            // With no list on the tree model, the filter's list ID is used with an empty site ID.
            return GetList(webUrl, filter.ListId, Guid.Empty, cacheIsEnabled, useCache);
        }

        [SuppressMessage("Microsoft.Analyzers.DMF3001", "DMF3001:AwaitGlobalUiSynchronizationThread", Justification = "This method does need to switch back to the main UI thread.")]
        private static miveRenLiteList GetList(string webUrl, Guid listId, Guid siteId, bool cacheIsEnabled, bool useCache)
        {
            // Trimmed so that URLs with and without a trailing slash share one cache key.
            webUrl = webUrl.TrimEnd('/');

            var cacheKey = LocalServiceCache.BuildCacheKey("ListData", webUrl, listId.ToString());
            // Reading needs both flags, but storing below needs only cacheIsEnabled. So useCache
            // false with caching on replaces the stored entry with fresh data.
            if (cacheIsEnabled && useCache && LocalServiceCache.Default.TryGetValue(cacheKey, out miveRenLiteList list))
            {
                return list;
            }

            list = SharePointRESTData.GetList(webUrl, listId, siteId);

            if (cacheIsEnabled)
            {
                LocalServiceCache.Default.Set(cacheKey, list);
            }

            return list;
        }

        internal static View GetView(string webUrl, string listId, string viewTitle, bool cacheIsEnabled, bool useCache, Guid requestId)
        {
            webUrl = webUrl.TrimEnd('/');

            if (string.IsNullOrWhiteSpace(viewTitle))
            {
                DMFUtilities.Trace.WriteWarning("View Title is null or empty. Attempting to use default view Title");
                // A blank title is replaced by the list's default view name, so the cache key
                // below always names a view.
                viewTitle = Current.GetLiteListDefaultViewName(webUrl, listId);
            }

            // Keyed per view title, so each view of a list has its own entry.
            var cacheKey = LocalServiceCache.BuildCacheKey("ListView", webUrl, listId, viewTitle);
            if (cacheIsEnabled && useCache && LocalServiceCache.Default.TryGetValue(cacheKey, out View view))
            {
                return view;
            }

            view = SharePointRESTData.GetListView(webUrl, listId, viewTitle, requestId);

            if (cacheIsEnabled)
            {
                LocalServiceCache.Default.Set(cacheKey, view);
            }

            return view;
        }

        private static IList<string> GetHiddenAdditionalFieldNames(bool isGroupedView, string viewQuery)
        {
            // Starts from the group-by field names for grouped views, or from an empty list
            // otherwise.
            var hiddenFieldNames = isGroupedView ? GroupByServiceUtils.GetGroupByFieldNames(viewQuery) : new List<string>();
            hiddenFieldNames.AddRange(ViewQueryHelper.GetOrderByFieldNames(viewQuery));
            hiddenFieldNames.AddRange(ViewQueryHelper.ExtraViewFields);
            // Order-by or extra fields already among the group fields are dropped here.
            return RemoveDuplicates(hiddenFieldNames);
        }

        /// <summary>
        /// Keeps the first occurrence of each value in its original order. Contains uses default
        /// equality, which for strings is ordinal and case-sensitive.
        /// </summary>
        private static IList<T> RemoveDuplicates<T>(IList<T> list)
        {
            var newList = new List<T>();
            foreach (T item in list)
                if (!newList.Contains(item)) newList.Add(item);
            return newList;
        }

        internal static miveRenFieldCollection GetViewFields(string webUrl, string listId, IList<string> viewFields, int lcid, bool cacheIsEnabled, bool useCache, Guid requestId)
        {
            webUrl = webUrl.TrimEnd('/');

            var fieldNames = RemoveDuplicates(viewFields);
            // The key joins the de-duplicated names in their given order. The same fields in
            // another order therefore get a separate cache entry.
            var cacheKey = LocalServiceCache.BuildCacheKey("ListViewFields", webUrl, listId, string.Join(",", fieldNames));

            if (cacheIsEnabled && useCache && LocalServiceCache.Default.TryGetValue(cacheKey, out miveRenFieldCollection fields))
            {
                return fields;
            }

            // Only the named fields are requested, localized with the given LCID.
            fields = SharePointRESTData.GetListViewFields(webUrl, listId, fieldNames, lcid, true, requestId);

            if (cacheIsEnabled)
            {
                LocalServiceCache.Default.Set(cacheKey, fields);
            }
            return fields;
        }

        /// <summary>
        /// Maps every available field with one hidden flag, adding them to the supplied dictionary
        /// or to a new one when null is passed.
        /// </summary>
        internal static ObservableDictionary<string, FileItemField> GetFieldMappings(IEnumerable<miveRenField> availableFields, bool hidden, bool isLiteServer, int cultureId, ObservableDictionary<string, FileItemField> existingFieldMappings)
        {
            var fieldNames = new List<string>();
            foreach (var field in availableFields)
            {
                fieldNames.Add(field.InternalName);
            }

            if (existingFieldMappings == null)
                existingFieldMappings = new ObservableDictionary<string, FileItemField>();

            AddFieldsToMapping(availableFields, fieldNames, hidden, isLiteServer, cultureId, existingFieldMappings);

            return existingFieldMappings;
        }

        internal static ObservableDictionary<string, FileItemField> GetFieldMappings(IEnumerable<miveRenField> availableFields, IEnumerable<string> fieldsToMap, IList<string> hiddenAdditionalFieldsToMap, bool isLiteServer, int cultureId)
        {
            var fieldMappings = new ObservableDictionary<string, FileItemField>();

            // Visible names go first with hidden false. The second pass marks its newly added
            // names hidden.
            AddFieldsToMapping(availableFields, fieldsToMap, false, isLiteServer, cultureId, fieldMappings);
            AddFieldsToMapping(availableFields, hiddenAdditionalFieldsToMap, true, isLiteServer, cultureId, fieldMappings);
            return fieldMappings;
        }

        private static void AddFieldsToMapping(IEnumerable<miveRenField> availableFields, IEnumerable<string> fieldsToMap, bool hidden, bool isLiteServer, int cultureId, ObservableDictionary<string, FileItemField> fieldMappings)
        {
            // Without a dictionary to fill, nothing is mapped.
            if (fieldMappings == null) return;

            foreach (var viewFieldName in fieldsToMap)
            {
                try
                {
                    // The first mapping of a name wins, so repeats and names already present are
                    // skipped.
                    if (fieldMappings.ContainsKey(viewFieldName)) continue;

                    // Names with no exact (case-sensitive) internal-name match among the available
                    // fields are skipped silently.
                    var availableField = availableFields.Where(p => p.InternalName == viewFieldName).FirstOrDefault();
                    if (availableField == null)
                        continue;

                    // A field is hidden if the caller asks for it or the field itself is hidden.
                    // The mapped name is the display name on a lite server and "ows_" plus the
                    // display name otherwise.
                    var isHidden = hidden || availableField.Hidden;

                    // All other possible field types are not managed field types
                    // and will be handled as string values in future core upgrade this
                    // will need to be populate from backend schema data not what is current in the dev build env.
                    var fileItemField = new FileItemField(availableField.InternalName, availableField.DisplayName,
                        string.Empty, availableField.Type, isLiteServer ? availableField.DisplayName : $"ows_{availableField.DisplayName}", availableField.Id, false, availableField.Format, availableField.Type, cultureId, availableField.Xml, isHidden, Field.IsSharePointInternalField(availableField.Id.ToString()))
                    {
                        Indexed = availableField.Indexed
                    };

                    // A field LCID of zero or below leaves the value set at construction.
                    if (availableField.LCID > 0)
                        fileItemField.LCID = availableField.LCID;

                    // Keyed by internal name, matching the ContainsKey test above.
                    fieldMappings.Add(fileItemField.InternalName, fileItemField);
                }
                catch (Exception ex)
                {
                    // A failure on one field is traced and skipped, so the remaining fields are
                    // still mapped.
                    DMFUtilities.Trace.WriteError($"There was an error adding Fieldmap for Field \"{viewFieldName}\". Ignoring Field and continuing. \tException Message:" + ex.Message);
                }
            }
        }
        #endregion
    }
}
