/*
 * Builds SharePoint REST endpoint URLs and fetches site, list, field, folder, change-log and
 * sharing data through RequestHelper, turning REST lists and fields into the program's list
 * artifacts and field collections. Many members only compose URL strings. The others send the
 * request and mostly catch exceptions, log them through DMFUtilities.Trace and return null, empty,
 * Guid.Empty or false instead. Server-relative URLs are passed through an @v alias, and
 * DMFUtilities.ServerUtils decides per web whether the ...Path(DecodedUrl=@v) or the older
 * ...Url(@v) form is used. Site ids are cached in LocalServiceCache, and field loading runs
 * GetListViewFields → GetViewFieldsEndPoint → request → FilterFields →
 * GetMiveRenFieldCollectionFromRestFields.
 */
using Field = RallaVik.DMF.ServiceTypes.Rest.Field;
using DateTimeFieldFormatType = Microsoft.SharePoint.Client.DateTimeFieldFormatType;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.SharePoint.Types;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace RallaVik.DMF.LocalService.Utilities
{
    public static class SharePointRESTData
    {
        /// <summary>
        /// Resolves a web URL to the id of its site collection, first through the shared
        /// LocalServiceCache and then with a REST call that selects only Id. Any failure is logged
        /// and reported as Guid.Empty, never thrown.
        /// </summary>
        internal static Guid GetSiteId(this string webUrl)
        {
            // The per-call request id is passed to RequestHelper and repeated in the error trace,
            // so a failed lookup can be matched with its request in the logs.
            var requestId = Guid.NewGuid();
            try
            {
                // Trimming happens before the cache key is built, so URLs that differ only by a
                // trailing slash share one cache entry.
                webUrl = webUrl.TrimEnd('/');
                var cacheKey = LocalServiceCache.BuildCacheKey("SiteId", webUrl);
                if (LocalServiceCache.Default.TryGetValue(cacheKey, out Guid siteId))
                {
                    return siteId;
                }

                // A null response makes the .Id access throw, and that lands in the catch below
                // rather than caching anything.
                siteId = RequestHelper.GetJsonRequestData<Site>(webUrl + "/_api/site?$select=Id", webUrl, false, requestId).Id;
                // Only successful lookups are stored. A failed lookup returns Guid.Empty and is
                // retried with a new request on the next call.
                LocalServiceCache.Default.Set(cacheKey, siteId);
                return siteId;
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"An Exception occurred attempting to retrieve the Site Id for the Web URL \"{webUrl}\". RequestId:{requestId} Exception Message:{e.Message}");
                // Guid.Empty is the failure value. GetListArtifactFromRestList treats an empty
                // site guid as "look it up", so a failure here leaves the artifact carrying
                // Guid.Empty.
                return Guid.Empty;
            }
        }

        /// <summary>
        /// Fetches the site with its root web expanded in one request. It has no cache and no
        /// catch, so request exceptions reach the caller.
        /// </summary>
        internal static Site GetSite(string webUrl, Guid requestId)
        {
            webUrl = webUrl.TrimEnd('/');
            var endPoint = $"{webUrl}/_api/site?" +
                            "$expand=RootWeb&" +

                            "$select=" +
                            "Id," +
                            "CurrentChangeToken," +
                            "RootWeb/Description," +
                            "RootWeb/Url," +
                            "RootWeb/Title," +
                            "RootWeb/Id," +
                            "RootWeb/WebTemplate," +
                            "RootWeb/EffectiveBasePermissions," +
                            "RootWeb/CurrentChangeToken";
            // The $select list is the last part of the endpoint, so appending ",HubSiteId" adds
            // one more selected property. This is done only when Is365 reports true for the web
            // URL.
            if (DMFUtilities.ServerUtils.Is365(webUrl))
            {
                endPoint += ",HubSiteId";
            }
            return RequestHelper.GetJsonRequestData<Site>(endPoint, webUrl, false, requestId);
        }

        /// <summary>
        /// Builds an miveRenLiteList from WebID and ListID
        /// </summary>
        public static SharePointArtifacts.miveRenLiteList GetList(string webUrl, Guid listId, Guid siteId)
        {

            // The internal overload already logs request exceptions and turns them into null. This
            // check therefore covers both a failed and an empty fetch, and the conversion below
            // returns null on its own errors too.
            var listObject = GetList(webUrl, listId);
            if (listObject == null)
            {
                return null;
            }

            // siteId is passed through unchanged. Guid.Empty makes the conversion resolve the site
            // id itself through GetSiteId.
            return GetListArtifactFromRestList(listObject, siteId);
        }

        /// <summary>
        /// Loads one list by id, selecting only the properties that the artifact conversion reads.
        /// Exceptions are logged with the request id and turned into null.
        /// </summary>
        internal static List GetList(string webUrl, Guid listId)
        {
            webUrl = webUrl.TrimEnd('/');
            var requestId = Guid.NewGuid();
            try
            {
                DMFUtilities.Trace.WriteInformation($"Retrieving List information for ListID:{listId} RequestId:{requestId}");
                // The guid'...' literal addresses the list by its id. The select and expand
                // strings are the shared ListSelectQuery and ListExpandQuery.
                var listENdPoint = $"{webUrl}/_api/web/Lists(guid'{listId}')?$select={ListSelectQuery}&$expand={ListExpandQuery}";
                return RequestHelper.GetJsonRequestData<List>(listENdPoint, webUrl, false, requestId);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"An Exception occurred attempting to retrieve List! WebUrl:{webUrl} ListId:{listId} RequestId:{requestId} Exception Message:{e.Message}");
                return null;
            }
        }

        /// <summary>
        /// The expansions let the $select paths under DefaultView, ParentWeb and RootFolder come
        /// back in the same response. GetList, GetListsEndPoint and s_listAndFieldsExpandQuery all
        /// use this string, so a change here affects all three.
        /// </summary>
        internal static readonly string ListExpandQuery = string.Join(",",
            @"DefaultView",
            @"ParentWeb",
            @"RootFolder",
            @"RootFolder/Properties");

        /// <summary>
        /// These are the properties GetListArtifactFromRestList reads, including ParentWeb/Url,
        /// DefaultViewUrl, RootFolder/ServerRelativeUrl, EffectiveBasePermissions,
        /// CurrentChangeToken, ItemCount, DefaultView/Title, the subfolder count and the metadata
        /// navigation settings. If ParentWeb/Url is dropped, the conversion throws and returns
        /// null. Dropping most others leaves the matching artifact property at its default.
        /// </summary>
        internal static readonly string ListSelectQuery = string.Join(",",
            @"BaseTemplate",
            @"BaseType",
            @"CurrentChangeToken",
            @"DefaultView",
            @"DefaultView/ServerRelativeUrl",
            @"DefaultView/Title",
            @"DefaultViewUrl",
            @"Description",
            @"EffectiveBasePermissions",
            @"EnableFolderCreation",
            @"EnableMinorVersions",
            @"EnableModeration",
            @"EnableVersioning",
            @"Hidden",
            @"ForceCheckout",
            @"Id",
            @"ItemCount",
            @"ParentWeb",
            @"ParentWeb/Id",
            @"ParentWeb/Url",
            @"RootFolder/ServerRelativeUrl",
            @"RootFolder/Properties",
            @"RootFolder/Properties/vti_x005f_foldersubfolderitemcount",
            @"RootFolder/Properties/client_x005f_MOSS_x005f_MetadataNavigationSettings",
            @"Title");

        /// <summary>
        /// Turns a batch of REST lists into artifacts and drops three kinds of list: titles in
        /// NodesToHide, base templates the server does not permit, and lists whose conversion
        /// returns null. Kept lists stay in input order.
        /// </summary>
        internal static IList<SharePointArtifacts.miveRenArtifact> GetListArtifactsFromRestLists(string webUrl, Guid siteId, IEnumerable<List> from)
        {
            // Both lookups run once, before the per-list try, so an exception from them (for
            // example an unknown webUrl in ServerCollection) is not caught here and reaches the
            // caller.
            var hiddenNodesCollection = WebServiceProcessing.NodesToHide;
            var permittedBaseTemplates = DMFUtilities.ServerCollection.Current[webUrl].ListsBaseTemplates;
            var spArtifacts = new List<SharePointArtifacts.miveRenArtifact>();

            foreach (List list in from)
            {
                try
                {
                    // The NodesToHide match uses the current culture and ignores case, so a hidden
                    // title "Style Library" also hides a list titled "style library".
                    string listTitle = list.Title;

                    // Ignore nodes in hiddenNodesCollection
                    if (hiddenNodesCollection.Contains(listTitle, StringComparer.CurrentCultureIgnoreCase))
                    {
                        DMFUtilities.Trace.WriteInformation($"List \"{listTitle}\" is in NodesToHide. Ignoring List");
                        continue;
                    }

                    // Ignore non-permitted base templates
                    string listBaseTemplate = list.BaseTemplate.ToString(CultureInfo.InvariantCulture);
                    // The base template is compared as an invariant-culture string; for example,
                    // 101 becomes "101". A template absent from the server's ListsBaseTemplates
                    // skips the list, with an information trace.
                    if (!permittedBaseTemplates.Contains(listBaseTemplate))
                    {
                        DMFUtilities.Trace.WriteInformation($@"List ""{listTitle}"" has a BaseTemplate of {listBaseTemplate} (not specified in the server ListsBaseTemplates). Ignoring List");
                        continue;
                    }

                    // siteId may be Guid.Empty here. The conversion then calls GetSiteId for each
                    // list, and the cache keeps that to one request per web.
                    var convertedList = GetListArtifactFromRestList(list, siteId);
                    // Ignore null values
                    if (convertedList == null)
                    {
                        DMFUtilities.Trace.WriteWarning($"Could not get miveRenList from Rest.List for List \"{listTitle}\". Ignoring List");
                        continue;
                    }

                    spArtifacts.Add(convertedList);
                }
                catch (Exception e)
                {
                    // The catch sits inside the loop, so one list that throws is logged and
                    // skipped while the rest of the batch is still converted.
                    DMFUtilities.Trace.WriteError($"An Exception occurred build miveRenLiteList. Exception Message:{e.Message}");
                }
            }

            return spArtifacts;
        }

        /// <summary>
        /// Maps one REST list onto a miveRenLiteList. The main work is finding the absolute URL of
        /// the list's root folder. Any exception, such as a missing ParentWeb or a default view URL
        /// of an unexpected shape, is logged and returned as null.
        /// </summary>
        internal static SharePointArtifacts.miveRenLiteList GetListArtifactFromRestList(this List list, Guid siteGuid)
        {
            try
            {
                var webUrl = list.ParentWeb.Url.TrimEnd('/');
                // Splits the web URL into the host root and the web-relative path. The branches
                // below treat a web-relative path of "/" as the root web and anything else as a
                // subweb.
                var (hostRootUrl, hostWebRelativeUrl) = DMFUtilities.UrlUtility.GetServerRelativeUrlComponents(webUrl);
                // When RootFolder has no ServerRelativeUrl, the folder name is cut from
                // DefaultViewUrl. In a root web, "/Shared Documents/Forms/AllItems.aspx" gives
                // Substring(1) = "Shared Documents/Forms/AllItems.aspx" with the first '/' at 16,
                // so the name is Substring(1, 16) = "Shared Documents".
                string defaultViewUrl = list.DefaultViewUrl;
                // The URL is chosen in priority order: RootFolder.ServerRelativeUrl appended to
                // the host root, then the subweb cut, then the root-web cut. If the view URL has
                // no further '/', IndexOf returns -1, Substring throws, and the method returns
                // null.
                string rootFolderUrl;

                // include the folder information only if the list has a rootFolder defined.
                if (!string.IsNullOrWhiteSpace(list.RootFolder?.ServerRelativeUrl))
                {
                    // This should be present for any lists where folders are available
                    rootFolderUrl = hostRootUrl.TrimEnd('/') + list.RootFolder.ServerRelativeUrl;
                }
                else if (hostWebRelativeUrl != "/")
                {
                    // Is in a subweb
                    int webRelativeSegLength = hostWebRelativeUrl.Length;
                    rootFolderUrl = $"{hostRootUrl.Trim('/')}{hostWebRelativeUrl}/{defaultViewUrl.Substring(webRelativeSegLength + 1,defaultViewUrl.Substring(webRelativeSegLength + 1).IndexOf('/'))}";
                }
                else
                {
                    // Is in root web
                    rootFolderUrl = $"{hostRootUrl.Trim('/')}{hostWebRelativeUrl}{defaultViewUrl.Substring(hostWebRelativeUrl.Length, defaultViewUrl.Substring(hostWebRelativeUrl.Length).IndexOf('/'))}";
                }

                // Converts the High and Low halves of the REST permission mask into the artifact's
                // permission value.
                var effectivePermissions = ServiceUtils.GetPermissionsFromMask(list.EffectiveBasePermissions.High, list.EffectiveBasePermissions.Low);
                var listIdGuid = list.Id;
                string listDescription = list.Description;

                // This is only needed when the caller had no site id. A GetSiteId failure yields
                // Guid.Empty again, and the artifact is built with it.
                if (siteGuid == Guid.Empty)
                    siteGuid = GetSiteId(webUrl);

                // The constructor already takes the web id, title, list id and root folder URI.
                // The initializer still sets ID, DisplayText, WebID and FullPathString explicitly,
                // and also fills the flags and REST-only values; a missing change token becomes an
                // empty string.
                var parsedList = new SharePointArtifacts.miveRenLiteList(list.ParentWeb.Id, siteGuid, webUrl, list.Title, listIdGuid, listDescription, DMFUtilities.UrlUtility.CreateUri(rootFolderUrl), list.BaseTemplate, effectivePermissions)
                {
                    EnableFolderCreation = list.EnableFolderCreation,
                    EnableMinorVersion = list.EnableMinorVersions,
                    EnableModeration = list.EnableModeration,
                    EnableVersioning = list.EnableVersioning,
                    // Specific to Artifacts
                    ID = listIdGuid,
                    DisplayText = list.Title,
                    FullPathString = rootFolderUrl,
                    RequireCheckout = list.ForceCheckout,
                    WebID = list.ParentWeb.Id,
                    // Rest Properties
                    ItemCount = list.ItemCount,
                    ChangeToken = list.CurrentChangeToken?.StringValue ?? string.Empty,
                    Children = list.BaseTemplate != 100 ? (list.RootFolder?.Properties?.SubfoldersCount ?? 0) : 0,
                    DefaultViewTitle = list.DefaultView?.Title ?? string.Empty,
                };

                // The XML setting is applied after construction. A null or blank value leaves
                // HasMetadataNavigation, HideFoldersNode and HasKeyFilters at whatever the
                // constructor set.
                SetMetadataNavigationFlags(parsedList, list.RootFolder?.Properties?.client_x005f_MOSS_x005f_MetadataNavigationSettings);

                return parsedList;
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError("An Exception occurred attempting to retrieve Lite List data from Rest.List object Exception Message:" + e.Message);
                // Callers treat null as "skip this list"; GetListArtifactsFromRestLists logs a
                // warning for it.
                return null;
            }
        }
        /// <summary>
        /// Reads the metadata navigation XML stored on the list's root folder and sets three flags
        /// from it. Parse errors are logged as warnings and never stop the list conversion.
        /// </summary>
        private static void SetMetadataNavigationFlags(SharePointArtifacts.miveRenLiteList list, string metadataNavigationSettings)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(metadataNavigationSettings)) return;
                var xRoot = System.Xml.Linq.XDocument.Parse(metadataNavigationSettings).Root;
                // This is set only after Parse succeeds, so malformed XML leaves
                // HasMetadataNavigation unchanged.
                list.HasMetadataNavigation = true;
                // Only the first FolderHierarchy element counts. A missing attribute, or a value
                // that bool.TryParse rejects, gives false; "true" and "True" both give true.
                list.HideFoldersNode = bool.TryParse(xRoot?.Descendants("FolderHierarchy")?.FirstOrDefault()?.Attribute("HideFoldersNode")?.Value, out bool hideFoldersNode) && hideFoldersNode;
                // True when any MetadataField sits under any KeyFilters element. A settings
                // document without KeyFilters gives false.
                list.HasKeyFilters = xRoot?.Descendants("KeyFilters")?.Descendants("MetadataField")?.Any() ?? false;
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteWarning($"Could not parse metadata navigation settings for list '{list.FullPathString}'. {e}");
            }
        }

        /// <summary>
        /// Uses the same expand and select as the single-list GetList, so every returned list can
        /// go through GetListArtifactsFromRestLists.
        /// </summary>
        internal static string GetListsEndPoint(string webUrl)
        {
            webUrl = webUrl.TrimEnd('/');
            return webUrl + $"/_api/web/lists?$expand={ListExpandQuery}&$select={ListSelectQuery}";
        }

        /// <summary>
        /// Gets the list's content types and its views' titles and content type ids in one request.
        /// </summary>
        internal static string GetListContentTypesEndPoint(string webUrl, string listId)
        {
            webUrl = webUrl.TrimEnd('/');
            return $"{webUrl}/_api/web/lists(guid'{listId}')?$select=Views/Title,Views/ContentTypeId,ContentTypes&$expand=ContentTypes,Views";
        }

        #region ************************** List Posting

        #region View Fields

        internal static View GetListView(string webUrl, string listId, string viewTitle, Guid requestId)
        {
            var escapedViewTitle = DMFUtilities.UrlUtility.EscapeAndEncodeUrlComponent(viewTitle);
            var endPointString = $"{webUrl}/_api/web/lists(guid'{listId}')/views/getByTitle(@t)?$expand=ViewFields&$select=Id,Title,ViewQuery,Paged,RowLimit,Scope,ViewFields,ViewFields/Items,ViewFields/SchemaXml&@t='{escapedViewTitle}'";
            return RequestHelper.GetJsonRequestData<View>(endPointString, webUrl, false, requestId);
        }

        /// <summary>
        /// Thin wrapper: fetches the REST fields named by the view and converts them. lcid becomes
        /// the locale for fields that report none.
        /// </summary>
        internal static miveRenFieldCollection GetListViewFields(string webUrl, string listId, IList<string> viewFields, int lcid, bool filterFields, Guid requestId)
        {
            var restFields = GetListViewFields(webUrl, listId, viewFields, requestId);

            return GetMiveRenFieldCollectionFromRestFields(restFields, lcid);
        }

        /// <summary>
        /// Fetches list fields with a server-side InternalName filter when possible and falls back
        /// to an unfiltered request. In both cases the result is narrowed to the requested names on
        /// the client.
        /// </summary>
        private static IList<Field> GetListViewFields(string webUrl, string listId, IList<string> viewFieldsInternalNames, Guid requestId)
        {
            try
            {
                var (endPointString, useQueryStringFilters) = GetViewFieldsEndPoint(webUrl, listId, viewFieldsInternalNames);

                // A null response or null results become an empty list, so the Count check below
                // cannot throw.
                var viewFields = RequestHelper.GetJsonRequestData<Fields>(endPointString, webUrl, false, requestId)?.results ?? new List<Field>();

                if (viewFields.Count > 0)
                {
                    // The server filter may not have been applied (for example with 40 or more
                    // names), so FilterFields still keeps only the requested names.
                    return FilterFields(viewFields, viewFieldsInternalNames);
                }

                // If no filter was used, a second request would be identical to the first, so an
                // empty answer is final and an empty list is returned.
                if (!useQueryStringFilters)
                {
                    DMFUtilities.Trace.WriteError($"Could not retrieve List Fields. RequestId:{requestId} RequestUrl:{endPointString}");
                    return new List<Field>();
                }

                DMFUtilities.Trace.WriteWarning($"RequestId:{requestId} Attempting without using query string filtering. FieldNames:{string.Join(",", viewFieldsInternalNames)} RequestUrl:{endPointString}");

                // A filtered request that found nothing is retried once without $filter, and the
                // filtering is left to FilterFields.
                return GetListViewFieldsWithoutQueryFilter(webUrl, listId, viewFieldsInternalNames, requestId);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteWarning(e.ToString());
                // Any exception also triggers the unfiltered retry. The retry runs inside the
                // catch block, so its own exceptions reach the caller.
                return GetListViewFieldsWithoutQueryFilter(webUrl, listId, viewFieldsInternalNames, requestId);
            }
        }

        /// <summary>
        /// Passing false makes GetViewFieldsEndPoint emit only $select, so every field of the list
        /// is downloaded and then narrowed locally.
        /// </summary>
        private static IList<Field> GetListViewFieldsWithoutQueryFilter(string webUrl, string listId, IList<string> viewFieldsInternalNames, Guid requestId)
        {
            var endpoint = GetViewFieldsEndPoint(webUrl, listId, viewFieldsInternalNames, false).EndPoint;
            var viewFields = RequestHelper.GetJsonRequestData<Fields>(endpoint, webUrl, false, requestId)?.results ?? new List<Field>();

            return FilterFields(viewFields, viewFieldsInternalNames);
        }

        private static IList<Field> FilterFields(IList<Field> restFields, IList<string> fieldNames)
        {
            // Fields with a blank InternalName are always dropped. Matching uses fieldNames' own
            // Contains, which for a List<string> is ordinal and case-sensitive, and the output
            // keeps the order of restFields.
            return restFields.Where(restField => !string.IsNullOrWhiteSpace(restField.InternalName) && fieldNames.Contains(restField.InternalName)).ToList();
        }

        /// <summary>
        /// Builds one miveRenField per REST field, then applies the display format and the locale
        /// rules. The output has the same count and order as the input.
        /// </summary>
        private static miveRenFieldCollection GetMiveRenFieldCollectionFromRestFields(IList<Field> restFields, int lcid)
        {
            var fields = new miveRenFieldCollection();

            foreach (var field in restFields)
            {
                // A non-blank SchemaXml is parsed by the miveRenField constructor; otherwise the
                // field is built from the individual REST properties. The view-field path selects
                // with GetListFieldsSelect(false), which does not request SchemaXml.
                var newFld = string.IsNullOrWhiteSpace(field.SchemaXml)
                    ? new miveRenField
                    {
                        Id = field.Id,
                        StaticName = field.StaticName,
                        Hidden = field.Hidden,
                        InternalName = field.InternalName,
                        DisplayName = field.Title,
                        ReadOnly = field.ReadOnlyField,
                        Sealed = field.Sealed,
                        Type = field.TypeAsString,
                        LCID = field.LCID,
                        ShowAsPercentage = field.ShowAsPercentage,
                        Indexed = field.Indexed,
                        ResultType = field.OutputType.ToString(),
                        IsPathRendered = field.IsPathRendered,
                    }
                    : new miveRenField(field.SchemaXml);

                // Apply display format which may not be in the SchemaXml
                SetFormatFromDisplayFormat(field, newFld);

                // Number, Currency and Calculated fields with a positive CurrencyLocaleId take
                // that id as their LCID, whatever else was set. A Currency field with
                // CurrencyLocaleId 1033, for example, ends with LCID 1033 even if its own LCID is
                // also set.
                if (field.CurrencyLocaleId > 0 && (field.TypeAsString.Equals("Number", StringComparison.OrdinalIgnoreCase) ||
                                                   field.TypeAsString.Equals("Currency", StringComparison.OrdinalIgnoreCase) ||
                                                   field.TypeAsString.Equals("Calculated", StringComparison.OrdinalIgnoreCase)))
                {
                    newFld.LCID = field.CurrencyLocaleId;
                }
                else if (field.LCID <= 0 && lcid > 0)
                {
                    // Other fields fall back to the caller's lcid only when the REST LCID is zero
                    // or negative and the caller's lcid is positive. A value parsed from SchemaXml
                    // is not consulted in this test.
                    newFld.LCID = lcid;
                }

                fields.Add(newFld);
            }

            return fields;
        }

        /// <summary>
        /// Copies the REST DisplayFormat into Format for date and number fields. It runs after
        /// SchemaXml parsing, so it overrides any Format the XML supplied for those types.
        /// </summary>
        private static void SetFormatFromDisplayFormat(Field field, miveRenField newFld)
        {
            if (field.TypeAsString.Equals("DateTime", StringComparison.OrdinalIgnoreCase))
            {
                // Only the exact DateTime enum value gives "DateTime". Every other DisplayFormat,
                // including an unset 0, gives "DateOnly".
                newFld.Format = field.DisplayFormat == (int)DateTimeFieldFormatType.DateTime
                    ? "DateTime"
                    : "DateOnly";
            }
            else if (field.TypeAsString.Equals("Number", StringComparison.OrdinalIgnoreCase) ||
                     field.TypeAsString.Equals("Currency", StringComparison.OrdinalIgnoreCase))
            {
                // Number and Currency fields change Format only when DisplayFormat is above
                // Automatic. It is then stored as an invariant-culture number string, and
                // otherwise Format is left as it was.
                if (field.DisplayFormat > (int)NumberFormatTypes.Automatic)
                {
                    newFld.Format = field.DisplayFormat.ToString(CultureInfo.InvariantCulture);
                }
            }
        }

        /// <summary>
        /// Static field initializers run in textual order, so these must stay below ListExpandQuery
        /// and ListSelectQuery. Placed above them, they would read null and lose the shared part.
        /// </summary>
        private static readonly string s_listAndFieldsExpandQuery = ListExpandQuery + ",Fields";
        private static readonly string s_listAndFieldsSelectQuery = ListSelectQuery + "," +
            string.Join(",",
                @"SchemaXml",
                @"Fields/Id",
                @"Fields/InternalName",
                @"Fields/Title",
                @"Fields/TypeAsString");

        /// <summary>
        /// Same single-list request as GetList, with the list's Fields (id, internal name, title,
        /// type) and the list SchemaXml added. Exceptions are logged and turned into null.
        /// </summary>
        internal static List GetListAndFieldData(string webUrl, Guid listId)
        {
            webUrl = webUrl.TrimEnd('/');
            var requestId = Guid.NewGuid();
            try
            {
                var listEndPoint = $"{webUrl}/_api/web/Lists(guid'{listId}')?$expand={s_listAndFieldsExpandQuery}&$select={s_listAndFieldsSelectQuery}";
                return RequestHelper.GetJsonRequestData<List>(listEndPoint, webUrl, false, requestId);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"An Exception occurred attempting to retrieve List! WebUrl:{webUrl} ListId:{listId} RequestId:{requestId} Exception Message:{e.Message}");
                return null;
            }
        }
        #endregion

        #region Document Posting

        #region Endpoints

        /// <summary>
        /// A null query becomes empty, and trailing '&amp;' characters are removed before the
        /// shared builder adds its own separator.
        /// </summary>
        internal static string GetRenderListDataEndpoint(string webUrl, string serverRelativeUrl, string queryString)
        {
            queryString = queryString?.TrimEnd('&') ?? "";
            return GetListPropertyByServerRelativeUrlEndpoint(webUrl, serverRelativeUrl, "RenderListData", queryString);
        }

        /// <summary>
        /// Unlike GetRenderListDataEndpoint, the query string is handed on untrimmed; the shared
        /// builder strips only leading '&amp;' characters.
        /// </summary>
        internal static string GetRenderListDataAsStreamEndpoint(string webUrl, string serverRelativeUrl, string queryString)
        {
            return GetListPropertyByServerRelativeUrlEndpoint(webUrl, serverRelativeUrl, "RenderListDataAsStream", queryString);
        }

        internal static string GetListPropertyByServerRelativeUrlEndpoint(string webUrl, string serverRelativeUrl, string property, string queryString)
        {
            property = string.IsNullOrWhiteSpace(property) || property.Equals("/") ? string.Empty : "/" + property.Trim('/');
            queryString = string.IsNullOrWhiteSpace(queryString) || queryString.Equals("&") ? string.Empty : queryString.TrimStart('&');
            var escapedUrl = DMFUtilities.UrlUtility.EscapeAndEncodeServerRelativeUrlComponent(serverRelativeUrl);

            // webUrl is used as given here, without trimming, and the URL ends with '&' even when
            // the query string is empty.
            return $"{webUrl}/_api/web/{GetListServerRelativePathSelector(DMFUtilities.ServerUtils.ServerSupportsPathSelector(webUrl))}{property}?@v='{escapedUrl}'&{queryString}";
        }
        private static string GetListServerRelativePathSelector(bool supportsPathSelector)
        {
            if (!supportsPathSelector)
                return "GetList(@v)";
            return "GetListUsingPath(DecodedUrl=@v)";
        }
        #endregion

        #region ChangeLogs

        /// <summary>
        /// Changes are serial per list per server. This means that a list on server A most likely has a different sequencing to a list on Server B.
        /// </summary>
        internal static bool ChangeTokenIsRecent(string changeToken)
        {
            // The limit is now minus 59 days, 23 hours and 50 minutes, ten minutes short of 60
            // days, taken in local time.
            var d = DateTime.Now.Subtract(new TimeSpan(59, 23, 50, 00));
            return ChangeTokenIsWithinTickLimit(changeToken, d.Ticks);
        }

        /// <summary>
        /// Returns false when the limit is not positive or when the token's tick part cannot be
        /// read, so a bad token never counts as recent.
        /// </summary>
        private static bool ChangeTokenIsWithinTickLimit(string changeToken, long tickLimit)
        {
            if (tickLimit <= 0L)
                return false;

            if (!TryGetTicksFromChangeToken(changeToken, out long tickFromChangeToken))
                return false;

            // The test is strict: a token exactly at the limit is not recent.
            return tickFromChangeToken > tickLimit;
        }

        /// <summary>
        /// Reads the tick value from a semicolon-separated change token. In the sample
        /// "1;3;&lt;guid&gt;;635890399356400000;7045" it is part 3, 635890399356400000. A null or
        /// blank token, or one with fewer than five parts, gives false and 0.
        /// </summary>
        private static bool TryGetTicksFromChangeToken(string changeToken, out long ticks)
        {
            if (string.IsNullOrWhiteSpace(changeToken))
            {
                ticks = 0L;
                return false;
            }

            // StringSplitOptions.None keeps empty parts, so "1;3;;123;9" still has five parts and
            // part 3 is "123".
            var tokenParts = changeToken.Split(new[] { ";" }, StringSplitOptions.None);
            if (tokenParts.Length < 5)
            {
                ticks = 0L;
                return false;
            }

            // Uses invariant culture with NumberStyles.Integer, so surrounding whitespace and a
            // leading sign are accepted, while a thousands separator or any non-digit text gives
            // false.
            if (!long.TryParse(tokenParts[3], NumberStyles.Integer, CultureInfo.InvariantCulture, out long parsedTicks))
            {
                ticks = 0L;
                return false;
            }

            ticks = parsedTicks;
            return true;
        }

        /// <summary>
        /// Inner changes are what we are interested in.
        /// https://msdn.microsoft.com/en-us/library/office/dn531432.aspx
        /// </summary>
        internal static bool TryGetListChanges(string webUrl, Guid listId, string changeToken, out ChangeLogs changeLogs)
        {
            webUrl = webUrl.TrimEnd('/');

            var requestId = Guid.NewGuid();
            try
            {
                /* Change token
                * The change token can be anything accepted by SharePoint,
                * But should be updated to whatever was provided by SharePoint for future requests
                * 
                * Token example: "1;3;6bdd6726-93cf-4714-a11c-c0d0e6338087;635890399356400000;7045"
                */
                var queryPostBody = string.IsNullOrWhiteSpace(changeToken)
                    ? new ChangeQuery(ChangeTokenType.List, listId, DateTime.Now.AddMinutes(-20).ToUniversalTime())
                    : new ChangeQuery(changeToken);

                // With no token, the ChangeQuery is built from the list id and a start time 20
                // minutes ago in UTC, so only recent changes come back. With a token, the server
                // continues from it.
                var listEndPoint = $"{webUrl}/_api/Web/Lists(guid'{listId}')/GetChanges()";
                // GetChanges is a POST, and the body is the ChangeQuery's string form.
                changeLogs = RequestHelper.GetJsonPostRequestData<ChangeLogs>(listEndPoint, webUrl, queryPostBody.ToString(), false, requestId);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"An Exception occurred attempting to retrieve List change data! WebUrl:{webUrl} ListId:{listId} RequestId:{requestId} Exception Message:{e.Message}");
                changeLogs = null;
                return false;
            }

            // True only when a ChangeLogs object came back. On an exception the out value is null
            // and the result is false.
            return changeLogs != null;
        }

        #endregion

        /// <summary>
        /// Checks whether a folder's ContentTypeOrder contains any content type id starting with
        /// "0x0120d5", compared without regard to case. The folder is found by list and item id
        /// when both are given, otherwise by URL.
        /// </summary>
        internal static bool FolderHasDocumentSetContentType(string webUrl, string folderServerRelativeUrl, string listId, string itemId)
        {
            var folderProps = GetFolderProperties(webUrl, folderServerRelativeUrl, listId, itemId, "ContentTypeOrder");

            // A missing response, a missing ContentTypeOrder or an empty one all give false.
            if (!FolderPropertiesHasContentTypeOrderItems(folderProps))
                return false;

            // The list has a DS content type. We should check to see if the current folder is the root.
            return folderProps.ContentTypeOrder.results
                                         .Where(ct => ct.StringValue.StartsWith("0x0120d5", StringComparison.OrdinalIgnoreCase))
                                         .Any();
        }

        /// <summary>
        /// Same check on the list's root folder. This overload of GetJsonRequestData takes no
        /// request id, and with no catch here, exceptions reach the caller.
        /// </summary>
        internal static bool RootFolderHasDocumentSetContentType(string webUrl, string listId)
        {
            webUrl = webUrl.TrimEnd('/');
            var folderProps = RequestHelper.GetJsonRequestData<FolderProperties>(webUrl + $"/_api/Web/Lists(guid'{listId}')/RootFolder?$select=ContentTypeOrder", webUrl);

            if (!FolderPropertiesHasContentTypeOrderItems(folderProps))
                return false;

            // The list has a DS content type. We should check to see if the current folder is the root.
            return folderProps.ContentTypeOrder.results
                                         .Where(ct => ct.StringValue.StartsWith("0x0120d5", StringComparison.OrdinalIgnoreCase))
                                         .Any();
        }

        /// <summary>
        /// Decides from the folder's own list item ContentTypeId, not from the folder's allowed
        /// content types as the two methods above do.
        /// </summary>
        internal static bool FolderIsDocumentSet(string webUrl, string folderServerRelativeUrl)
        {
            webUrl = webUrl.TrimEnd('/');
            // The leading '&' is needed because the query is appended after the "?@v='...'" alias.
            var listItemQueryString = "&$select=ContentTypeId";

            var folderContentTypeId = RequestHelper.GetJsonRequestData<ListItem>(GetFolderListItemWithQueryStringParameter(webUrl, folderServerRelativeUrl, listItemQueryString), webUrl);
            // A null item, or a missing or empty ContentTypeId, gives false. The prefix test
            // ignores case, so "0x0120d5..." and "0X0120D5..." both match.
            return folderContentTypeId != null
                   && folderContentTypeId.TryGetNonEmptyStringPropertyValue(nameof(SPFileSystemObjectEntryConstants.ContentTypeId), out string contentTypeId)
                   && contentTypeId.StartsWith("0X0120D5", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Looks for a custom folder content type in ContentTypeOrder: an id starting with "0x0120"
        /// but not "0x0120d5" and longer than 40 characters. The plain "0x0120" (6 characters)
        /// never qualifies.
        /// </summary>
        internal static bool FolderHasCustomFolderContentTypes(string webUrl, string folderServerRelativeUrl, string listId, string itemId)
        {
            var folderProps = GetFolderProperties(webUrl, folderServerRelativeUrl, listId, itemId, "ContentTypeOrder");

            // The folder is located as in GetFolderProperties. No ContentTypeOrder entries gives
            // false.
            if (!FolderPropertiesHasContentTypeOrderItems(folderProps))
                return false;

            // Check for custom folder content types - 0x0120 + GUID  (0x0120 0087e2b4b1c493488a26a3dc11ef7b82c7) - content types are only 0x0120 (Folder - default) and up to 0x0120d5 (DS)
            return folderProps.ContentTypeOrder.results
                                         .Where(ct => !ct.StringValue.StartsWith("0x0120d5", StringComparison.OrdinalIgnoreCase)
                                                      && ct.StringValue.StartsWith("0x0120", StringComparison.OrdinalIgnoreCase)
                                                      && ct.StringValue.Length > 40)
                                         .Any();
        }

        /// <summary>
        /// Root-folder version of the custom folder content type test. It has no catch, so request
        /// exceptions reach the caller.
        /// </summary>
        internal static bool RootFolderHasCustomFolderContentTypes(string webUrl, string listId)
        {
            webUrl = webUrl.TrimEnd('/');
            var folderProps = RequestHelper.GetJsonRequestData<FolderProperties>(webUrl + $"/_api/Web/Lists(guid'{listId}')/RootFolder?$select=ContentTypeOrder", webUrl);

            if (!FolderPropertiesHasContentTypeOrderItems(folderProps))
                return false;

            // Check for custom folder content types - 0x0120 + GUID  (0x0120 0087e2b4b1c493488a26a3dc11ef7b82c7) - content types are only 0x0120 (Folder - default) and up to 0x0120d5 (DS)
            return folderProps.ContentTypeOrder.results
                                         .Where(ct => !ct.StringValue.StartsWith("0x0120d5", StringComparison.OrdinalIgnoreCase)
                                                      && ct.StringValue.StartsWith("0x0120", StringComparison.OrdinalIgnoreCase)
                                                      && ct.StringValue.Length > 40)
                                         .Any();
        }

        /// <summary>
        /// Builds the folder request by list and item id, or by server-relative URL when either id
        /// is blank, and selects selectProps when given.
        /// </summary>
        private static FolderProperties GetFolderProperties(string webUrl, string folderServerRelativeUrl, string listId, string itemId, string selectProps)
        {
            webUrl = webUrl.TrimEnd('/');
            var endPoint = $"{webUrl}/_api/web/";
            // Both ids are needed for the id route; if either is blank the URL route is used. That
            // route ends in '&', so the $select appended below still forms a valid query.
            if (string.IsNullOrWhiteSpace(itemId) || string.IsNullOrWhiteSpace(listId))
            {
                var folderUrl = DMFUtilities.UrlUtility.EscapeAndEncodeServerRelativeUrlComponent(folderServerRelativeUrl);
                endPoint += $"{GetFolderServerRelativePathSelector(webUrl)}?@v='{folderUrl}'&";
            }
            else
            {
                // The id route ends in '?', so "$select=..." follows it directly.
                endPoint += $"Lists(guid'{listId}')/Items({itemId})/Folder?";
            }

            // With blank selectProps the URL simply ends in '&' or '?', and the full folder object
            // is returned.
            if (!string.IsNullOrWhiteSpace(selectProps))
            {
                endPoint += $"$select={selectProps}";
            }

            return RequestHelper.GetJsonRequestData<FolderProperties>(endPoint, webUrl);
        }

        /// <summary>
        /// Null-safe at every level, so any missing part of the response gives false instead of
        /// throwing.
        /// </summary>
        private static bool FolderPropertiesHasContentTypeOrderItems(FolderProperties folderProps)
        {
            return (folderProps?.ContentTypeOrder?.results != null && folderProps.ContentTypeOrder.results.Count > 0);
        }

        /// <summary>
        /// Posts to GetSharingInformation for one list item and returns the result, or null after
        /// logging when the call fails or returns nothing.
        /// </summary>
        internal static ServiceTypes.Rest.Sharing.SharingInformation GetSharingInformationForSite(string url, string itemId, string listId, string expand = "pickerSettings")
        {
            var requestId = Guid.NewGuid();
            DMFUtilities.Trace.WriteInformation($"Getting SharingInformation for site \"{url}\" \tListId:{listId} ItemId:{itemId} RequestId:{requestId}");

            try
            {
                // The web URL is derived from the item URL. The server-relative part of that URL
                // is used to find the item id when none is given.
                var webUrl = LiteServerUtils.GetWebUrlFromUrl(url);
                if (string.IsNullOrEmpty(itemId))
                {
                    // An item lookup that returns null makes .Id throw. The catch below logs that,
                    // and the method returns null.
                    itemId = TryRetrieveItemId(DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(url), webUrl).ToString();
                }

                // Both ids go through @a1 and @a2 aliases, with the list id wrapped in braces.
                // expand defaults to pickerSettings.
                var requestUrl = webUrl + "/_api/Web/Lists(@a1)/GetItemById(@a2)/GetSharingInformation?@a1='{" + listId + "}'&@a2='" + itemId + "'&$Expand=" + expand;
                // The call is a POST with an empty body.
                var sharingInformationResult = RequestHelper.GetJsonPostRequestData<ServiceTypes.Rest.Sharing.SharingInformation>(requestUrl, webUrl, "", false, requestId);

                if (sharingInformationResult != null)
                    return sharingInformationResult;

                DMFUtilities.Trace.WriteError(
                    $"GetSharingInformation request did not return a SharingInformation object! Cannot return sharing info RequestId:{requestId}");
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred while trying to get sharing information for site {url}: {e}");
            }

            return null;
        }

        /// <summary>
        /// Creates a sharing link for one list item through ShareLink and returns its URL. Every
        /// failure path logs and returns an empty string.
        /// </summary>
        internal static string GetSharingLink(string url, string itemId, string listId, ServiceTypes.SharingOptions sharingOptions, string peoplePickerInput)
        {
            var requestId = Guid.NewGuid();
            DMFUtilities.Trace.WriteInformation($"Getting SharingInformationLink for site \"{url}\" ListId:{listId} " +
                        $"ItemId:{itemId} RequestId:{requestId}");
            try
            {
                var webUrl = LiteServerUtils.GetWebUrlFromUrl(url);
                if (string.IsNullOrEmpty(itemId))
                {
                    itemId = TryRetrieveItemId(DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(url), webUrl).ToString();
                }

                var requestUrl = webUrl + "/_api/Web/Lists(@a1)/GetItemById(@a2)/ShareLink?" +
                                 "@a1='{" + listId + "}'" +
                                 "&@a2='" + itemId + "'";
                // The settings value is whatever text sharingOptions formats to, inserted without
                // quotes, so that text must itself be a JSON object.
                var requestBody = "{\"request\":{\"createLink\":true,\"settings\":" + sharingOptions + "}}";

                // peoplePickerInput is added only when membership is restricted and the input is
                // non-empty. It is inserted raw as a JSON value.
                if (sharingOptions.RestrictShareMembership && !string.IsNullOrEmpty(peoplePickerInput))
                    requestBody = "{\"request\":{\"createLink\":true,\"settings\":" + sharingOptions +
                                  ",\"peoplePickerInput\":" + peoplePickerInput + "}}";

                // A null response and a response without sharingLinkInfo are each logged
                // separately before an empty string is returned.
                var requestResult = RequestHelper.GetJsonPostRequestData<ServiceTypes.Rest.Sharing.ShareLinkData>(requestUrl, webUrl, requestBody, false, requestId);

                if (requestResult == null)
                {
                    DMFUtilities.Trace.WriteWarning(
                        $"SharingInformationLink request did not return a SharingLinkInfo Root object! " +
                        $"Cannot retrieve sharing info. RequestId:{requestId}");
                    return string.Empty;
                }

                var sharingLinkInfo = requestResult.sharingLinkInfo;

                if (sharingLinkInfo == null)
                {
                    DMFUtilities.Trace.WriteWarning($"SharingInformationLink request did not return a " +
                            $"SharingLinkInfo object! Cannot retrieve sharing info. RequestId:{requestId}");
                    return string.Empty;
                }

                DMFUtilities.Trace.WriteInformation($"Create Sharing Link. Response SharingLinkInfo: {sharingLinkInfo} " +
                    $"RequestId:{requestId}");

                return sharingLinkInfo.Url;
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred while trying to create a sharing link: {e} RequestId:{requestId}");
            }

            return string.Empty;
        }

        /// <summary>
        /// Removes one sharing link from an item. It returns true when the POST completes without
        /// an exception, and the response body is not inspected.
        /// </summary>
        internal static bool UnshareLink(string url, string itemId, string listId, int linkKind, string shareId)
        {
            var requestId = Guid.NewGuid();
            DMFUtilities.Trace.WriteInformation($"Removing sharing link {shareId} from \"{url}\" ListId:{listId} ItemId:{itemId} RequestId:{requestId}");
            try
            {
                var webUrl = LiteServerUtils.GetWebUrlFromUrl(url);
                if (string.IsNullOrEmpty(itemId))
                {
                    itemId = TryRetrieveItemId(DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(url), webUrl).ToString();
                }

                var requestUrl = webUrl + "/_api/Web/Lists(@a1)/GetItemById(@a2)/UnshareLink?" +
                                 "@a1='{" + listId + "}'" +
                                 "&@a2='" + itemId + "'";
                // With linkKind 2 and shareId "abc", the body is {"linkKind":2,"shareId":"abc"}.
                // The doubled braces in the interpolated string produce the literal { and }.
                var json = $"{{\"linkKind\":{linkKind},\"shareId\":\"{shareId}\"}}";
                RequestHelper.GetJsonPostRequestData<EmptyRestResponseObject>(requestUrl, webUrl, json, false, requestId);
                return true;
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred while trying to remove a sharing link: {e} RequestId:{requestId}");
            }

            return false;
        }

        #region EndPoints

        internal static readonly string ListItemAllFieldsQueryStringForFiles =
            @"&$expand=FieldValuesForEdit,File/Versions,File/CheckedOutByUser,ContentType,ParentList" +
            @"&$select=" +
            string.Join(",",
                @"ContentType/Id",
                @"ContentType/Name",
                @"EffectiveBasePermissions",
                @"FieldValuesForEdit",
                @"File/Versions",
                @"File/Versions/VersionLabel",
                @"FileDirRef",
                @"FileLeafRef",
                @"FileRef",
                @"Id",
                @"ParentList/Id");

        /// <summary>
        /// Folder variant of the query above. It omits every File expansion and selection and keeps
        /// the same item fields.
        /// </summary>
        internal static readonly string ListItemAllFieldsQueryStringForFolders =
            @"&$expand=FieldValuesForEdit,ContentType,ParentList" +
            @"&$select=" +
            string.Join(",",
                @"ContentType/Id",
                @"ContentType/Name",
                @"EffectiveBasePermissions",
                @"FieldValuesForEdit",
                @"FileDirRef",
                @"FileLeafRef",
                @"FileRef",
                @"Id",
                @"ParentList/Id");

        /// <summary>
        /// Targets a file's ListItemAllFields. queryString is appended as-is, so it must start with
        /// '&amp;' or be empty.
        /// </summary>
        internal static string GetFileListItemWithQueryStringParameter(string webUrl, string serverRelativeFileUrl, string queryString)
        {
            return GetFilePropertyWithQueryStringParameter(webUrl, serverRelativeFileUrl, "ListItemAllFields", queryString);
        }

        private static string GetFilePropertyWithQueryStringParameter(string webUrl, string serverRelativeFileUrl, string propertyName, string queryString)
        {
            webUrl = webUrl.TrimEnd('/');
            var property = string.IsNullOrWhiteSpace(propertyName) ? "" : "/" + propertyName.TrimStart('/');
            var escapedUrl = DMFUtilities.UrlUtility.EscapeAndEncodeServerRelativeUrlComponent(serverRelativeFileUrl);

            // The query string follows the alias with no separator added, so callers supply their
            // own leading '&'.
            return $"{webUrl}/_api/web/{GetFileServerRelativePathSelector(webUrl)}{property}?@v='{escapedUrl}'{queryString}";
        }

        internal static string ListItemAllFieldsEndPointForFiles(string webUrl, string serverRelativeFileUrl)
        {
            webUrl = webUrl.TrimEnd('/');
            return GetFileListItemWithQueryStringParameter(webUrl, serverRelativeFileUrl, ListItemAllFieldsQueryStringForFiles);
        }

        /// <summary>
        /// Same target as ListItemAllFieldsEndPointForFiles, but it also selects the checked-out
        /// user's Title and Id, which the shared file query only expands.
        /// </summary>
        internal static string ListItemAllFieldsEndPointForFilesWithCheckout(string webUrl, string serverRelativeFileUrl)
        {
            webUrl = webUrl.TrimEnd('/');
            var associatedRequest = @"FieldValuesForEdit,File/Versions,File/CheckedOutByUser,ContentType,ParentList";
            var expand = $@"&$expand={associatedRequest}";
            var select = string.Join(",",
                @"FieldValuesForEdit",
                @"File/Versions",
                @"File/Versions/VersionLabel",
                @"File/CheckedOutByUser",
                @"File/CheckedOutByUser/Title",
                @"File/CheckedOutByUser/Id",
                @"ContentType/Name",
                @"ContentType/Id",
                @"ParentList/Id",
                @"FileDirRef",
                @"FileLeafRef",
                @"FileRef",
                @"EffectiveBasePermissions",
                @"Id");
            var queryStringForFilesWithCheckout = $"{expand}&$select={select}";

            return GetFileListItemWithQueryStringParameter(webUrl, serverRelativeFileUrl, queryStringForFilesWithCheckout);
        }

        /// <summary>
        /// Returns a file property endpoint with no query string at all.
        /// </summary>
        internal static string GetFilePropertyByServerRelativeUrl(string webUrl, string serverRelativeUrl, string property)
        {
            webUrl = webUrl.TrimEnd('/');
            return GetFilePropertyWithQueryStringParameter(webUrl, serverRelativeUrl, property, string.Empty);
        }

        /// <summary>
        /// The server check runs on each call; the bool overload below maps its answer to a
        /// selector.
        /// </summary>
        private static string GetFileServerRelativePathSelector(string webUrl)
        {
            return GetFileServerRelativePathSelector(DMFUtilities.ServerUtils.ServerSupportsPathSelector(webUrl));
        }
        private static string GetFileServerRelativePathSelector(bool supportsPathSelector)
        {
            if (!supportsPathSelector)
                return "GetFileByServerRelativeUrl(@v)";
            return "GetFileByServerRelativePath(DecodedUrl=@v)";
        }

        private static string GetFolderServerRelativePathSelector(string webUrl)
        {
            return GetFolderServerRelativePathSelector(DMFUtilities.ServerUtils.ServerSupportsPathSelector(webUrl));
        }

        /// <summary>
        /// Folder counterpart of the file selector: the path-based form when supported, otherwise
        /// the older URL form.
        /// </summary>
        private static string GetFolderServerRelativePathSelector(bool supportsPathSelector)
        {
            if (!supportsPathSelector)
                return "GetFolderByServerRelativeUrl(@v)";
            return "GetFolderByServerRelativePath(DecodedUrl=@v)";
        }

        internal static string GetFolderListItemWithQueryStringParameter(string webUrl, string serverRelativeUrl, string queryString)
        {
            return GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, serverRelativeUrl, "ListItemAllFields") + queryString;
        }

        internal static string GetFolderPropertyByServerRelativeUrlEndpoint(this string webUrl, string serverRelativeUrl, string propertyName)
        {
            webUrl = webUrl.TrimEnd('/');
            string propertyQueryString = string.IsNullOrWhiteSpace(propertyName) ? "" : "/" + propertyName.TrimStart('/');
            var escapedUrl = DMFUtilities.UrlUtility.EscapeAndEncodeServerRelativeUrlComponent(serverRelativeUrl);

            return $"{webUrl}/_api/web/{GetFolderServerRelativePathSelector(webUrl)}{propertyQueryString}?@v='{escapedUrl}'";
        }

        /// <summary>
        /// With an empty property name, the endpoint addresses the folder itself.
        /// </summary>
        internal static string GetFolderByServerRelativeUrlEndpoint(string webUrl, string serverRelativeUrl)
        {
            return GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, serverRelativeUrl, string.Empty);
        }

        /// <summary>
        /// Both forms create the folder and return only the new folder's list item Id. The path
        /// form passes overwrite=false explicitly.
        /// </summary>
        internal static string AddNewFolderEndPoint(string webUrl, string serverRelativeUrl)
        {
            webUrl = webUrl.TrimEnd('/');

            var escapedUrl = DMFUtilities.UrlUtility.EscapeAndEncodeServerRelativeUrlComponent(serverRelativeUrl);

            if (!DMFUtilities.ServerUtils.ServerSupportsPathSelector(webUrl))
                return $"{webUrl}/_api/web/folders/add(@v)?@v='{escapedUrl}'&$expand=ListItemAllFields&$select=ListItemAllFields/Id";
            return $"{webUrl}/_api/web/folders/addUsingPath(DecodedUrl=@v,overwrite=false)?@v='{escapedUrl}'&$expand=ListItemAllFields&$select=ListItemAllFields/Id";
        }

        /// <summary>
        /// Guesses file or folder from the last segment: "/sites/a/doc.docx" has its last '.' after
        /// its last '/', so it is treated as a file. "/sites/a.b/folder" and "/sites/a/folder" are
        /// treated as folders, since with no '.' the index is -1.
        /// </summary>
        internal static string GetUnknownItemServerRelativePathSelector(string webUrl, string url)
        {
            var lastPeriodPos = url.LastIndexOf(".", StringComparison.OrdinalIgnoreCase);
            var lastFwdSlashPos = url.LastIndexOf("/", StringComparison.OrdinalIgnoreCase);

            if (lastPeriodPos <= lastFwdSlashPos)
                return GetFolderServerRelativePathSelector(webUrl);
            return GetFileServerRelativePathSelector(webUrl);
        }

        /// <summary>
        /// Addresses the file itself, with no sub-property, plus an optional query that starts with
        /// '&amp;'.
        /// </summary>
        internal static string GetFileByServerRelativeUrlWithQueryStringParameter(string webUrl, string serverRelativeFileUrl, string queryString)
        {
            return GetFilePropertyWithQueryStringParameter(webUrl, serverRelativeFileUrl, string.Empty, queryString);
        }

        /// <summary>
        /// The file's list item without any $expand or $select, so the server's default properties
        /// come back.
        /// </summary>
        internal static string GetFileListItemAllFieldsBasic(string webUrl, string serverRelativeFileUrl)
        {
            return GetFileListItemWithQueryStringParameter(webUrl, serverRelativeFileUrl, "");
        }

        /// <summary>
        /// File properties with every version's creator, label, date, size and URL, plus the
        /// current ModifiedBy user's title and login.
        /// </summary>
        internal static string GetFileByServerRelativeUrlVersionsWithTimeCreated(this string webUrl, string serverRelativeFileUrl)
        {
            var queryStringForVersions = "&$expand=Versions,Versions/CreatedBy,ModifiedBy" +
                                         "&$select=TimeCreated,ModifiedBy/Title,ModifiedBy/LoginName,UIVersionLabel,CheckInComment,ServerRelativeUrl,Length,Versions/CreatedBy/LoginName,Versions/CreatedBy/Title,Versions/VersionLabel,Versions/Created,Versions/IsCurrentVersion,Versions/CheckInComment,Versions/Size,Versions/Url";

            return GetFileByServerRelativeUrlWithQueryStringParameter(webUrl, serverRelativeFileUrl, queryStringForVersions);
        }

        /// <summary>
        /// Expands only ModifiedBy and leaves every other property at the server default.
        /// </summary>
        internal static string GetFileByServerRelativeUrlVersionsModifiedByExpanded(this string webUrl, string serverRelativeFileUrl)
        {
            return GetFileByServerRelativeUrlWithQueryStringParameter(webUrl, serverRelativeFileUrl, "&$expand=ModifiedBy");
        }

        /// <summary>
        /// Calls the list item's GetWOPIFrameUrl method through the file's ListItemAllFields.
        /// </summary>
        internal static string GetFileByServerRelativeUrlWopiFrame(string webUrl, string serverRelativeFileUrl)
        {
            return GetFilePropertyWithQueryStringParameter(webUrl, serverRelativeFileUrl, "ListItemAllFields/GetWOPIFrameUrl(3)", string.Empty);
        }
        /// <summary>
        /// Same version data as GetFileByServerRelativeUrlVersionsWithTimeCreated, without
        /// ModifiedBy and Versions/Url.
        /// </summary>
        internal static string GetFileByServerRelativeUrlWithoutUserFields(string webUrl, string serverRelativeFileUrl)
        {
            var queryStringForVersionsNoUser = "&$expand=Versions,Versions/CreatedBy" +
                                               "&$select=TimeCreated,UIVersionLabel,CheckInComment,ServerRelativeUrl,Length,Versions/CreatedBy/LoginName,Versions/CreatedBy/Title,Versions/VersionLabel,Versions/Created,Versions/IsCurrentVersion,Versions/CheckInComment,Versions/Size";

            return GetFileByServerRelativeUrlWithQueryStringParameter(webUrl, serverRelativeFileUrl, queryStringForVersionsNoUser);
        }
        #endregion

        #endregion

        #region Tree View

        #region EndPoints

        /// <summary>
        /// Property bag of the list's root folder.
        /// </summary>
        internal static string GetTreeViewNodeProperties(string webUrl, string listId)
        {
            webUrl = webUrl.TrimEnd('/');
            var requestString = $"{webUrl}/_api/web/lists(guid'{listId}')/RootFolder/Properties";
            return requestString;
        }

        /// <summary>
        /// Titles, HtmlSchemaXml and the default-view flag of every view of the list.
        /// </summary>
        internal static string GetViews(string webUrl, string listId)
        {
            webUrl = webUrl.TrimEnd('/');
            return $"{webUrl}/_api/Web/Lists(guid'{listId}')/Views?$select=Title,HtmlSchemaXml,DefaultView";
        }

        /// <summary>
        /// https://msdn.microsoft.com/en-us/library/office/dn450841.aspx
        /// </summary>
        private static (string EndPoint, bool UseQueryStringFilter) GetViewFieldsEndPoint(string webUrl, string listId, ICollection<string> viewFieldsInternalNames, bool useQueryStringFilters = true)
        {
            // Builds the list fields URL with $select and, when possible, an OR filter on
            // InternalName. It returns whether the filter was used, so GetListViewFields knows a
            // retry without it would differ.
            var fieldsOfInterest = GetListFieldsSelect(false);
            var selectString = "?$select=" + fieldsOfInterest;

            var filterString = string.Empty;
            var queryStringFilters = string.Empty;
            // If we have too many fields (over 40) we cannot use the filter query string parameter
            if (useQueryStringFilters && viewFieldsInternalNames.Count < 40)
            {
                // For ["Title", "Created"] the builder produces " or InternalName eq 'Title' or
                // InternalName eq 'Created'"; the leading " or " is cut below. Names are inserted
                // without escaping.
                StringBuilder sb = new StringBuilder();
                foreach (var viewFieldsInternal in viewFieldsInternalNames)
                {
                    sb.Append(" or InternalName eq '" + viewFieldsInternal + "'");
                }
                filterString = sb.ToString();

                // With no names the string stays empty, and the filter is then left out below.
                if (filterString.StartsWith(" or "))
                    filterString = filterString.Remove(0, " or ".Length);

                queryStringFilters = "&$filter=" + filterString;
            }

            webUrl = webUrl.TrimEnd('/');
            const int MaxRequestUrlLength = 2048; // This is the factual limit for IE; Windows Azure web site limit. 
            // The estimate counts only the escaped select and filter text plus their two keys,
            // with commas, slashes and quotes counted unescaped. The web URL and the path are not
            // included.
            var fieldsOfInterestLength =
                "?$select=".Length +
                "&$filter=".Length +
                 Uri.EscapeDataString(fieldsOfInterest).Replace("%2C", ",").Replace("%2F", "/").Length +
                 Uri.EscapeDataString(filterString).Replace("%2C", ",").Replace("%2F", "/").Replace("%27", "'").Length;

            var endPoint = webUrl + $"/_api/web/lists(guid'{listId}')/fields" + selectString;

            // The filter is used only when it is non-empty and the estimate is under 2048. An
            // empty name list therefore returns every field of the list.
            var canUseQueryStringFilters = (filterString.Length > 0 && fieldsOfInterestLength < MaxRequestUrlLength);
            if (canUseQueryStringFilters)
            {
                endPoint += queryStringFilters;
            }
            return (endPoint, canUseQueryStringFilters);
        }

        /// <summary>
        /// Most of these properties feed GetMiveRenFieldCollectionFromRestFields and
        /// SetFormatFromDisplayFormat; a property dropped here arrives unset there.
        /// </summary>
        private static string GetListFieldsSelect(bool includeSchema)
        {
            // ID
            // StaticName
            // Internal Name
            // Hidden
            // Indexed
            // Result Type -- getting from OutputType
            // Source ID
            // Sealed
            // Is Path Rendered
            // Is List Schema Root
            // Display Name
            // Read Only
            // Use LCID
            // Format
            // AuthoringInfo Use Percent
            // Show As Percent
            // Type - Maps to SP.Client.FieldType -- https://msdn.microsoft.com/en-us/library/office/microsoft.sharepoint.client.fieldtype.aspx
            var selectString = "CurrencyLocaleId,DisplayFormat,Format,Hidden,Id,Indexed,InternalName,IsPathRendered,OutputType,ReadOnlyField,Sealed,ShowAsPercentage,StaticName,Title,TypeAsString";
            // SchemaXml is added only on request. The shown field path passes false.
            if (includeSchema)
            {
                selectString += ",SchemaXml";
            }
            return selectString;
        }
        #endregion
        #endregion

        /// <summary>
        /// Addresses the file of a list item by list id and item id. The query starts with
        /// "$expand" because it follows '?' directly, and webUrl is used untrimmed.
        /// </summary>
        internal static string GetFileByListIdWithoutUserFields(string webUrl, Guid listId, int itemId)
        {
            var queryStringForVersionsNoUser = "$expand=Versions,Versions/CreatedBy" +
                "&$select=TimeCreated,UIVersionLabel,CheckInComment,ServerRelativeUrl,Length,Versions/CreatedBy/LoginName,Versions/CreatedBy/Title,Versions/VersionLabel,Versions/Created,Versions/IsCurrentVersion,Versions/CheckInComment,Versions/Size";
            return $"{webUrl}/_api/Web/Lists(guid'{listId}')/Items({itemId})/File?{queryStringForVersionsNoUser}";
        }

        /// <summary>
        /// Surrounding braces are stripped, so "{abc}" and "abc" give the same GetFileById('abc')
        /// URL.
        /// </summary>
        internal static string GetFileByIdWithoutUserFields(string webUrl, string uniqueId)
        {
            var queryStringForVersionsNoUser = "$expand=Versions,Versions/CreatedBy" +
                "&$select=TimeCreated,UIVersionLabel,CheckInComment,ServerRelativeUrl,Length,Versions/CreatedBy/LoginName,Versions/CreatedBy/Title,Versions/VersionLabel,Versions/Created,Versions/IsCurrentVersion,Versions/CheckInComment,Versions/Size";

            return $"{webUrl}/_api/web/GetFileById('{uniqueId.TrimStart('{').TrimEnd('}')}')?{queryStringForVersionsNoUser}";
        }

        /// <summary>
        /// Returns only the item id. A null item response makes .Id throw, and that reaches the
        /// caller.
        /// </summary>
        internal static int TryRetrieveItemId(string serverRelativeUrl, string webUrl)
        {
            return TryRetrieveItem(serverRelativeUrl, webUrl).Id;
        }

        /// <summary>
        /// Fetches the folder's list item and returns its Id. There is no null check, so a null
        /// response throws to the caller.
        /// </summary>
        internal static int TryRetrieveFolderListItemId(string folderServerRelativeUrl, string webUrl)
        {
            webUrl = webUrl.TrimEnd('/');
            var itemRootObject = RequestHelper.GetJsonRequestData<ListItemRootObject>(GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, folderServerRelativeUrl, "ListItemAllFields"), webUrl, false, Guid.NewGuid());

            return itemRootObject.Id;
        }

        /// <summary>
        /// Finds the list item behind a file or folder URL, using the extension heuristic of
        /// GetUnknownItemServerRelativePathSelector, and selects only Id and UniqueId.
        /// </summary>
        internal static ListItemRootObject TryRetrieveItem(string serverRelativeUrl, string webUrl)
        {
            webUrl = webUrl.TrimEnd('/');
            var escapedUrl = DMFUtilities.UrlUtility.EscapeAndEncodeServerRelativeUrlComponent(serverRelativeUrl);

            // Get item for Document
            var endpointForItem = $"{webUrl}/_api/web/{GetUnknownItemServerRelativePathSelector(webUrl, serverRelativeUrl)}/ListItemAllFields?@v='{escapedUrl}'&$select=Id,UniqueId";
            // May return null. This method has no catch, so request exceptions also reach the
            // caller.
            var itemRootObject = RequestHelper.GetJsonRequestData<ListItemRootObject>(endpointForItem, webUrl, false, Guid.NewGuid());

            return itemRootObject;
        }

        /// <summary>
        /// The caller states whether the path is a folder or a file, instead of relying on the
        /// extension heuristic that TryRetrieveItem uses.
        /// </summary>
        internal static Guid GetListIdFromItemPath(string webUrl, string serverRelativeUrl, bool isFolder)
        {
            webUrl = webUrl.TrimEnd('/');
            var pathSelector = isFolder ? GetFolderServerRelativePathSelector(webUrl) : GetFileServerRelativePathSelector(webUrl);
            var escapedUrl = DMFUtilities.UrlUtility.EscapeAndEncodeServerRelativeUrlComponent(serverRelativeUrl);

            // Walks from the item to its parent list in one request and selects only the id.
            var endpointForListItem = $"{webUrl}/_api/web/{pathSelector}/ListItemAllFields/ParentList?$select=ID,Id&@v='{escapedUrl}'";
            var list = RequestHelper.GetJsonRequestData<List>(endpointForListItem, webUrl, false, Guid.NewGuid());
            // A null response makes .Id throw to the caller.
            return list.Id;
        }

        #endregion
    }
}
