using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.Rest.Rldas;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.SharePoint.WebServices.Core;
using Microsoft.SharePoint.Client;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Xml;
using System.Xml.Linq;
using BasePermissions = Microsoft.SharePoint.Client.BasePermissions;
using Folder = RallaVik.DMF.ServiceTypes.Rest.Folder;
using List = Microsoft.SharePoint.Client.List;
using ListItem = Microsoft.SharePoint.Client.ListItem;
using View = Microsoft.SharePoint.Client.View;
using RestListItem = RallaVik.DMF.ServiceTypes.Rest.ListItem;


namespace RallaVik.DMF.LocalService.Utilities
{
    /// <summary>
    /// Class holding functions to allow for consuming data from endpoints specific to rallavik
    /// </summary>
    public partial class LiteServerUtils
    {
        /// <summary>
        /// Convert the BasePermissions in a microsoft.sharepoint.client.clientobject to an SPBasePermissions value
        /// </summary>
        /// <param name="itemPermissions"></param>
        /// <returns></returns>
        public static SPBasePermissions ConvertPermissions(BasePermissions itemPermissions)
        {
            // Each PermissionKind checked below is ORed into the result as the matching
            // SPBasePermissions flag. Any kind not listed here is dropped, so an item with only
            // unlisted rights maps to EmptyMask.
            SPBasePermissions retPermissions = SPBasePermissions.EmptyMask;

            if (itemPermissions.Has(PermissionKind.AddListItems))
            {
                retPermissions |= SPBasePermissions.AddListItems;
            }

            if (itemPermissions.Has(PermissionKind.ApproveItems))
            {
                retPermissions |= SPBasePermissions.ApproveItems;
            }

            if (itemPermissions.Has(PermissionKind.DeleteListItems))
            {
                retPermissions |= SPBasePermissions.DeleteListItems;
            }

            if (itemPermissions.Has(PermissionKind.EditListItems))
            {
                retPermissions |= SPBasePermissions.EditListItems;
            }

            if (itemPermissions.Has(PermissionKind.EnumeratePermissions))
            {
                retPermissions |= SPBasePermissions.EnumeratePermissions;
            }

            if (itemPermissions.Has(PermissionKind.ManageLists))
            {
                retPermissions |= SPBasePermissions.ManageLists;
            }

            if (itemPermissions.Has(PermissionKind.ManagePermissions))
            {
                retPermissions |= SPBasePermissions.ManagePermissions;
            }

            if (itemPermissions.Has(PermissionKind.Open))
            {
                retPermissions |= SPBasePermissions.Open;
            }

            if (itemPermissions.Has(PermissionKind.OpenItems))
            {
                retPermissions |= SPBasePermissions.OpenItems;
            }

            if (itemPermissions.Has(PermissionKind.ViewListItems))
            {
                retPermissions |= SPBasePermissions.ViewListItems;
            }

            if (itemPermissions.Has(PermissionKind.ViewVersions))
            {
                retPermissions |= SPBasePermissions.ViewVersions;
            }

            if (itemPermissions.Has(PermissionKind.DeleteVersions))
            {
                retPermissions |= SPBasePermissions.DeleteVersions;
            }

            if (itemPermissions.Has(PermissionKind.CreateAlerts))
            {
                retPermissions |= SPBasePermissions.CreateAlerts;
            }

            return retPermissions;
        }

        /// <summary>
        /// Gets a folder object from SharePoint
        /// </summary>
        /// <param name="webUrl">The web URL that contains the folder</param>
        /// <param name="folderServerRelativeUrl">The server relative URL of the folder</param>
        /// <returns>A populated folder object</returns>
        public static miveRenFolder GetFolderByServerRelativeUrl(string webUrl, string folderServerRelativeUrl)
        {
            webUrl = webUrl.TrimEnd('/');
            var restFolderSelectionEndPoint = SharePointRESTData.GetFolderByServerRelativeUrlEndpoint(webUrl, folderServerRelativeUrl);
            return GetFolderByRestEndPoint(webUrl, restFolderSelectionEndPoint);
        }

