/*
 * Helpers that talk to SharePoint for the local service: reading a list's metadata navigation
 * settings enriched with field schemas, resolving files and folders by id or path, running
 * check-out, check-in and discard operations, reading effective permissions, finding item ids, and
 * creating folders or document sets. Most REST calls go through RequestHelper, while check-in and
 * document set creation use a client context and ExecuteQuery round trips. Permission masks,
 * filing-permission results and list field data share LocalServiceCache.Default, and list field
 * data is stored with a change token so later reads can tell whether it is stale. Many methods
 * catch all exceptions and return null, -1 or a fixed mask instead of throwing.
 */
using System;
using System.Linq;
using System.Net;
using System.Xml;
using System.Xml.Linq;
using Microsoft.SharePoint.Client;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.DMF.SharePointArtifacts;
using Microsoft.SharePoint.Client.DocumentSet;
using RallaVik.DMF.LocalService.Service;
using Rest = RallaVik.DMF.ServiceTypes.Rest;

namespace RallaVik.DMF.LocalService.Utilities
{
    public partial class LiteServerUtils
    {
        /// <summary>
        /// Reads the list root folder property holding the metadata navigation settings, which is
        /// itself XML text. Each KeyFilters/MetadataField whose FieldID matches a list field gets a
        /// fielddef/Field child carrying that field's schema, and the document is changed in place
        /// before its root is returned.
        /// </summary>
        internal static XmlElement GetMetadataNavigationNodesFromURL(string listUrl, string listId)
        {
            //Get Web Url
            var webUrl = GetWebUrlFromUrl(listUrl);
            var metadataNavigationElements = RequestHelper.GetXmlRequestData(webUrl + "/_api/Web/Lists(guid'" + listId + "')/RootFolder/Properties?$select=client_x005f_MOSS_x005f_MetadataNavigationSettings", webUrl);
            var xmldoc = new XmlDocument();
            // xmldoc has not been loaded yet, so DocumentElement is null here and callers receive
            // null when the list has no navigation settings.
            if (!metadataNavigationElements.Descendants(d + "client_x005f_MOSS_x005f_MetadataNavigationSettings").Any()) return xmldoc.DocumentElement; //if no navigation metadata, return empty

            // Fields are fetched only after the settings are known to exist, which saves a request
            // for lists without them.
            var fields = RequestHelper.GetJsonRequestData<Rest.Fields>(webUrl + "/_api/Web/Lists(guid'" + listId + "')/Fields?$select=Id,SchemaXml", webUrl);
            //loop through metadata navigation elements, matching with fields to find correct metadata, element replacement
            xmldoc.LoadXml(metadataNavigationElements.Descendants(d + "client_x005f_MOSS_x005f_MetadataNavigationSettings").First().Value);

            foreach (XmlNode node in xmldoc.SelectNodes("//KeyFilters/MetadataField"))
            {
                // Field ids are compared in lower case on both sides, so GUID casing does not
                // matter; filters with no matching list field are left as they are.
                if (fields.results.FirstOrDefault(field => field.Id.ToString().ToLower() == node.Attributes.GetNamedItem("FieldID").Value.ToLower()) == null) continue;
                var fieldDef = new XmlDocument();
                fieldDef.LoadXml(fields.results.First(field => field.Id.ToString().ToLower() == node.Attributes.GetNamedItem("FieldID").Value.ToLower()).SchemaXml);
                var newNode = xmldoc.CreateElement("fielddef");
                var associatedField = xmldoc.CreateElement("Field");
                // InnerXml takes the whole schema markup including its root element, so the result
                // nests Field inside Field; the loop below also copies the root's attributes onto
                // the outer element, e.g. SchemaXml <Field Name="Dept"/> yields <Field
                // Name="Dept"><Field Name="Dept"/></Field>.
                associatedField.InnerXml = fieldDef.OuterXml;
                if (fieldDef.DocumentElement?.Attributes != null)
                    foreach (XmlAttribute attr in fieldDef.DocumentElement.Attributes)
                    {
                        associatedField.SetAttribute(attr.Name, attr.Value);
                    }

                newNode.AppendChild(associatedField);

                node.AppendChild(newNode);
            }

            return xmldoc.DocumentElement;
        }

