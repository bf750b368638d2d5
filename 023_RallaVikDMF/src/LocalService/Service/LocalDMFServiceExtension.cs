/*
 * Builds SPFileItem objects for SharePoint folders and files by starting several independent REST
 * and client-object-model requests at once. It waits for all of them, then merges the item XML,
 * list schema, current user, user-type field values, site ID and locale into one item. It also
 * turns search results into one XML element of serialized items, and it resolves item IDs, unique
 * IDs and list IDs from paths. CreateFileFromUrl checks that the server is known and then
 * delegates to CreateFromFilePath. Most failures are traced and then reported as null, Guid.Empty
 * or -1 rather than rethrown.
 */
using UrlUtility = DMFUtilities.UrlUtility;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;

using RallaVik.DMF.LocalService.Utilities;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.DMF.SharePointArtifacts;
using DMFUtilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.SharePoint.Types;
using Field = RallaVik.DMF.ServiceTypes.Rest.Field;
using List = RallaVik.DMF.ServiceTypes.Rest.List;
using Web = Microsoft.SharePoint.Client.Web;
using ListItem = Microsoft.SharePoint.Client.ListItem;
using FieldUserValue = Microsoft.SharePoint.Client.FieldUserValue;
using ResourcePath = Microsoft.SharePoint.Client.ResourcePath;


namespace RallaVik.DMF.LocalService.Service
{
    public partial class LocalDMFService : ILocalDMFService
    {
        
        /// <summary>
        /// Adds a FileItemField for each list field whose internal name is not yet a key in the
        /// mapping, so an existing entry is never replaced and a repeated internal name keeps its
        /// first field; each field's schema XML comes from liteList.
        /// </summary>
        private void ReplaceLinkFileNameInFieldNamMappings(ObservableDictionary<string, FileItemField> FieldNameMappings,
                                                           List listFieldData, int serverLCID, miveRenLiteList liteList)
        {
            foreach (var f in listFieldData.Fields.results)
            {
                var FieldID = f.Id;
                var InternalName = f.InternalName;
                var FieldName = f.Title;
                var FieldType = f.TypeAsString;
                if (!FieldNameMappings.ContainsKey(InternalName))
                {
                    // Display name comes from the field Title, and TypeAsString is passed in both
                    // type positions.
                    var fld = new FileItemField(InternalName, FieldName, string.Empty, FieldType, InternalName, FieldID, false, string.Empty, FieldType, serverLCID, liteList.GetFieldSchemaXml(InternalName), false);
                    FieldNameMappings.Add(InternalName, fld);
                }
            }
        }