        /// <summary>
        /// Gets a folder object from SharePoint
        /// </summary>
        /// <param name="webUrl">The URL of the web that contains the folder</param>
        /// <param name="listId">The ID of the list in which the folder is found</param>
        /// <param name="listItemId">The ID of the list item that represents the folder</param>
        /// <returns>A populated folder from SharePoint</returns>
        public static miveRenFolder GetFolderById(string webUrl, Guid listId, int listItemId)
        {
            webUrl = webUrl.TrimEnd('/');
            // The list item id is placed in quotes inside items(...), and the final "/Folder"
            // segment turns the item request into a request for its folder.
            var restFolderSelectionEndPoint = $"{webUrl}/_api/lists(guid'{listId}')/items('{listItemId}')/Folder";
            return GetFolderByRestEndPoint(webUrl, restFolderSelectionEndPoint);
        }

        /// <summary>
        /// Gets a miveRenFolder object for the folder at the location determined by the parameter
        /// </summary>
        /// <param name="webUrl">The URL of the web that contains the folder</param>
        /// <param name="restFolderSelectionEndPoint">The rest API endpoint that identifies the folder and returns it</param>
        /// <returns>A miveRenFolder object populated with folder information</returns>
        private static miveRenFolder GetFolderByRestEndPoint(string webUrl, string restFolderSelectionEndPoint)
        {
            // One correlation id is used for this whole request so the trace entries for it can be
            // matched up.
            var correlationId = Guid.NewGuid();
            try
            {
                var siteId = SharePointRESTData.GetSiteId(webUrl.TrimEnd('/'));
                // Both $expand and $select are appended to the same endpoint, so the expand part
                // picks "&" when the endpoint already carries a query string and "?" otherwise;
                // the select part always starts with "&" because the expand part has already
                // opened the query.
                var expand = (restFolderSelectionEndPoint.Contains("?") ? "&" : "?") + "$expand=" + string.Join(",", new string[]{"Properties", "ListItemAllFields", "ListItemAllFields/ParentList", "ListItemAllFields/ParentList/ParentWeb" });
                var select = "&$select=" + string.Join(",", new string[] { "Id", "Name", "UniqueId", "ServerRelativeUrl", "Properties", "ListItemAllFields/EffectiveBasePermissions", "ListItemAllFields/ContentTypeId", "ListItemAllFields/Id", "ListItemAllFields/UniqueId",  "ListItemAllFields/ParentList/Id", "ListItemAllFields/ParentList/Title", "ListItemAllFields/ParentList/ParentWeb/Id"});
                // Uninit and SP2013 servers are asked only for the base field set. Every other
                // build also selects the subfolder item count property and the parent list's
                // CurrentChangeToken, so on those two builds Children comes back from the base
                // fields alone and ChangeToken falls back to an empty string.
                switch (DMFUtilities.ServerCollection.GetServerBuildType(webUrl))
                {
                    case ServerBuildType.Uninit:
                    case ServerBuildType.SP2013:
                        break;
                    default:
                        select += ",Properties/vti_x005f_foldersubfolderitemcount,ListItemAllFields/ParentList/CurrentChangeToken";
                        break;
                }
                restFolderSelectionEndPoint += expand + select;
                var folder = RequestHelper.GetJsonRequestData<Folder>(restFolderSelectionEndPoint, webUrl, false, correlationId);
                // A missing ListItemAllFields or ParentList in the response makes the lines below
                // throw; the catch logs the web URL and the final endpoint and then rethrows, so
                // callers still see the failure.
                var listItem = folder.ListItemAllFields;
                var parentList = folder.ListItemAllFields.ParentList;
                var parentWeb = parentList.ParentWeb;
                // With no EffectiveBasePermissions in the response the folder gets EmptyMask, so
                // the caller sees no rights rather than an error.
                var permissions = listItem.EffectiveBasePermissions == null ? SPBasePermissions.EmptyMask : ServiceUtils.GetPermissionsFromMask(listItem.EffectiveBasePermissions.High, listItem.EffectiveBasePermissions.Low);
                var serverUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(webUrl).TrimEnd('/');
                // Document set content type ids are matched on the "0x0120d520" prefix without
                // regard to case. The folder's UniqueId is preferred for ID, and the list item's
                // UniqueId is used only when the folder's is Guid.Empty.
                return new miveRenFolder
                {
                    DisplayText = folder.Name,
                    ISDocSet = listItem.ContentTypeId.StartsWith("0x0120d520", StringComparison.OrdinalIgnoreCase),
                    ID = folder.UniqueId != Guid.Empty ? folder.UniqueId : listItem.UniqueId,
                    ItemId = listItem.Id.ToString(CultureInfo.InvariantCulture),
                    FullPathString = serverUrl + folder.ServerRelativeUrl,
                    ListID = parentList.Id,
                    ListName = parentList.Title,
                    SiteID = siteId,
                    WebID = parentWeb.Id,
                    Children = folder.Properties.SubfoldersCount,
                    EffectiveBasePermissions = permissions,
                    ChangeToken = parentList.CurrentChangeToken?.StringValue ?? string.Empty
                };
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception occured trying to get folder at WebUrl:{webUrl} EndPoint:{restFolderSelectionEndPoint} {ex.ToString()}");
                throw;
            }
        }