        /// <summary>
        /// Uses the provided id on SharePoint Online when one is given, otherwise retrieves the file by server relative path.
        /// </summary>
        internal static File RetrieveFileFromServer(Web web, string webUrl, string uniqueId, string serverRelativeURL)
        {
            // The Is365 check decides both steps: on other servers the uniqueId is ignored and the
            // path lookup is used even when an id is supplied.
            var useFileById = DMFUtilities.ServerUtils.Is365(webUrl);
            if (useFileById && !string.IsNullOrWhiteSpace(uniqueId))
            {
                // new Guid throws FormatException when uniqueId is not GUID text, and the
                // exception reaches the caller.
                return web.GetFileById(new Guid(uniqueId));
            }
            return GetFileByServerRelativeUrl(web, useFileById, serverRelativeURL);
        }

        internal static File GetFileByServerRelativeUrl(Web web, string webUrl, string serverRelativeURL)
        {
            return GetFileByServerRelativeUrl(web, DMFUtilities.ServerUtils.Is365(webUrl), serverRelativeURL);
        }

        internal static File GetFileByServerRelativeUrl(Web web, bool is365, string serverRelativeURL)
        {
            // On 365 the path is wrapped with ResourcePath.FromDecodedUrl, so callers pass the
            // decoded path; other servers get the string URL overload.
            return is365 ? web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeURL)) : web.GetFileByServerRelativeUrl(serverRelativeURL);
        }

        internal static Folder RetrieveFolderFromServer(Web web, string webUrl, string serverRelativeURL)
        {
            // Same selection as the file lookup: the 365 check on webUrl picks the path-based or
            // URL-based folder API.
            return GetFolderByServerRelativeUrl(web, DMFUtilities.ServerUtils.Is365(webUrl), serverRelativeURL);
        }

        internal static Folder GetFolderByServerRelativeUrl(Web web, bool is365, string serverRelativeURL)
        {
            return is365 ? web.GetFolderByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeURL)) : web.GetFolderByServerRelativeUrl(serverRelativeURL);
        }

        /// <summary>
        /// Runs one file operation and returns status text only for a check-out; check-in and
        /// discard return an empty string. Check-out reports the state when the file was free or
        /// already held by the current user, and returns empty when another user holds it or the
        /// check-out throws.
        /// </summary>
        private static string ExecuteLiteOperation(miveRenClientContext context, Web web, File file, string webUrl, string URL, LiteOperationType liteOperationType, CheckinType checkinType, string comment)
        {
            var returnString = string.Empty;
            if (liteOperationType == LiteOperationType.CheckOut)
            {
                context.Load(web, w => w.CurrentUser, w => w.CurrentUser.Email);
                // The holder's Email is loaded in the same round trip as the current user, so the
                // comparison below needs no further query.
                context.Load(file, f => f.CheckOutType, f => f.CheckedOutByUser, f => f.CheckedOutByUser.Email);
                context.ExecuteQuery();

                if (file.CheckOutType == CheckOutType.None)
                {
                    try
                    {
                        file.CheckOut();
                        // The file is reloaded after checking out so the returned text shows the
                        // state reported by the server after the operation.
                        context.Load(file, f => f.CheckOutType, f => f.CheckedOutByUser, f => f.CheckedOutByUser.Email);
                        context.ExecuteQuery();
                        returnString = @"Check-out status: " + file.CheckOutType;
                    }
                    catch
                    {
                        returnString = string.Empty;
                    }

                }
                else if (file.CheckedOutByUser.Email == web.CurrentUser.Email)
                {
                    returnString = @"Check-out status: " + file.CheckOutType;
                }
            }
            else if (liteOperationType == LiteOperationType.CheckIn)
            {
                context.Load(file, f => f.CheckOutType);
                // The check-in is only queued here and is sent with the CheckOutType load on
                // ExecuteQuery.
                file.CheckIn(comment, checkinType);
                try
                {
                    context.ExecuteQuery();
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError(ex.ToString());
                    // When the requested check-in type is rejected, the list's settings decide the
                    // retry type.
                    var list = GetListDetailsFromFileName(webUrl, URL);

                    // Minor check-in is used only when EnableMinorVersion is present and equals
                    // "true" ignoring case; otherwise a major check-in is tried.
                    if (list.Attributes["EnableMinorVersion"] != null && list.Attributes["EnableMinorVersion"].Value.ToLowerInvariant() == "true")
                        file.CheckIn(comment, CheckinType.MinorCheckIn);
                    else
                        file.CheckIn(comment, CheckinType.MajorCheckIn);

                    // The retry has no handler of its own, so a second failure propagates to the
                    // caller.
                    context.ExecuteQuery();
                }

            }
            else if (liteOperationType == LiteOperationType.DiscardCheckOut)
            {
                context.Load(file);
                file.UndoCheckOut();
                context.ExecuteQuery();
            }

            return returnString;
        }

        /// <summary>
        /// Returns the current user's effective permission mask for the web, cached per webUrl. A
        /// hit skips the request; a miss combines High and Low through GetPermissionsFromMask and
        /// stores the result. On any exception a fixed mask is returned and nothing is cached, so
        /// the next call tries the server again.
        /// </summary>
        internal static ulong GetEffectiveBasePermissionsRaw(string webUrl)
        {
            // The same request id goes into the request and the error log so a failure can be
            // matched to its request.
            var requestId = Guid.NewGuid();
            try
            {
                var cacheKey = LocalServiceCache.BuildCacheKey("WebEffectiveBasePermissionsRaw", webUrl);

                if (LocalServiceCache.Default.TryGetValue(cacheKey, out ulong permissionsMask)) return permissionsMask;


                var permissions = RequestHelper.GetJsonRequestData<Rest.Web>(webUrl + "/_api/web?$select=EffectiveBasePermissions", webUrl, false, requestId).EffectiveBasePermissions;
                var maskedPermissions = (ulong)ServiceUtils.GetPermissionsFromMask(permissions.High, permissions.Low);
                LocalServiceCache.Default.Set(cacheKey, maskedPermissions);
                return maskedPermissions;
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"An Exception occured attempting to retrieve the permission mask for the url \"{webUrl}\". RequestId:{requestId} Exception Message:{e.Message}");
                return 2052;
            }
        }

        /// <summary>
        /// isFolderNameValid becomes false only when the lookup throws, in which case -1 is
        /// returned; a lookup that returns normally keeps it true whatever id comes back.
        /// </summary>
        public static int GetFolderId(string webUrl, string serverRelativeURL, out bool isFolderNameValid)
        {
            isFolderNameValid = true;
            try
            {
                 DMFUtilities.Trace.WriteInformation("Attempting to get Folder Id from serverRelativeUrl");
                return SharePointRESTData.TryRetrieveFolderListItemId(serverRelativeURL, webUrl);
            }
            catch (Exception e)
            {
                isFolderNameValid = false;
                 DMFUtilities.Trace.WriteInformation("An Exception occured attempting to get Folder Id from serverRelativeUrl Exception Message:" + e.Message);
                return -1;
            }
        }

        public static int GetFileId(string webUrl, string serverRelativeURL)
        {
            // Unlike GetFolderId there is no handler here, so lookup exceptions reach the caller.
            return SharePointRESTData.TryRetrieveItemId(serverRelativeURL, webUrl);
        }

        /// <summary>
        /// Finds one item in the list by parent folder (FileDirRef) and file name (FileLeafRef),
        /// searching all subfolders, ordered by ID and limited to one row; any failure returns
        /// null.
        /// </summary>
        public static XDocument GetFileFromListId(string webUrl, string serverRelativeURL, string listId)
        {
            XDocument data;
            HttpWebResponse webResponse = null;
            try
            {
                webUrl = webUrl.TrimEnd('/');
                // The offsets assume one leading slash, e.g. "/sites/a/Docs/f.docx": the folder
                // part is "sites/a/Docs/" cut at index 13 and trimmed to "sites/a/Docs", and the
                // leaf starts at 12 + 2 = 14, giving "f.docx". Quotes are doubled in the folder
                // value; in the leaf, ampersand, quote and plus are encoded.
                var viewXml = "<Query><Where><And><Eq><FieldRef Name=\"FileDirRef\"/><Value Type=\"Text\">" + serverRelativeURL.Trim('/').Substring(0, serverRelativeURL.LastIndexOf('/')).Replace("'", "''").TrimEnd('/') + "</Value></Eq><Eq><FieldRef Name=\"FileLeafRef\"/><Value Type=\"Text\">" + serverRelativeURL.Substring(serverRelativeURL.Trim('/').LastIndexOf('/') + 2).Replace("&", "&amp;").Replace("'", System.Web.HttpUtility.JavaScriptStringEncode("'")).Replace("+", System.Web.HttpUtility.UrlEncode("+")) + "</Value></Eq></And></Where><OrderBy Override=\"TRUE\"><FieldRef Name=\"ID\" Ascending=\"TRUE\"/></OrderBy><RowLimit Paged=\"True\">1</RowLimit></Query>";

                // The view XML sits inside a single-quoted @v1 parameter, which is why quotes in
                // the values are escaped before it is built.
                data = RequestHelper.GetXmlPostRequestData(webUrl + "/_api/Web/Lists(guid'" + listId + "')/GetItems(query=@v1)?@v1={'ViewXml':'<View Scope=\"RecursiveAll\">" + viewXml + "</View>'}&$expand=fieldvaluesastext/UniqueId", webUrl, "");

            }
            catch
            {
                data = null;
            }
            finally
            {
                //Try to clean up, close the reponse if it exists
                webResponse?.Close();
            }

            return data;
        }

        /// <summary>
        /// Returns true when the effective permissions on the folder (isFolder) or the list include
        /// all AddListItems bits, false when they do not or when no EffectiveBasePermissions
        /// element comes back, and null on any exception.
        /// </summary>
        public static bool? HasFilingPermissions(string webUrl, string listOrFolderUrl, string listId, string itemId,
            bool isFolder)
        {
            bool? hasPermissions;


            try
            {
                var pathAuthority = DMFUtilities.DMFStringProcessing.GetPathAuthority(webUrl);
                // The server-relative path is computed from the incoming webUrl before webUrl is
                // reduced to the web's own URL.
                var serverRelativeURL = GetServerRelativeURLForLiteServer(pathAuthority, listOrFolderUrl);
                webUrl = GetWebUrlFromUrl(webUrl);

                var permissions = isFolder
                    ? GetFolderPermissions(webUrl, listId, itemId, serverRelativeURL)
                    : GetListPermissions(webUrl, listId);

                var basePermissions = (SPBasePermissions)0;
                if (permissions.Descendants(d + "EffectiveBasePermissions").FirstOrDefault() != null)
                {
                    // High is shifted into the upper 32 bits and Low is ORed into the lower ones,
                    // e.g. High "1" and Low "2" give 0x100000002.
                    var basePermissionsMask =
                        ((ulong)
                            uint.Parse(
                                 permissions.Descendants(d + "EffectiveBasePermissions").FirstOrDefault().Descendants(d + "High")
                                     .FirstOrDefault().Value) << 32) |
                        uint.Parse(
                            permissions.Descendants(d + "EffectiveBasePermissions").FirstOrDefault().Descendants(d + "Low")
                                .FirstOrDefault().Value);

                    basePermissions = (SPBasePermissions)(long)ServiceUtils.GetPermissionsFromMask(basePermissionsMask);
                }

                hasPermissions = (basePermissions & SPBasePermissions.AddListItems) == SPBasePermissions.AddListItems;
                var cacheKey = LocalServiceCache.BuildCacheKey("ListOrFolderPermissions", listOrFolderUrl);
                // True and false results are cached for 120 seconds under the list or folder URL;
                // a null result from the catch is not cached.
                LocalServiceCache.Default.Set(cacheKey, hasPermissions, DateTimeOffset.UtcNow.AddSeconds(120));
            }
            catch(Exception e)
            {
                DMFUtilities.Trace.WriteError($"{nameof(HasFilingPermissions)}: listOrFolderUrl: '{listOrFolderUrl}', isFolder: {isFolder}, Exception: {e}");
                hasPermissions = null;
            }
            return hasPermissions;
        }

        /// <summary>
        /// A GET on the list selecting only EffectiveBasePermissions; the response is closed after
        /// parsing, and request errors propagate to HasFilingPermissions.
        /// </summary>
        private static XDocument GetListPermissions(string webUrl, string listId)
        {
            const string select = "?$select=EffectiveBasePermissions";
            var url = webUrl.TrimEnd('/') + "/_api/web/Lists(guid'" + listId + "')" + select;
            var request = mvWebRequest.CreateGET(url, webUrl.TrimEnd('/'));
            var webResponse = (HttpWebResponse)request.GetResponse();
            var data = RequestHelper.LoadResponseXDocument(webResponse.GetResponseStream());
            webResponse.Close();
            return data;
        }

        /// <summary>
        /// Chooses whose permissions to read: a given itemId means that item's folder; otherwise
        /// the folder id is looked up from the path, and when that gives zero or less (including -1
        /// after a failed lookup) the list's root folder item is used.
        /// </summary>
        private static XDocument GetFolderPermissions(string webUrl, string listId, string itemId,
            string serverRelativeURL)
        {
            HttpWebResponse webResponse;
            XDocument data;
            const string select = "?$select=EffectiveBasePermissions";

            if (string.IsNullOrEmpty(itemId))
            {
                var folderId = GetFolderId(webUrl, serverRelativeURL, out var isFolderNameValid);

                if (int.Parse(folderId.ToString()) > 0)
                {
                    var url = webUrl.TrimEnd('/') + "/_api/Web/Lists(guid'" + listId + "')/Items(" + folderId + ")/Folder/ListItemAllFields" + select;
                    var request = mvWebRequest.CreateGET(url, webUrl.TrimEnd('/'));
                    webResponse = (HttpWebResponse)request.GetResponse();
                    data = RequestHelper.LoadResponseXDocument(webResponse.GetResponseStream());
                }
                else
                {
                    var url = webUrl.TrimEnd('/') + "/_api/Web/Lists(guid'" + listId + "')/RootFolder/ListItemAllFields" + select;
                    var request = mvWebRequest.CreateGET(url, webUrl.TrimEnd('/'));
                    webResponse = (HttpWebResponse)request.GetResponse();
                    data = RequestHelper.LoadResponseXDocument(webResponse.GetResponseStream());
                }
            }
            else
            {
                const string url = "/_api/Web/Lists(guid'{0}')/Items({1})/Folder/ListItemAllFields{2}";
                var request = mvWebRequest.CreateGET(webUrl.TrimEnd('/') + string.Format(url, listId, itemId, select), webUrl.TrimEnd('/'));
                webResponse = (HttpWebResponse)request.GetResponse();
                data = RequestHelper.LoadResponseXDocument(webResponse.GetResponseStream());
            }
            // One Close covers the response opened by whichever branch ran.
            webResponse.Close();
            return data;
        }

        /// <summary>
        /// Returns list and field data cached with a change token. On a miss it fetches and caches;
        /// on a hit it reuses the entry only when the token is non-blank and ContainsChangedItems
        /// says nothing changed, and otherwise fetches again and replaces the entry. A failed fetch
        /// returns null and leaves any old entry in place.
        /// </summary>
        public static Rest.List GetListFieldData(string webUrl, Guid listId)
        {
            webUrl = webUrl.TrimEnd('/');
            var cacheKey = LocalServiceCache.BuildCacheKey("ListFieldData", webUrl, listId.ToString());
            Rest.List listData = null;

            if (!LocalServiceCache.Default.TryGetValue(cacheKey, out CacheObjectWithToken lastCache))
            {
                listData = SharePointRESTData.GetListAndFieldData(webUrl, listId);
                if (listData == null)
                {
                    DMFUtilities.Trace.WriteWarning($"Could not retrieve List & Field Data for web \"{webUrl}\" and ListId \"{listId}\"");
                    return null;
                }
                CacheListFieldData(listData, cacheKey);
                return listData;
            }

            if (LocalServiceCache.Default.TryGetValue(cacheKey, out CacheObjectWithToken cachedObject))
            {
                if (!string.IsNullOrWhiteSpace(cachedObject.ChangeToken?.StringValue) && !ContainsChangedItems(webUrl, listId, cachedObject.ChangeToken.StringValue))
                {
                    return (Rest.List) cachedObject.CachedObject;
                }
            }

            listData = SharePointRESTData.GetListAndFieldData(webUrl, listId);
            if (listData == null)
            {
                DMFUtilities.Trace.WriteWarning($"Could not retrieve List & Field Data for web \"{webUrl}\" and ListId \"{listId}\"");
                return null;
            }
            CacheListFieldData(listData, cacheKey);
            return listData;
        }

        /// <summary>
        /// Anything uncertain counts as a change: a token that is no longer recent, a failed change
        /// query, or null results all return true, so only an empty change list returns false.
        /// </summary>
        internal static bool ContainsChangedItems(string webUrl, Guid listId, string lastChangeToken)
        {
            if (!SharePointRESTData.ChangeTokenIsRecent(lastChangeToken))
            {
                return true;
            }

            if (!SharePointRESTData.TryGetListChanges(webUrl, listId, lastChangeToken, out var changes))
            {
                return true;
            }
            return changes?.results?.Any() ?? true;
        }

        private static void CacheListFieldData(Rest.List listData, string cacheKey)
        {
            // When the list returned no current change token, a start token is built from the list
            // id so the next freshness check still has a token to compare with.
            var changeToken = listData.CurrentChangeToken != null && !string.IsNullOrWhiteSpace(listData.CurrentChangeToken.StringValue)
                ? listData.CurrentChangeToken.StringValue
                : Rest.ChangeQuery.CreateChangeStartToken(Rest.ChangeTokenType.List, listData.Id);

            var token = new ChangeToken
            {
                StringValue = changeToken
            };
            LocalServiceCache.Default.Set(cacheKey, new CacheObjectWithToken(listData, token));

        }

        /// <summary>
        /// Content type ids starting with "0x0120D520", ignoring case, go to AddDocSet. Otherwise
        /// the folder is created by POST, its content type is updated, and the item id is taken
        /// from the update, then from the created folder, then from a separate GET. Any exception
        /// returns -1.
        /// </summary>
        internal static int AddFolderOrDocSet(string webUrl, string serverRelativeUrl, string contentTypeId, Guid listId)
        {
            var requestId = Guid.NewGuid();
            try
            {
                if (contentTypeId.StartsWith("0x0120D520", StringComparison.OrdinalIgnoreCase))
                {
                    return AddDocSet(webUrl, serverRelativeUrl, contentTypeId, listId);
                }

                DMFUtilities.Trace.WriteInformation($"Creating new folder at ServerRelativeUrl:{serverRelativeUrl} ContentTypeId:{contentTypeId} ListId:{listId} RequestId:{requestId}");
                webUrl = webUrl.TrimEnd('/');

                var folder = RequestHelper.GetJsonPostRequestData<Rest.Folder>(SharePointRESTData.AddNewFolderEndPoint(webUrl, serverRelativeUrl), webUrl,
                    string.Empty, false, requestId);

                // The update is keyed by serverRelativeUrl, not by the POST response, so it runs
                // even when that response has no item data.
                var result = UpdateFolderContentType(webUrl, serverRelativeUrl, contentTypeId, requestId);
                // A positive result from the update is the folder's item id, which makes the later
                // lookups unnecessary.
                if (result > 0) return result;

                if (folder?.ListItemAllFields != null && folder.ListItemAllFields.Id > 0)
                {
                    return folder.ListItemAllFields.Id;
                }

                DMFUtilities.Trace.WriteInformation($"Retrieving new Folder List Item Id RequestId:{requestId}.");

                return RequestHelper
                    .GetJsonRequestData<Rest.ListItemRootObject>(SharePointRESTData.GetFolderListItemWithQueryStringParameter(webUrl, serverRelativeUrl, "&$select=Id"), webUrl, false, requestId)
                    .Id;
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"An error occurred adding folder webUrl:{webUrl} serverRelativeUrl:{serverRelativeUrl} contentTypeId:{contentTypeId} listId:{listId} Message:{e.Message} RequestId:{requestId}");
                return -1;
            }
        }

        /// <summary>
        /// A blank contentTypeId skips the update and returns -1, so the caller falls back to other
        /// ways of finding the id. Exceptions are logged as warnings and also give -1, so a failed
        /// content type change does not fail folder creation.
        /// </summary>
        private static int UpdateFolderContentType(string webUrl, string serverRelativeUrl, string contentTypeId, Guid requestId)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(contentTypeId))
                {
                    DMFUtilities.Trace.WriteInformation($"ContentTypeId is null or empty. Content Type update skipped. RequestId:{requestId}");
                    return -1;
                }
                DMFUtilities.Trace.WriteInformation($"Updating ContentTypeId to {contentTypeId} RequestId:{requestId}.");
                var updates = new Rest.ValidateUpdateListItemFields();
                updates.formValues.Add(new Rest.ValidateUpdateListItemField()
                {
                    FieldName = "ContentTypeId",
                    FieldValue = contentTypeId
                });
                return ValidateUpdateListItem(webUrl, serverRelativeUrl, true, updates, requestId);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteWarning($"An error occured updating folder content type. RequestId:{requestId} Message:{e.Message}");
                return -1;
            }
        }

        /// <summary>
        /// Creates a document set through the client context in three round trips: load the parent
        /// folder and content type, create the set, then read the new item's id. Path support is
        /// chosen with ServerSupportsPathSelector rather than Is365, and any exception returns -1.
        /// </summary>
        private static int AddDocSet(string webUrl, string serverRelativeUrl, string contentTypeId, Guid listId)
        {
            //We've shown that there is not a REST endpoint to create DocSets as of this time.
            //This will attemp to use the client context to create the DocSet
            try
            {
                // The context is disposed by the using block once the id has been read or an
                // exception leaves it.
                using (var context = new miveRenClientContext(webUrl, false))
                {
                    DMFUtilities.Trace.WriteInformation($"Creating new folder at WebUrl:{webUrl} ServerRelativeUrl:{serverRelativeUrl} ContentTypeId:{contentTypeId} ListId:{listId}.");

                    // The target path is split into the parent folder and the new leaf name that
                    // Create expects.
                    var (parentDirectoryRelativeUrl, childDirectoryNameToCreate) = DMFUtilities.UrlUtility.GetContainerUrlAndLeafComponents(serverRelativeUrl);
                    var parentFolder = GetFolderByServerRelativeUrl(context.Web, DMFUtilities.ServerUtils.ServerSupportsPathSelector(webUrl),  parentDirectoryRelativeUrl);
                    var contentType = context.Web.Lists.GetById(listId).ContentTypes.GetById(contentTypeId);

                    DMFUtilities.Trace.WriteInformation("Retrieving ContentType and ParentFolder Info");
                    context.Load(parentFolder, f => f.Name);
                    // Loading the content type makes its Id available to DocumentSet.Create after
                    // this round trip.
                    context.Load(contentType, c => c.Id);
                    context.ExecuteQuery();

                    DMFUtilities.Trace.WriteInformation("Creating DocSet");
                    //Unlike with folders, the document sets API will not urlencode the child url name if Path Selector support is enabled.
                    //With path selector support, explicitly urlencode only the child url name in that case
                    childDirectoryNameToCreate = DMFUtilities.ServerUtils.ServerSupportsPathSelector(webUrl) ? Uri.EscapeDataString(childDirectoryNameToCreate) : childDirectoryNameToCreate;
                    DocumentSet.Create(context, parentFolder, childDirectoryNameToCreate, contentType.Id);
                    context.ExecuteQuery();

                    DMFUtilities.Trace.WriteInformation("Retrieving new DocSet ListItem ID");
                    var useFolderId = DMFUtilities.ServerUtils.ServerSupportsPathSelector(webUrl);
                    // The new set is looked up by the full, unencoded server-relative path, and
                    // its ListItemAllFields carries the id returned to the caller.
                    var docSetItem = GetFolderByServerRelativeUrl(context.Web, useFolderId, serverRelativeUrl).ListItemAllFields;
                    context.Load(docSetItem, i => i.Id);
                    context.ExecuteQuery();

                    return docSetItem.Id;
                }
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"An error occurred adding folder webUrl:{webUrl} serverRelativeUrl:{serverRelativeUrl} contentTypeId:{contentTypeId} listId:{listId} Message:{e.Message}");
                return -1;
            }
        }
    }
}