        /// <summary>
        /// Returns an SPFileItem for the folder at Url, or null on any exception, with no trace.
        /// When itemId is non-empty the folder's item XML is addressed through listid and itemId;
        /// otherwise it is addressed by the server-relative folder URL.
        /// </summary>
        public SPFileItem CreateFolderFromPath(string Url, Server server, string listid, string itemId)
        {
            var serverRelativeFolderUrl = UrlUtility.GetServerRelativeUrlFromUrl(Url);
            var webUrl = GetWebUrlFromUrl(Url);

            HttpWebResponse response = null;
            try
            {
                // Each task is started right after it is created, so all requests run at the same
                // time and are joined by Task.WaitAll below.
                List<Task> tasks = new List<Task>();
                // This task catches its own exceptions and returns null. A null here makes the
                // ParentList lookup below throw, so the outer catch returns null.
                var getFolderXMLTask = new Task<XDocument>(() =>
                {
                    var requestId = Guid.NewGuid();
                    try
                    {
                        // The trailing "?" on the item endpoint lets
                        // ListItemAllFieldsQueryStringForFolders be appended as a query string in
                        // either case.
                        var endpoint = !string.IsNullOrEmpty(itemId)
                            ? webUrl +
                              "/_api/web/Lists(guid'" + listid + "')/Items(" + itemId + ")/Folder/ListItemAllFields?"
                            : webUrl.GetFolderPropertyByServerRelativeUrlEndpoint(serverRelativeFolderUrl,
                                "ListItemAllFields");
                        // requestId goes to the request helper and into the error trace, so the
                        // failing request can be matched in both logs.
                        return RequestHelper.GetXmlRequestData(
                            endpoint + SharePointRESTData.ListItemAllFieldsQueryStringForFolders, webUrl, false, requestId);
                    }
                    catch (Exception ex)
                    {
                        DMFUtilities.Trace.WriteError(
                            string.Format(
                                "An Exception occured attempting to retrieve ListItemAllField for url \"{0}\". " +
                                "RequestId:{1} \tException Message:{2}", serverRelativeFolderUrl, requestId,
                                ex.Message));
                    }
                    return null;
                });
                tasks.Add(getFolderXMLTask);
                getFolderXMLTask.Start();

                // This task has no catch, so a failed GET faults it and Task.WaitAll rethrows as
                // an AggregateException, which the outer catch turns into null.
                var getFolderDataTask = new Task<XDocument>(() =>
                {
                    HttpWebResponse folder = null;
                    try
                    {
                        folder =
                            (HttpWebResponse)
                            webUrl.GetFolderPropertyByServerRelativeUrlEndpoint(serverRelativeFolderUrl,
                                    "ListItemAllFields")
                                .CreateGET(webUrl.TrimEnd('/'))
                                .GetResponse();
                        return RequestHelper.LoadResponseXDocument(folder.GetResponseStream());
                    }
                    finally
                    {
                        // The return expression reads the whole stream into an XDocument before
                        // this finally block closes the response.
                        folder?.Close();
                    }
                });
                tasks.Add(getFolderDataTask);
                getFolderDataTask.Start();


                // Current user of the web, passed to the SPFileItem constructor.
                var getUserFieldsTask = new Task<SPLiteUser>(() =>
                {
                    HttpWebResponse folder = null;
                    try
                    {
                        return LiteServerUtils.GetCurrentUser(webUrl);
                    }
                    finally
                    {
                        folder?.Close();
                    }
                });
                tasks.Add(getUserFieldsTask);
                getUserFieldsTask.Start();
                // Uses the client object model to read the folder's list item and keeps only the
                // values that are FieldUserValue or FieldUserValue[], keyed by field name.
                var getUserFieldsTask2 = new Task<Dictionary<string, object>>(() =>
                {
                    using (var context = new miveRenClientContext(webUrl.TrimEnd('/'), false))
                    {
                        var web = context.Web;

                        ListItem item;
                        // Servers that Is365Server reports on use the path-based API with
                        // ResourcePath.FromDecodedUrl; other servers use the URL-based call.
                        if (ServiceUtils.Is365Server(webUrl))
                        {
                            item = web.GetFolderByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeFolderUrl))
                                .ListItemAllFields;
                        }
                        else
                        {
                            item = web.GetFolderByServerRelativeUrl(serverRelativeFolderUrl).ListItemAllFields;
                        }
                        // FieldValues is populated only after Load is queued and ExecuteQuery
                        // makes the round trip.
                        context.Load(item);
                        context.ExecuteQuery();
                        return item.FieldValues.Where(x => x.Value is FieldUserValue || x.Value is FieldUserValue[])
                            .ToDictionary(x => x.Key, x => x.Value);
                    }
                });
                tasks.Add(getUserFieldsTask2);
                getUserFieldsTask2.Start();

                var getSiteIdTask = new Task<Guid>(() => webUrl.GetSiteId());
                tasks.Add(getSiteIdTask);
                getSiteIdTask.Start();

                // Blocks until all five tasks finish; if any task faulted, this throws and the
                // method returns null.
                Task.WaitAll(tasks.ToArray());
                var siteId = getSiteIdTask.Result;

                XDocument responseXDocument = getFolderXMLTask.Result;

                XDocument xdoc = getFolderDataTask.Result;
                var userFieldsValues = getUserFieldsTask2.Result;
                var user = getUserFieldsTask.Result;

                // The parent list's ID is read from the Id element beneath the atom link titled
                // ParentList in the first response.
                var linkElement = from l in responseXDocument.Descendants(atom + "link")
                    where l.Attribute("title") != null && (string)l.Attribute("title") == "ParentList"
                    select l;
                // If no such link exists, listId is null and new Guid(null) in GetListFieldData
                // throws, so the call returns null.
                string listId = linkElement.Descendants(d + "Id").FirstOrDefault()?.Value;

                var FieldNameMappings = new ObservableDictionary<string, FileItemField>();

                // Fetched after the join because it needs the list ID taken from the folder
                // response.
                var listFieldData =
                    GetListFieldData(webUrl,
                        listId);

                var schemaXml = XDocument.Parse(listFieldData.SchemaXml);

                var fieldElements = from p in schemaXml.Descendants("Field")
                    select p;