        /// <summary>
        /// Gets a folder object from SharePoint
        /// </summary>
        /// <param name="webUrl">The web URL of the module that contains the folder</param>
        /// <param name="listId">The ID of the list containing the folder</param>
        /// <param name="fullUrl">The full URL path of the folder</param>
        /// <returns>A populated folder object</returns>
        public static miveRenFolder GetFolder(string webUrl, Guid listId, string fullUrl)
        {
            using (var ctx = new miveRenClientContext(webUrl, false))
            {
                var relativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(fullUrl);
                var site = ctx.Site;
                var web = ctx.Web;
                var list = web.Lists.GetById(listId);
                // Servers that support the path selector get ResourcePath.FromDecodedUrl, which
                // takes the decoded relative URL; the older string overload is used for the rest.
                var folder = DMFUtilities.ServerUtils.ServerSupportsPathSelector(webUrl) ? web.GetFolderByServerRelativePath(ResourcePath.FromDecodedUrl(relativeUrl)) : web.GetFolderByServerRelativeUrl(relativeUrl);
                // Only these properties are requested, so the single ExecuteQuery below fills them
                // all; reading any other property on these objects afterwards is not supported by
                // this load.
                ctx.Load(site, s => s.Id);
                ctx.Load(web, w => w.CurrentUser, w => w.Id);
                ctx.Load(list, l => l.Title, l => l.Id);
                ctx.Load(folder, f => f.ListItemAllFields, f => f.Name);

                ctx.ExecuteQuery();

                var aggregateListItem = folder.ListItemAllFields;
                // A missing ContentTypeId field leaves an empty string, so ISDocSet is then false
                // rather than the call throwing.
                var contentTypeId = aggregateListItem.FieldValues.ContainsKey("ContentTypeId") ? aggregateListItem.FieldValues["ContentTypeId"].ToString() : string.Empty;

                var vm = new miveRenFolder()
                {
                    DisplayText = folder.Name,
                    ID = !aggregateListItem.FieldValues.ContainsKey("UniqueId") || !Guid.TryParse(aggregateListItem.FieldValues["UniqueId"]?.ToString(), out Guid uniqueId) ? (!aggregateListItem.FieldValues.ContainsKey("GUID") || !Guid.TryParse(aggregateListItem.FieldValues["GUID"]?.ToString(), out uniqueId)) ? Guid.Empty : uniqueId : uniqueId,
                    ItemId = aggregateListItem.Id.ToString(CultureInfo.InvariantCulture),
                    FullPathString = fullUrl,
                    ListID = list.Id,
                    ListName = list.Title,
                    SiteID = site.Id,
                    WebID = web.Id,
                    ISDocSet = contentTypeId.StartsWith("0x0120d520", StringComparison.OrdinalIgnoreCase),
                    ContentTypeId = contentTypeId
                };

                return vm;
            }
        }

        /// <summary>
        /// Method to retrieve root sub folders from a SharePoint web for consumption by the UI
        /// </summary>
        /// <param name="webUrl">The URL of the web that contains the folders</param>
        /// <param name="listId">The list ID that contains the subfolders that are being requested</param>
        /// <param name="showAll">Flag indicating whether subfolders should be returned or just doc libraries whose permissions and templates were filtered according to settings</param>
        /// <returns>a populated folder object</returns>
        internal static List<miveRenFolder> GetRootFolderSubFolders(string webUrl, Guid listId, bool showAll)
        {
            // Passing an empty folder URL selects the list's root folder, and an empty filter
            // places no restriction on names.
            return GetSubFolders(webUrl, listId, showAll, string.Empty, string.Empty);
        }

        /// <summary>
        /// Method to retrieve root sub folders from a SharePoint web for consumption by the UI
        /// </summary>
        /// <param name="webUrl">The URL of the web that contains the folders</param>
        /// <param name="listId">The list ID that contains the subfolders that are being requested</param>
        /// <param name="showAll">Flag indicating whether subfolders should be returned or just doc libraries whose permissions and templates were filtered according to settings</param>
        /// <param name="filter">a filter term that determines which folders are returned</param>
        /// <returns>a populated folder object</returns>
        internal static List<miveRenFolder> GetRootFolderSubFolders(string webUrl, Guid listId, bool showAll, string filter)
        {
            return GetSubFolders(webUrl, listId, showAll, string.Empty, filter);
        }

        /// <summary>
        /// Method to retrieve folders, and if the site is enterprise 2013 also subfolders, including document sets from a
        /// list in SharePoint for consumption by the UI
        /// </summary>
        /// <param name="webUrl">The URL of the web that contains the folders</param>
        /// <param name="listId">The list ID that contains the subfolders that are being requested</param>
        /// <param name="showAll">Flag indicating whether subfolders should be returned or just doc libraries whose permissions and templates were filtered according to settings</param>
        /// <param name="folderServerRelativeUrl">The server relative URL of the parent of the folders being requested</param>
        /// <returns>a populated folder object</returns>
        internal static List<miveRenFolder> GetSubFolders(string webUrl, Guid listId, bool showAll, string folderServerRelativeUrl)
        {
            return GetSubFolders(webUrl, listId, showAll, folderServerRelativeUrl, string.Empty);
        }

        /// <summary>
        /// Returns the default view title for each content type. The dictionary uses the content type id uppercased for keys.
        /// </summary>
        /// <param name="listViews">The list of views from the list</param>
        /// <param name="contentTypeSchemas">The schemas (usually XML) for the content types in the list</param>
        /// <returns>A dictionary where the key is the content type id uppercased and the value is the name of the view to use as the default view page</returns>
        private static IDictionary<string, string> GetContentTypeDefaultViewTitles(ViewCollection listViews, IDictionary<string, string> contentTypeSchemas)
        {
            var retVal = new Dictionary<string, string>();

            foreach (var contentTypeSchema in contentTypeSchemas)
            {
                // Keys are uppercased here, so lookups must also uppercase the id, as the folder
                // builders below do with ToUpperInvariant.
                var contentTypeId = contentTypeSchema.Key.ToUpperInvariant();
                var isDocSet = contentTypeId.StartsWith("0x0120D52", StringComparison.OrdinalIgnoreCase); // Document Set content type ids start with 0x0120D52

                // Only document sets carry a welcome page view id in their schema; every other
                // content type goes straight to the fallback chain below.
                Guid defaultViewId = isDocSet ? LiteServerUtils.GetDocSetWelcomePageViewId(contentTypeSchema.Value) : Guid.Empty;
                View view;

                if (defaultViewId != Guid.Empty)
                {
                    view = listViews.FirstOrDefault(v => v.Id == defaultViewId);

                    if (view != null)
                    {
                        // Add throws if two schema keys become the same after uppercasing, since
                        // the dictionary would hold a duplicate key.
                        retVal.Add(contentTypeId, view.Title);
                        continue;
                    }
                }

                // No view id or it did not find the view with that Id
                view = listViews.FirstOrDefault(v => v.DefaultViewForContentType && v.ContentTypeId.StringValue.Equals(contentTypeId, StringComparison.OrdinalIgnoreCase)); // Does view have content type associated with it?
                if (view == null)
                {
                    view = listViews.FirstOrDefault(v => v.DefaultView && contentTypeId.StartsWith(v.ContentTypeId.StringValue, StringComparison.OrdinalIgnoreCase)); // Content types are hierarchical for instance 0x0101 is a parent of 0x0101001 - is the only default view for the list in the content type hierarchy
                }
                if (view == null)
                {
                    view = listViews.FirstOrDefault(v => v.DefaultView); // there is no specific view for that content type so pick any default view, all default views are content type independent
                }
                if (view == null)
                {
                    // The last view in the collection is the final fallback. An empty view
                    // collection makes this index -1 and throws.
                    view = listViews[listViews.Count - 1]; // this shouldn't happen, but just in case
                }
                retVal.Add(contentTypeId, view.Title);
            }

            return retVal;
        }