                // Each schema Field element gets an internalname attribute copied from its Name
                // attribute; a Field without Name makes FirstOrDefault return null, and the
                // exception ends the call with null.
                foreach (var field in fieldElements)
                {
                    var nameAttribute = new XAttribute("internalname",
                        field.Attributes("Name").FirstOrDefault().Value);
                    field.Add(nameAttribute);
                }

                int serverLCID = 0;
                // The locale comes from the regional settings of the web, using the server
                // registered for the web URL's authority.
                serverLCID =
                    LiteServerUtils.GetRegionalSettingsData(webUrl,
                            ServerCollection.Current[DMFStringProcessing.GetPathAuthority(webUrl)]).LocaleId;

                var liteList = listFieldData.GetListArtifactFromRestList(siteId);
                ReplaceLinkFileNameInFieldNamMappings(FieldNameMappings, listFieldData, serverLCID, liteList);
                // Combines the list artifact, both item XML documents, the field mappings, the
                // user and the user field values.
                var file = new SPFileItem(liteList, responseXDocument, xdoc, FieldNameMappings, user, userFieldsValues);

                // The caller's Url overrides EncodedAbsUrl on the property and, when present, in
                // the field collection, so the two stay equal.
                file.EncodedAbsUrl = Url;

                if (file.Fields.ContainsKey("EncodedAbsUrl"))
                {
                    file.Fields["EncodedAbsUrl"].Value = Url;
                }
                // The server's original path is used for both RootServerURL and WebAppURL.
                file.RootServerURL = server.path.OriginalString;