        /// <summary>
        /// Returns the Object Model value for the Welcome Page View Id of a Document Set
        /// </summary>
        /// <param name="contentTypeSchemas">content type schemas to search</param>
        /// <returns>View Id or empty Guid</returns>
        public static Guid GetDocSetWelcomePageViewId(string contentTypeSchemas)
        {
            try
            {
                XNamespace ns = "http://schemas.microsoft.com/office/documentsets/welcomepageview";
                // The WelcomePageView element is looked up by its namespace; any schema without it
                // yields Guid.Empty.
                var welcomePageView = XDocument.Parse(contentTypeSchemas).Descendants(ns + "WelcomePageView").Select(el => el).FirstOrDefault();
                if (welcomePageView == null)
                {
                    return Guid.Empty;
                }
                var viewIdAttribute = welcomePageView.Attribute("ViewId");
                if (viewIdAttribute == null || string.IsNullOrEmpty(viewIdAttribute.Value))
                {
                    return Guid.Empty;
                }
                return Guid.TryParse(viewIdAttribute.Value, out var viewId) ? viewId : Guid.Empty;
            }
            catch (Exception ex)
            {
                // Malformed XML is logged as a warning and treated as having no welcome view, so
                // one bad schema does not stop the dictionary from being built.
                DMFUtilities.Trace.WriteWarning(ex.ToString());
                return Guid.Empty;
            }
        }

        /// <summary>
        /// Creates the rest query select string for retrieving folder properties
        /// </summary>
        /// <param name="webUrl">The web URL</param>
        /// <returns></returns>
        private static string FolderPropertiesRestSelect(string webUrl)
        {
            // Uninit and SP2013 get an empty select, so the properties request goes out with no
            // $select.
            switch (DMFUtilities.ServerCollection.GetServerBuildType(webUrl))
            {
                case ServerBuildType.Uninit:
                case ServerBuildType.SP2013:
                    return string.Empty;

                // For these cases we need the TotalItemCount so we can check if the folder is empty.
                // For libraries "vti_x005f_foldersubfolderitemcount" will return 0 if the folder is empty. 
                default:
                    return "$select=vti_x005f_listname,vti_x005f_foldersubfolderitemcount,vti_x005f_folderitemcount";
            }
        }

        /// <summary>
        /// Returns (subfolder count, total item count). When the request fails it returns (-1, 0),
        /// so -1 marks an unknown count rather than an empty folder.
        /// </summary>
        private static (int, int) GetRootFolderSubFolderCount(string webUrl, Guid listId)
        {

            var correlationId = Guid.NewGuid();
            try
            {
                var restSelect = FolderPropertiesRestSelect(webUrl);

                // With an empty select the URL ends in a bare "?", which still forms a valid
                // request.
                var folderProperties = RequestHelper.GetJsonRequestData<FolderProperties>( // Folder doesn't supply the child folder count - but the rest endpoint does
                    $"{webUrl}/_api/web/lists(guid'{listId}')/RootFolder/Properties?{restSelect}", webUrl, false, correlationId);

                return (folderProperties.SubfoldersCount, folderProperties.TotalItemCount);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"An Exception occurred attempting to get the list \"{listId}\" subfolder count. RequestId:{correlationId} Exception Message:{ex.Message}");
            }

            return (-1, 0);
        }

        /// <summary>
        /// Same result shape as the root folder version: (-1, 0) when the request fails.
        /// </summary>
        private static (int, int) GetSubFolderCount(string webUrl, string folderServerRelativeUrl)
        {
            var correlationId = Guid.NewGuid();
            try
            {
                var restSelect = FolderPropertiesRestSelect(webUrl);

                var folderProperties = RequestHelper.GetJsonRequestData<FolderProperties>( // Folder doesn't supply the child folder count - but the rest endpoint does
                    SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, folderServerRelativeUrl, "Properties") + "&" + restSelect, webUrl, false, correlationId);

                return (folderProperties.SubfoldersCount, folderProperties.TotalItemCount);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"An Exception occurred attempting to get the subfolder count for \"{folderServerRelativeUrl}\". RequestId:{correlationId} Exception Message:{ex.Message}");
            }

            return (-1, 0);
        }

        /// <summary>
        /// Items that cannot be turned into a folder or do not pass the filter come back as null
        /// and are left out, so the result can be shorter than the input.
        /// </summary>
        private static List<miveRenFolder> CreateFoldersCollectionFromRestListItems(IList<RestListItem> restListItems, List list, IList<string> filters,
            Guid siteId, Guid webId, string webUrl,
            IDictionary<string, string> defaultViewTitles)
        {
            var retList = new List<miveRenFolder>();

            foreach (var item in restListItems)
            {
                var folder = MiveRenFolderFromRestListItem(item, list, filters, siteId, webId, webUrl, defaultViewTitles);
                if (folder != null)
                {
                    retList.Add(folder);
                }
            }

            return retList;
        }
        private static miveRenFolder MiveRenFolderFromRestListItem(RestListItem item, List list, IList<string> filters,
            Guid siteId, Guid webId, string webUrl,
            IDictionary<string, string> defaultViewTitles)
        {
            try
            {
                var serverUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(webUrl);

                // Items with no ID field, an ID that does not parse, or an ID of zero or less are
                // skipped.
                if (!ItemValues.TryGetFieldStringValue("Number", "ID", item, out string resultBuffer, out _) || !int.TryParse(resultBuffer, out int id) || id <= 0)
                {
                    return null;
                }

                // When the child count is missing or does not parse, it is set to 1, so the UI
                // still treats the folder as having children it can expand.
                if (!ItemValues.TryGetFieldStringValue("Number", "FolderChildCount", item, out resultBuffer, out _) || !int.TryParse(resultBuffer, out int folderChildCount))
                {
                    folderChildCount = 1;
                }

                var contentTypeId = item.ContentTypeId;

                // The item's ContentTypeId property must be present, and the "Text" field value
                // must then be readable; that field value replaces the property's value.
                if (string.IsNullOrWhiteSpace(contentTypeId) || !ItemValues.TryGetFieldStringValue("Text", "ContentTypeId", item, out contentTypeId, out _))
                {
                    return null;
                }

                if (string.IsNullOrWhiteSpace(contentTypeId))
                {
                    return null;
                }

                if (!ItemValues.TryGetFieldStringValue("FileRef", "FileRef", item, out string leafName, out _))
                {
                    return null;
                }

                if (!ItemValues.TryGetFieldStringValue("Text", "UniqueId", item, out resultBuffer, out _) || !Guid.TryParse(resultBuffer, out var uniqueId))
                {
                    return null;
                }
                // The return value is not checked, so a missing PermMask reaches
                // PermMaskToSpBasePermissions as null.
                ItemValues.TryGetFieldStringValue("Text", "PermMask", item, out string permMask, out _);

                var permissions = SPListItem.PermMaskToSpBasePermissions(permMask);

                // This uses the shorter "0x0120d5" prefix, wider than the "0x0120d520" used in
                // GetFolderByRestEndPoint and GetFolder.
                var isDocSet = contentTypeId.StartsWith("0x0120d5", StringComparison.OrdinalIgnoreCase);

                // Default Views
                var folder = new miveRenFolder()
                {
                    SiteUrl = webUrl,
                    DisplayText = DMFUtilities.UrlUtility.GetLeafName(leafName),
                    ISDocSet = isDocSet,
                    ID = uniqueId,
                    ItemId = item.Id.ToString(),
                    FullPathString = serverUrl.TrimEnd('/') + leafName,
                    Children = folderChildCount,
                    EffectiveBasePermissions = permissions,
                    ContentTypeId = contentTypeId,
                    DefaultView = defaultViewTitles.TryGetValue(contentTypeId.ToUpperInvariant(), out string defaultView) ? defaultView : ""
                };

                // Do not include if no filters match the name
                if (filters.Any() && !filters.Any(f => folder.DisplayText.IndexOf(f, StringComparison.OrdinalIgnoreCase) >= 0))
                {
                    return null;
                }

                // The parent list properties are added only after the filter check, so folders
                // that are filtered out cost no change token work.
                AddParentPropertiesToFolder(list, folder, siteId, webId);
                folder.Description = GetToolTipDisplayToFolderOrDocumentSet(item, isDocSet);
                return folder;
            } catch (Exception e)
            {
                DMFUtilities.Trace.WriteError("Could not add folder to subfolder collection. Exception Message:" + e.Message);
                return null;
            }
        }

        private static IList<miveRenFolder> CreateFoldersCollection(IEnumerable<ListItem> listItems, List list, IList<string> filters, Guid siteId, Guid webId, string webUrl, IDictionary<string, string> defaultViewTitles)
        {
            var retList = new List<miveRenFolder>();

            var serverUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(webUrl);

            foreach (var item in listItems)
            {
                try
                {
                    // Items missing DisplayName, UniqueId, ContentTypeId or FileRef are skipped
                    // without error.
                    if (!TryGetFolderFromListItem(list, item, serverUrl, out miveRenFolder folder))
                    {
                        continue;
                    }

                    // Do not include if no filters match the name
                    if (filters.Any() && !filters.Any(f => folder.DisplayText.IndexOf(f, StringComparison.OrdinalIgnoreCase) >= 0))
                    {
                        continue;
                    }

                    // The view title is looked up with the id uppercased to match the keys built
                    // by GetContentTypeDefaultViewTitles, and a missing entry gives an empty
                    // string.
                    folder.DefaultView = defaultViewTitles.TryGetValue(folder.ContentTypeId.ToUpperInvariant(), out string defaultView) ? defaultView : "";

                    AddParentPropertiesToFolder(list, folder, siteId, webId);

                    retList.Add(folder);
                }
                catch (Exception e)
                {
                    DMFUtilities.Trace.WriteError("Could not add folder to subfolder collection. Exception Message:" + e.Message);
                }
            }
            return retList;
        }

        private static bool TryGetFolderFromListItem(List list, ListItem item, string serverUrl, out miveRenFolder folder)
        {
            if (item == null)
            {
                folder = null;
                return false;
            }

            // Try to get important fields
            if (!item.IsPropertyAvailable("DisplayName"))
            {
                folder = null;
                return false;
            }

            if (!TryGetListItemFieldValue(list, item, "UniqueId", true, out string uniqueId))
            {
                folder = null;
                return false;
            }

            if (!TryGetListItemFieldValue(list, item, "ContentTypeId", true, out string contentTypeId))
            {
                folder = null;
                return false;
            }

            if (!TryGetListItemFieldValue(list, item, "FileRef", true, out string fileRef))
            {
                folder = null;
                return false;
            }

            // The result is ignored on purpose. A missing child count becomes 1 below, and
            // logIfMissing is true, so it is still traced.
            TryGetListItemFieldValue(list, item, "FolderChildCount", true, out string folderChildCount);

            var isDocSet = contentTypeId.StartsWith("0x0120d5", StringComparison.OrdinalIgnoreCase);

            // Get the tooltip info
            var toolTipToShow = GetToolTipDisplayToFolderOrDocumentSet(item, isDocSet);

            folder = new miveRenFolder()
            {
                DisplayText = item.DisplayName,
                ISDocSet = isDocSet,
                ID = new Guid(uniqueId),
                ItemId = item.Id.ToString(),
                FullPathString = serverUrl.TrimEnd('/') + fileRef,
                Children = int.TryParse(folderChildCount, NumberStyles.Integer, CultureInfo.InvariantCulture, out var folderChildCountInt) ? folderChildCountInt : 1,
                EffectiveBasePermissions = ConvertPermissions(item.EffectiveBasePermissions),
                ContentTypeId = contentTypeId,
                Description = toolTipToShow
            };
            return true;
        }

        private static bool TryGetListItemFieldValue(List list, ListItem item, string fieldName, bool logIfMissing, out string value)
        {
            // Missing, null, empty and whitespace-only values are all treated as absent.
            if (!item.FieldValues.TryGetValue(fieldName, out var objectValue) || objectValue == null || string.IsNullOrWhiteSpace(objectValue.ToString()))
            {
                if (logIfMissing)
                {
                    DMFUtilities.Trace.WriteInformation($"'{list.Title}' library, '{item.DisplayName}' folder is missing the '{fieldName}' field, or its value is null, empty string or whitespace.");
                }
                value = null;
                return false;
            }

            value = objectValue.ToString();
            return true;
        }

        private static void AddParentPropertiesToFolder(List list, miveRenFolder folder, Guid siteId, Guid webId)
        {
            // Each call runs GetListChangeToken again, so when the fallback token is used, folders
            // in the same batch can carry different tick values.
            folder.ChangeToken = GetListChangeToken(list);
            folder.ListID = list.Id;
            folder.ListName = list.Title;
            folder.SiteID = siteId;
            folder.WebID = webId;
        }

        private static string GetListChangeToken(List list)
        {
            // Try to get the object model token for the list
            if (list.IsPropertyAvailable("CurrentChangeToken"))
            {
                var changeToken = list.CurrentChangeToken?.StringValue;
                if (!string.IsNullOrWhiteSpace(changeToken))
                {
                    return changeToken;
                }
            }
            // Build a change token from the list id and the current time in ticks
            return $"1;3;{list.Id};{DateTime.UtcNow.Ticks};-1";
        }
    }
}