                if (file.Fields.ContainsKey("RootServerURL"))
                {
                    file.Fields["RootServerURL"].Value = server.path.OriginalString;
                }
                file.WebAppURL = server.path.OriginalString;
                return file;
            }
            catch (Exception)
            {
                return null;
            }
            finally
            {
                response?.Close();
            }
        }

        /// <summary>
        /// Builds an items root element holding one serialized SPFileItem per search result. A
        /// result that fails becomes an error element, so one bad result does not stop the others.
        /// Returns null only when items is empty.
        /// </summary>
        public XmlElement GetListItemsFromSearchResults(string url, List<SPSearchResultItem> items)
        {
            var xmlDoc = new XmlDocument();
            var itemsNode = xmlDoc.CreateNode(XmlNodeType.Element, "items", "");
            xmlDoc.AppendChild(itemsNode);

            var count = 0;

            foreach (var item in items)
            {
                try
                {
                    Guid guid;
                    // A listid field value that is not a valid GUID throws here, and the result
                    // becomes an error element.
                    if (!item.Fields.ContainsKey("listid"))
                        guid = Guid.Empty;
                    else
                        guid = new Guid(item.Fields["listid"].Value);
                    // ActualItem must be an SPFileItem whose ListID parses as a GUID; otherwise
                    // the exception turns this result into an error element.
                    var spPath =
                        SPFileItem.CreateFromFilePath(item.FileName, url,
                            new Guid((item.ActualItem as SPFileItem).ListID));

                    var elementString = string.Empty;

                    using (MemoryStream stream = new MemoryStream())
                    {
                        // miveRenLiteList is declared as a known type so the list artifact inside
                        // SPFileItem can be serialized.
                        var serializer = new DataContractSerializer(typeof(SPFileItem), new List<Type>() {typeof(miveRenLiteList)});
                        // WriteObject to a stream writes UTF-8 XML, so the bytes are decoded as
                        // UTF-8 and then reloaded as an XmlDocument.
                        serializer.WriteObject(stream, spPath);
                        stream.Position = 0;
                        byte[] b = new byte[stream.Length + 1];
                        b = stream.ToArray();
                        elementString = System.Text.Encoding.UTF8.GetString(b);
                    }

                    var doc = new XmlDocument();
                    doc.LoadXml(elementString);
                    // ImportNode copies the node into xmlDoc, because AppendChild rejects a node
                    // owned by a different document.
                    var element = xmlDoc.ImportNode(doc.DocumentElement, true);
                    itemsNode.AppendChild(element);
                }
                catch (Exception ex)
                {
                    //File was not found. skip and continue
                    var element = xmlDoc.CreateElement("error");
                    // Any exception, not only a missing file, produces this element; the full
                    // exception text goes only to the trace.
                    element.InnerText = "File '" + item.FileName + "' was not found in GetListItemsFromPath.";
                    var attribute = xmlDoc.CreateAttribute("FullFilePath");
                    attribute.Value = item.FileName;
                    element.Attributes.Append(attribute);
                    itemsNode.AppendChild(element);
                    DMFUtilities.Trace.WriteError(ex.ToString());
                }
                finally
                {
                    // Counted in finally, so count equals the number of results whatever their
                    // outcome. For example, 3 results with 2 failures give count 3 and a root
                    // holding 1 item and 2 error elements.
                    count++;
                }
            }

            if (count > 0)
                return xmlDoc.DocumentElement;
            return null;
        }

        /// <summary>
        /// new Guid throws on a null or malformed listid, and the exception reaches the caller.
        /// </summary>
        public List GetListFieldData(string weburl, string listid)
        {
            return LiteServerUtils.GetListFieldData(weburl, new Guid(listid));
        }

        public Guid GetUniqueIdFromPath(string path, string webUrl)
        {
            // Returns Guid.Empty when GetItemFromPath fails.
            return GetItemFromPath(path, webUrl).UniqueId;
        }

        public int GetListItemIdFromPath(string path, string webUrl)
        {
            // Returns -1 when GetItemFromPath fails.
            return GetItemFromPath(path, webUrl).Id;
        }

        /// <summary>
        /// Returns Guid.Empty and traces the error when the list ID cannot be retrieved.
        /// </summary>
        public Guid GetListIdFromListItem(string webUrl, string fileOrFolderServerRelativePath, bool isFolder)
        {
            try
            {
                return SharePointRESTData.GetListIdFromItemPath(webUrl, fileOrFolderServerRelativePath, isFolder);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(String.Format("An Exception occurred attempting to retrieve ListId from file / or folder path \"{0}\" IsFolder:{1} WebUrl:{2}. Exception :{3}", fileOrFolderServerRelativePath, isFolder, webUrl, e));
                return Guid.Empty;
            }
        }

        /// <summary>
        /// Looks up the item at path and returns its data, or an item with Id -1 and UniqueId
        /// Guid.Empty on any exception, which is traced as information only.
        /// </summary>
        private ListItemRootObject GetItemFromPath(string path, string webUrl)
        {
            try
            {
                // A trailing slash is trimmed, so "…/sites/a/" becomes "…/sites/a"; a null or
                // blank web URL is then derived from path.
                webUrl = webUrl?.TrimEnd('/');
                if (string.IsNullOrWhiteSpace(webUrl))
                {
                    webUrl = GetWebUrlFromUrl(path);
                }

                // A path containing "://" is treated as absolute and converted to a
                // server-relative URL; any other path is passed through as given.
                return
                    SharePointRESTData.TryRetrieveItem(
                        path.Contains("://") ? LiteServerUtils.GetServerRelativeURLForLiteServer(webUrl, path) : path,
                        webUrl);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteInformation(string.Format("Exception occurred while trying to get ID from path: {0} - {1}",
                    path, ex));

                return new ListItemRootObject { Id = -1, UniqueId = Guid.Empty };
            }
        }

        /// <summary>
        /// Returns null with a warning when the URL's server is not in ServerCollection or no web
        /// URL can be derived. Otherwise it delegates with Guid.Empty as the list ID, so the list
        /// is found from the file's ParentList link.
        /// </summary>
        public SPFileItem CreateFileFromUrl(string url)
        {
            var serverNameFromUrl = UrlUtility.GetServerUrlFromUrl(url);


            if(ServerCollection.Current[serverNameFromUrl] == null)
            {
                DMFUtilities.Trace.WriteWarning("Could not find server in collection for url " + url);
                return null;
            }

            var webUrl = GetWebUrlFromUrl(url);
            if (string.IsNullOrWhiteSpace(webUrl))
            {
                DMFUtilities.Trace.WriteWarning("Could not determine WebUrl for url " + url);
                return null;
            }

            return CreateFromFilePath(url, string.Empty, webUrl, Guid.Empty);
        }

        /// <summary>
        /// Returns an SPFileItem for the file at Url, or null when FileExists reports it missing or
        /// any step throws; exceptions are traced as warnings. When listid is Guid.Empty the list
        /// is resolved from the file's own item XML.
        /// </summary>
        public SPFileItem CreateFromFilePath(string Url, string uniqueId, string webUrl, Guid listid)
        {
            var serverRelativeFileUrl = UrlUtility.GetServerRelativeUrlFromUrl(Url);
            HttpWebResponse response = null;
            if (string.IsNullOrWhiteSpace(webUrl))
            {
                webUrl = GetWebUrlFromUrl(Url);
            }

            if (!FileExists(webUrl, Url))
                return null;

            try
            {
                List<Task> tasks = new List<Task>();
                // Fetches the basic ListItemAllFields XML for the file; it becomes the second XML
                // document passed to SPFileItem.
                var userRelatedColTask = new Task<XDocument>(() =>
                {
                    HttpWebResponse resp = null;
                    try
                    {
                        resp =
                            (HttpWebResponse)
                            SharePointRESTData.GetFileListItemAllFieldsBasic(webUrl, serverRelativeFileUrl)
                                .CreateGET(webUrl.TrimEnd('/'))
                                .GetResponse();
                        return RequestHelper.LoadResponseXDocument(resp.GetResponseStream());
                    }
                    finally
                    {
                        resp?.Close();
                    }
                });
                tasks.Add(userRelatedColTask);
                userRelatedColTask.Start();

                var getUserFieldsTask = new Task<SPLiteUser>(() =>
                {
                    return LiteServerUtils.GetCurrentUser(webUrl);
                });
                tasks.Add(getUserFieldsTask);
                getUserFieldsTask.Start();

                var getUserFieldsTask2 = new Task<Dictionary<string, object>>(() =>
                {
                    using (var context = new miveRenClientContext(webUrl.TrimEnd('/'), false))
                    {
                        var web = context.Web;

                        ListItem item;
                        if (ServiceUtils.Is365Server(webUrl))
                        {
                            // The server-relative URL is unescaped before FromDecodedUrl; for
                            // example "/sites/a/My%20Doc.docx" becomes "/sites/a/My Doc.docx".
                            var url = Uri.UnescapeDataString(serverRelativeFileUrl);
                            item = web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl( url)).ListItemAllFields;
                        }
                        else
                        {
                            item = web.GetFileByServerRelativeUrl(serverRelativeFileUrl).ListItemAllFields;
                        }
                        context.Load(item);
                        context.ExecuteQuery();
                        return item.FieldValues.Where(x => x.Value is FieldUserValue || x.Value is FieldUserValue[])
                            .ToDictionary(x => x.Key, x => x.Value);
                    }
                });
                tasks.Add(getUserFieldsTask2);
                getUserFieldsTask2.Start();

                // The server is resolved before the tasks start because the regional settings
                // request needs it and the final URLs use server.path.
                var server = webUrl.GetServerFromUrl();

                var regionalSettingsTask = new Task<RegionalSettingsInfo>(() =>
                {
                    return LiteServerUtils.GetRegionalSettingsData(webUrl, server);
                });
                tasks.Add(regionalSettingsTask);
                regionalSettingsTask.Start();

                var getSiteIdTask = new Task<Guid>(() => webUrl.GetSiteId());
                tasks.Add(getSiteIdTask);
                getSiteIdTask.Start();

                // First asks for item data including checkout information. On any exception it
                // retries once with the plain file endpoint; if the retry also throws, this task
                // faults.
                var getFileTask2 = new Task<XDocument>(() =>
                {
                    HttpWebResponse resp = null;
                    try
                    {
                        resp =
                            (HttpWebResponse)
                            SharePointRESTData.ListItemAllFieldsEndPointForFilesWithCheckout(webUrl,
                                    serverRelativeFileUrl)
                                .CreateGET(webUrl.TrimEnd('/'))
                                .GetResponse();
                        return RequestHelper.LoadResponseXDocument(resp.GetResponseStream());
                    }
                    catch (Exception ex)
                    {
                        DMFUtilities.Trace.WriteError(
                            $"Failed to get item data for file '{serverRelativeFileUrl}'. Trying without user fields. - {ex}");

                        resp =
                            (HttpWebResponse)
                            SharePointRESTData.ListItemAllFieldsEndPointForFiles(webUrl, serverRelativeFileUrl)
                                .CreateGET(webUrl.TrimEnd('/'))
                                .GetResponse();
                        return RequestHelper.LoadResponseXDocument(resp.GetResponseStream());
                    }
                    finally
                    {
                        resp?.Close();
                    }
                });
                // Added to the join list now but started only after getListTask is set up below.
                tasks.Add(getFileTask2);

                Task<List> getListTask;
                if (listid == Guid.Empty)
                {
                    // Without a list ID, the list data comes from a continuation that reads the
                    // ParentList Id from this task's response. The continuation is not in tasks,
                    // so getListTask.Result below blocks until it finishes.
                    getListTask = getFileTask2.ContinueWith((task) =>
                    {
                        var parentLinkElement = from l in task.Result.Descendants(atom + "link")
                            where l.Attribute("title") != null && (string)l.Attribute("title") == "ParentList"
                            select l;
                        string localListId = parentLinkElement.Descendants(d + "Id").FirstOrDefault()
                            ?.Value;
                        return GetListFieldData(webUrl, localListId);
                    });
                }
                else
                {
                    // With a known list ID, list data is fetched in parallel with the other
                    // requests and joined with them.
                    getListTask = new Task<List>(() => GetListFieldData(webUrl, listid.ToString()));
                    tasks.Add(getListTask);
                    getListTask.Start();
                }
                getFileTask2.Start();

                // Loads version history; on failure it traces a warning and falls back to
                // GetFileWithoutUserFields.
                var getFileVersionsTask = new Task<XDocument>(() =>
                {
                    try
                    {
                        return RequestHelper.LoadResponseXDocument(
                            ((HttpWebResponse)
                            SharePointRESTData.GetFileByServerRelativeUrlVersionsWithTimeCreated(webUrl,
                                    serverRelativeFileUrl)
                                .CreateGET(webUrl.TrimEnd('/'))
                                .GetResponse()).GetResponseStream());
                    }
                    catch (Exception ex)
                    {
                        DMFUtilities.Trace.WriteWarning(
                            $"Failed to get version data for file '{serverRelativeFileUrl}'. Trying without user fields - {ex}");


                        return GetFileWithoutUserFields(serverRelativeFileUrl, webUrl);
                    }
                });
                tasks.Add(getFileVersionsTask);
                getFileVersionsTask.Start();

                // Waits for every listed task; a fault in any of them throws, and the catch below
                // returns null.
                Task.WaitAll(tasks.ToArray());
                var siteId = getSiteIdTask.Result;
                XDocument responseXDocument = getFileTask2.Result;

                XDocument xdoc = userRelatedColTask.Result;
                var regionalSettings = regionalSettingsTask.Result;
                var versionsXmlDocument = getFileVersionsTask.Result;
                var userFieldsValues = getUserFieldsTask2.Result;
                var listFieldData = getListTask.Result;
                var user = getUserFieldsTask.Result;

                var linkElement = from l in responseXDocument.Descendants(atom + "link")
                    where l.Attribute("title") != null && (string)l.Attribute("title") == "ParentList"
                    select l;
                // Without a ParentList link, FirstOrDefault returns null and .Value throws, so the
                // method returns null.
                string listId = linkElement.Descendants(d + "Id").FirstOrDefault().Value;

                var FieldNameMappings = new ObservableDictionary<string, FileItemField>();
                var schemaXml = XDocument.Parse(listFieldData.SchemaXml);

                var fieldElements = from p in schemaXml.Descendants("Field")
                    select p;


                // Same internalname copy as for folders; a Field without a Name attribute ends the
                // call with null.
                foreach (var field in fieldElements)
                {
                    var attr1 = new XAttribute("internalname",
                        field.Attributes("Name").FirstOrDefault().Value);
                    field.Add(attr1);
                }

                int serverLCID = regionalSettings.LocaleId;
                var liteList = listFieldData.GetListArtifactFromRestList(siteId);
                ReplaceLinkFileNameInFieldNamMappings(FieldNameMappings, listFieldData, serverLCID, liteList);

                var file = new SPFileItem(liteList, responseXDocument, xdoc, FieldNameMappings, user, userFieldsValues);

                // The locale is stored on the item as well as being used to build the field
                // mappings.
                file.ServerLCID = serverLCID;

                // Versions are attached only when the version task produced a document.
                if (versionsXmlDocument != null)
                    LiteServerUtils.AddVersions(webUrl, Url, file, versionsXmlDocument);

                // Same overrides as in CreateFolderFromPath: Url becomes EncodedAbsUrl, and the
                // server path becomes RootServerURL and WebAppURL.
                file.EncodedAbsUrl = Url;

                if (file.Fields.ContainsKey("EncodedAbsUrl"))
                {
                    file.Fields["EncodedAbsUrl"].Value = Url;
                }
                file.RootServerURL = server.path.OriginalString;

                if (file.Fields.ContainsKey("RootServerURL"))
                {
                    file.Fields["RootServerURL"].Value = server.path.OriginalString;
                }
                file.WebAppURL = server.path.OriginalString;
                return file;
            }
            catch (Exception ex)
            {
                // Traced as a warning with the URL, then reported to the caller as null.
                DMFUtilities.Trace.WriteWarning(
                    $"Exception occurred in CreateFromFilePath: {Url} - {ex}");
                return null;
            }
            finally
            {
                response?.Close();
            }
        }
    }
}
