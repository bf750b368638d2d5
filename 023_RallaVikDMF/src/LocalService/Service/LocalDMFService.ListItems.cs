/*
 * Turns SharePoint list rendering data into observable collections of file, folder or plain list
 * items, then adds hold/declare flags and unique-permission markers to those items. It builds the
 * content-type templates offered for new items, and it serializes item filters to XML strings that
 * serve as cache keys for item collections. It also exposes service operations: recycling a file,
 * checking a folder path, resolving a document ID through search, returning one file item as XML,
 * and reading or caching list views. LocalServiceCache.Default holds state across calls, keyed by
 * filter XML, by "PredictiveEmailFilingServer" or by a "ListViews" key per list URL. Each
 * client-object-model call opens its own miveRenClientContext, queues loads and runs one
 * ExecuteQuery, using path-based lookups when Is365Server is true.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Runtime.Caching;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.Text;
using System.Web;
using System.Xml;
using System.Xml.Linq;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.Rest.Rldas;
using RallaVik.DMF.ServiceTypes.Rest.Search;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Types;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions;
using RallaVik.SharePoint.Types.DocumentGeneration;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.SharePointArtifacts;
using miveRenWeb = RallaVik.DMF.SharePointArtifacts.miveRenWeb;
using System.Runtime.InteropServices;
using File = Microsoft.SharePoint.Client.File;
using List = Microsoft.SharePoint.Client.List;
using ListItem = Microsoft.SharePoint.Client.ListItem;
using Web = Microsoft.SharePoint.Client.Web;
using Folder = Microsoft.SharePoint.Client.Folder;
using ViewScope = Microsoft.SharePoint.Client.ViewScope;
using RestView = RallaVik.DMF.ServiceTypes.Rest.View;
using ServiceUtils = RallaVik.DMF.LocalService.Utilities.ServiceUtils;

namespace RallaVik.DMF.LocalService.Service
{
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
    {
        /// <summary>
        /// Builds one FileListItem per rendered row. Lists with base template 100 are handed to
        /// GetNonFileItemsFromRenderListData as a whole. For other lists each row becomes an
        /// SPFileItem or SPFolderItem according to its FSObjType, and rows of any other object type
        /// are skipped. The result can therefore hold fewer items than listData.Row.
        /// </summary>
        private static ObservableCollection<FileListItem> GetItemsCollectionFromRenderListData(ListData listData, miveRenLiteList list, WPFExtensions.ObservableDictionary<string, FileItemField> viewFieldsMapping, SPLiteUser currentUser, Guid requestId)
        {
            // Base template 100 is the SharePoint generic list, whose rows are wrapped as plain
            // SPListItem objects rather than as files or folders.
            bool isInboxList = list.BaseTemplate == 100;
            if (isInboxList)
            {
                return GetNonFileItemsFromRenderListData(listData, list, viewFieldsMapping, currentUser, requestId);
            }

            ObservableCollection<FileListItem> observableCollection = new ObservableCollection<FileListItem>();
            foreach (var listItem in listData.Row)
            {
                try
                {
                    SPFileItem listFile;
                    switch (listItem.FSObjType)
                    {
                        case FSObjType.File:
                            listFile = new SPFileItem(list, listItem, viewFieldsMapping, currentUser);
                            break;
                        // SPFolderItem is assignable to SPFileItem, so folders go through the same
                        // WebAppURL assignment and Add below as files.
                        case FSObjType.Folder:
                            listFile = new SPFolderItem(list, listItem, viewFieldsMapping, currentUser);
                            break;
                        default:
                            continue;
                    }

                    // Set after construction so that files and folders alike carry the list's web
                    // URL.
                    listFile.WebAppURL = list.WebUrl;

                    observableCollection.Add(listFile);
                }
                catch (Exception e)
                {
                    // The catch is per row: a row whose constructor throws is traced with its
                    // request ID and item ID and left out, while the remaining rows are still
                    // added.
                    DMFUtilities.Trace.WriteError($"Exception adding list item. RequestId:{requestId} ItemId:{listItem.Id} Exeption:{e}");
                }
            }

            return observableCollection;
        }

        /// <summary>
        /// Wraps every row as an SPListItem regardless of its object type. A failing row is traced
        /// with only the exception message and skipped, so the loop still returns the rows that
        /// succeeded.
        /// </summary>
        private static ObservableCollection<FileListItem> GetNonFileItemsFromRenderListData(ListData listData, miveRenLiteList list, ObservableDictionary<string, FileItemField> availableFieldsMapping, SPLiteUser currentUser, Guid requestId)
        {
            ObservableCollection<FileListItem> obsColl = new ObservableCollection<FileListItem>();
            foreach (var row in listData.Row)
            {
                try
                {
                    FileListItem listItem = new SPListItem(list, row, availableFieldsMapping, currentUser);
                    obsColl.Add(listItem);
                }
                catch (Exception e)
                {
                    DMFUtilities.Trace.WriteError($"Exception adding list item \tRequestId:{requestId} \tException Message:{e.Message} \tItemId:{row.Id}");
                }
            }
            return obsColl;
        }

        /// <summary>
        /// Makes one service call for the first item that is a file and applies that file's
        /// canhold, candeclare and canundeclare flags to every file item in the list. It returns
        /// without changes when there is no file, when the reply is empty, notfound or error, or
        /// when all three flags are false. Any exception is traced and not rethrown.
        /// </summary>
        private static void SetOnPremHoldStatusForItems(string webUrl, IList<FileListItem> items)
        {

            try
            {
                // The property pattern matches only SPFileItem instances whose IsFile is true, so
                // folders cannot be picked as the probe item.
                var file = items.FirstOrDefault(i => i is SPFileItem { IsFile: true }) as SPFileItem;
                if (file == null)
                {
                    return;
                }
                // Asks for a single path, so only ChildNodes[0] is read below.
                var xmlNode = new DMFServiceWrapper(webUrl, DMFUtilities.ServerCollection.Current[webUrl], 1).GetListItemsFromPath(new[] { file.FullFilePath });
                if (xmlNode?.ChildNodes == null || xmlNode.ChildNodes.Count <= 0)
                {
                    DMFUtilities.Trace.WriteWarning("Could not determine Hold status. Service call did not return the file item information.");
                    return;
                }

                var canHold = false;
                var canDeclare = false;
                var canUnDeclare = false;
                XmlNode itemNode = xmlNode.ChildNodes[0];
                if (itemNode == null)
                {
                    DMFUtilities.Trace.WriteWarning("No Child Nodes.");
                    return;
                }

                string outerXml = itemNode?.OuterXml;
                if (string.IsNullOrWhiteSpace(outerXml))
                {
                    DMFUtilities.Trace.WriteWarning("OuterXml is null or empty.");
                    return;
                }
                // Missing or failed items arrive as elements named notfound or error rather than
                // as exceptions, so the element name is checked through the XML prefix.
                if (outerXml.StartsWith("<notfound") || outerXml.StartsWith("<error"))
                {
                    DMFUtilities.Trace.WriteWarning("File not found.");
                    return;
                }

                // A missing attribute gives null and so false. The comparison is case-sensitive,
                // so canhold="true" also gives false.
                canHold = itemNode.Attributes.GetNamedItem("canhold")?.Value == "True";
                canDeclare = itemNode.Attributes.GetNamedItem("candeclare")?.Value == "True";
                canUnDeclare = itemNode.Attributes.GetNamedItem("canundeclare")?.Value == "True";

                // With all three flags false nothing is written, so the items keep whatever flag
                // values they already had.
                if (!canHold && !canDeclare && !canUnDeclare)
                {
                    DMFUtilities.Trace.WriteInformation("No change in Hold status.");
                    return;
                }

                // Items that are not SPFileItem, or are folders with IsFile false, are skipped.
                // Each file receives the same three values.
                foreach (var item in items)
                {
                    var fileItem = item as SPFileItem;
                    if (fileItem == null || !fileItem.IsFile)
                    {
                        continue;
                    }

                    fileItem.CanHold = canHold;
                    fileItem.CanDeclare = canDeclare;
                    fileItem.CanUnDeclare = canUnDeclare;
                }

            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        /// <summary>
        /// Sets HasUniquePermissions to true on each item whose ItemID parses, with invariant
        /// culture, to the Id of a CSOM item in the unique-permission set. Null items, unparseable
        /// IDs and matches that are not SPFileItem are ignored. The flag is never reset to false,
        /// and each CSOM item triggers a linear scan of items.
        /// </summary>
        private static void SetHasUniqueRoleAssignments(ListItemCollection itemsWithUniquePermissions, IList<FileListItem> items)
        {
            if(itemsWithUniquePermissions == null || itemsWithUniquePermissions.Count <= 0)
            {
                return;
            }

            foreach(ListItem csomItem in itemsWithUniquePermissions)
            {
                var matchingItem = items.FirstOrDefault(i => int.TryParse(i?.ItemID, NumberStyles.Integer, CultureInfo.InvariantCulture, out var id) && id == csomItem.Id) as SPFileItem;
                if(matchingItem != null)
                {
                    matchingItem.HasUniquePermissions = true;
                }
            }
        }

        /// <summary>
        /// Returns an empty list when there are no available content types. Otherwise it moves the
        /// first folder template that is outside the folder content-type order to the front. For
        /// example, [Document, Folder] becomes [Folder, Document].
        /// </summary>
        private static IEnumerable<ContentTypeTemplate> GetTemplatesFromAvailableContentTypes(RenderResults data)
        {
            var templates = new List<ContentTypeTemplate>();
            if (data.AvailableContentTypes != null && (data.AvailableContentTypes.Any()))
            {
                GetDocumentTemplatesFromContentTypes(data, templates);
                // Find returns only the first match, so at most one folder template is moved.
                var folderItem = templates.Find(x => x.IsFolder && !x.IsInFolderContentTypeOrder);
                if (folderItem != null)
                {
                    templates.Remove(folderItem);
                    templates.Insert(0, folderItem);
                }
                
            }
            return templates;
        }

        /// <summary>
        /// Adds a template for each available content type that passes the display rules: folders
        /// and document sets need their own settings, and other types need
        /// ShowLinkAndContentTypeTemplateOptions plus a valid document template.
        /// </summary>
        private static void GetDocumentTemplatesFromContentTypes(RenderResults data, List<ContentTypeTemplate> templates)
        {
            foreach (AvailableContentType availContentType in data.AvailableContentTypes)
            {
                var templateitem = new ContentTypeTemplate(availContentType.DisplayName, availContentType.ContentTypeId, availContentType.TemplateUrl);
                // A null FolderContentTypeOrder means no restriction, so every template counts as
                // in order. Otherwise the content-type ID must appear in that order list.
                templateitem.IsInFolderContentTypeOrder = data.FolderContentTypeOrder == null || data.FolderContentTypeOrder.Any(x => x.ContentTypeId == templateitem.ContentTypeId);
                // A folder template requires DispCreateFolder. One inside the order list is shown
                // on that setting alone, while one outside it also needs data.AllowCreateFolder.
                var showFolder = (templateitem.IsFolder && DMFUtilities.DMFSettings.Current.DispCreateFolder.Value) && (templateitem.IsInFolderContentTypeOrder || (!templateitem.IsInFolderContentTypeOrder && data.AllowCreateFolder));
                var showDocumentSet = (templateitem.IsDocumentSet && DMFUtilities.DMFSettings.Current.DispCreateDocumentSet.Value);
                var showLinkAndContentTypeTemplates = DMFUtilities.DMFSettings.Current.ShowLinkAndContentTypeTemplateOptions.Value;
                if (showFolder || showDocumentSet || (showLinkAndContentTypeTemplates && templateitem.HasValidDocumentTemplate()))
                {
                    templates.Add(templateitem);
                }
            }
        }

        public void Delete(FileListItem itemtodelete)
        {
            bool isLite = ServiceUtils.IsLiteServer(itemtodelete.RootServerURL);
            if (isLite)
            {
                string serverpath = string.Empty;
                var strIndex = itemtodelete.FullFilePath.Select((x, y) => new { Letter = x, Index = y }).Where(letter => letter.Letter == '/').ToList();
                serverpath = itemtodelete.FullFilePath.Substring(strIndex[2].Index);
                using (miveRenClientContext ctx = new miveRenClientContext(itemtodelete.SitePath, false))
                {
                    Web web = ctx.Web;
                    File f = null;

                    bool is365 = ServiceUtils.Is365Server(itemtodelete.SitePath);
                    if(is365)
                    {
                        // FromDecodedUrl takes the decoded path, which lets names containing
                        // characters such as % or # resolve on 365. Other servers use the
                        // URL-based lookup.
                        f = web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(serverpath));
                    }
                    else
                    {
                        f = web.GetFileByServerRelativeUrl(serverpath);
                    }
                    ctx.Load(f);
                    // Recycle moves the file to the recycle bin rather than deleting it
                    // permanently. The load and the recycle are queued and sent together by
                    // ExecuteQuery.
                    f.Recycle();
                    ctx.ExecuteQuery();
                }


            }

        }
        /// <summary>
        /// Accepts either the ViewScope member name or its integer as a string and returns the
        /// canonical name. Both "Recursive" and the number of ViewScope.Recursive map to
        /// "Recursive". Null and any unmatched text map to "FilesOnly".
        /// </summary>
        public static string GetViewScope(string viewScope)
        {
            return viewScope == ViewScope.DefaultValue.ToString() || viewScope == ((int)ViewScope.DefaultValue).ToString() ? "Default" :
                viewScope == ViewScope.Recursive.ToString() || viewScope == ((int)ViewScope.Recursive).ToString() ? "Recursive" :
                viewScope == ViewScope.RecursiveAll.ToString() || viewScope == ((int)ViewScope.RecursiveAll).ToString() ? "RecursiveAll" :
                "FilesOnly"; //default to FilesOnly
        }

        /// <summary>
        /// Produces the cache key for an SPListFilter. A null filter is traced and yields an empty
        /// string. The clone keeps its items collection and has CorrelationId cleared, so filters
        /// that differ only by request correlation serialize to the same key.
        /// </summary>
        private string GetFilterXML(SPListFilter filter)
        {
            SPListFilter thisfilter = filter;
            if (thisfilter == null)
            {
                DMFUtilities.Trace.WriteError("Invalid Filter Type");
                return string.Empty;
            }
            var clonedFilter = (SPListFilter)thisfilter.Clone(copyItemsCollection: true);
            // Disposed on the clone before serializing; the filter passed in is not handed to the
            // serializer.
            clonedFilter.TreeModel?.Dispose();
            clonedFilter.CorrelationId = string.Empty;
            var xml = DMFUtilities.Serializer.DataContractSerialize(clonedFilter);
            return xml;
        }

        /// <summary>
        /// Returns only the inner XML of the serialized root element, so the root element's name
        /// and attributes are not part of the key. The filter must not be null.
        /// </summary>
        private string GetFilterXML(MetadataNavigationFilter filter)
        {
            var clonedFilter = (MetadataNavigationFilter)filter.Clone();
            clonedFilter.CorrelationId = string.Empty;
            var xdoc = new XmlDocument();
            xdoc.LoadXml(DMFUtilities.Serializer.DataContractSerialize(clonedFilter));
            return xdoc.DocumentElement.InnerXml;
        }

        /// <summary>
        /// Same key scheme as the metadata navigation filter: clone, clear CorrelationId,
        /// serialize, then keep the root element's inner XML.
        /// </summary>
        private string GetFilterXML(RecycledItemFilter filter)
        {
            var clonedFilter = (RecycledItemFilter)filter.Clone();
            clonedFilter.CorrelationId = string.Empty;
            var xdoc = new XmlDocument();
            xdoc.LoadXml(DMFUtilities.Serializer.DataContractSerialize(clonedFilter));
            return xdoc.DocumentElement.InnerXml;
        }

        /// <summary>
        /// Stores an item collection under its filter's XML for five minutes. The checks run in
        /// order: a null filter or collection first, then CachingEnabled, then filter type. Any
        /// filter that is neither a MetadataNavigationFilter nor an SPListFilter is traced and not
        /// cached.
        /// </summary>
        private void CacheListItems(ItemFilter filter, IDMFItemsCollection items)
        {
            if (filter == null || items?.ItemsCollection == null)
            {
                DMFUtilities.Trace.WriteWarning($"No items collection exists.");
                return;
            }
            if (!CachingEnabled)
            {
                DMFUtilities.Trace.WriteInformation($"Caching is not enabled. Skipping cache save for {nameof(IDMFItemsCollection)} items.");
                return;
            }

            string filterXml;
            var metadataNavFilter = filter as MetadataNavigationFilter;
            if (metadataNavFilter != null)
            {
                filterXml = GetFilterXML(metadataNavFilter);
            }
            else
            {
                if (filter is SPListFilter spListFilter)
                {
                    filterXml = GetFilterXML(spListFilter);
                }
                else
                {
                    DMFUtilities.Trace.WriteWarning($"Unsupported filter type \"{filter.GetType()}\" for caching. Skipping cache save for {nameof(IDMFItemsCollection)} items.");
                    return;
                }
            }
            // The expiry is absolute, five minutes from now in UTC, and an entry with the same
            // filter XML is replaced.
            LocalServiceCache.Default.Set(filterXml, items, DateTimeOffset.UtcNow.AddMinutes(5));
        }

        public bool CheckReady()
        {
            // Ready only once the tray application exists and reports that its caches are loaded.
            return (LocalServiceApplication.Current.TrayApp != null && LocalServiceApplication.Current.TrayApp.CachesLoaded);
        }

        public string GetPEFServerUrl()
        {
            if (!string.IsNullOrEmpty(DMFUtilities.DMFSettings.Current.CorporateRulesFilePath.Value))
                return string.Empty;

            return LocalServiceCache.Default.AddOrGetExisting("PredictiveEmailFilingServer", () =>
            {
                var servers = LocalServiceTray.GetServers().Where(s => s.EnableTracking);
                return (servers.FirstOrDefault() != null) ? servers.FirstOrDefault().path.OriginalString.Trim(new char[] { '/' }).ToLowerInvariant() : string.Empty;
            }, null) as string;
        }
        public void UpdatePredictiveEmailFilingServer(string predictiveEmailFilingServer)
        {
            // Overwrites the cached value, so later GetPEFServerUrl calls return it unless a
            // corporate rules path is set, which is checked first.
            LocalServiceCache.Default.Set("PredictiveEmailFilingServer", predictiveEmailFilingServer, null);
        }

        /// <summary>
        /// Returns true when the URL is the web itself, or when the lookup fails with
        /// ServerObjectNullReferenceException, InvalidQueryExpressionException or a server-side
        /// InvalidClientQueryException. Otherwise it returns true only if the resolved item is a
        /// folder. Other exceptions propagate.
        /// </summary>
        public bool IsPathValidLocation(string url, Server server)
        {
            try
            {
                string webUrl = GetWebUrlFromUrl(url);
                if (webUrl == url)
                {
                    return true;
                }

                using (miveRenClientContext mvClientContext = new miveRenClientContext(webUrl, false))
                {
                    Web web = mvClientContext.Web;
                    string serverrelativeURL = RallaVik.DMF.LocalService.Utilities.LiteServerUtils.GetServerRelativeURLForLiteServer(webUrl, url);
                    Folder folder = null;

                    if (ServiceUtils.Is365Server(webUrl))
                    {
                        folder = web.GetFolderByServerRelativePath(ResourcePath.FromDecodedUrl(serverrelativeURL));
                    }
                    else
                    {
                        // Non-365 servers get the URL decoded before the URL-based lookup, while
                        // the 365 branch passes it to FromDecodedUrl as is.
                        folder = web.GetFolderByServerRelativeUrl(HttpUtility.UrlDecode(serverrelativeURL));
                    }
                    
                    // ListItemAllFields must be loaded for FileSystemObjectType to be readable
                    // after ExecuteQuery.
                    mvClientContext.Load(folder, x => x.Name, x => x.ListItemAllFields);
                    mvClientContext.ExecuteQuery();
                    return folder.ListItemAllFields.FileSystemObjectType == FileSystemObjectType.Folder;
                }
            }
            catch (ServerObjectNullReferenceException)
            {
                return true;
            }
            catch (InvalidQueryExpressionException)
            {
                return true;
            }
            catch (ServerException ex)
            {
                return (ex.ServerErrorTypeName == "Microsoft.SharePoint.Client.InvalidClientQueryException");
            }
        }

        /// <summary>
        /// Runs a search for DlcDocId="docId" limited to one row. From that row it prefers
        /// DefaultEncodingURL (decoded), then ItemPath as returned, then Path with %25 and %23
        /// replaced. Any exception, or a row without those values, yields an empty string.
        /// </summary>
        public string GetDocumentUrlFromDocId(string webUrl, string docId)
        {
            string OData = string.Concat("DlcDocId=", @"""", docId, @"""");
            string selectedProperties = "DefaultEncodingURL,ItemPath,Path";
            try
            {
                SearchRequestUrl requestUrl = new SearchRequestUrl(webUrl)
                {
                    Path = webUrl,
                    QueryText = OData,
                    SelectProperties = selectedProperties,
                    RowLimit = 1
                };

                var results = RallaVik.DMF.LocalService.Utilities.RequestHelper.GetJsonRequestData<SearchResults>(requestUrl.ToString(), webUrl);
                var keyValues = results?.query?.PrimaryQueryResult?.RelevantResults?.Table?.Rows?.value?.FirstOrDefault()?.Cells?.value;

                if (keyValues == null || !keyValues.Any())
                {
                    DMFUtilities.Trace.WriteWarning($"Failed to get document path from doc id: '{docId}' and web url: '{webUrl}' using search.");
                    return string.Empty;
                }

                // Search can order the results weirdly, ie. return the filepath, then encodedurl, then defaultencodingurl.
                // So we need to search on the key to get the expected path.

                var defaultEncodingUrlKeyValue = keyValues.Find(x => x.Key == "DefaultEncodingURL");
                if (!string.IsNullOrWhiteSpace(defaultEncodingUrlKeyValue?.Value))
                {
                    return DMFUtilities.UrlUtility.Decode(defaultEncodingUrlKeyValue.Value);
                }
                
                var itemPathKeyValue = keyValues.Find(x => x.Key == "ItemPath");
                if (!string.IsNullOrWhiteSpace(itemPathKeyValue?.Value))
                {
                    return itemPathKeyValue.Value;
                }

                var pathKeyValue = keyValues.Find(x => x.Key == "Path");
                if (string.IsNullOrWhiteSpace(pathKeyValue?.Value))
                {
                    DMFUtilities.Trace.WriteWarning($"Could not find item URL from Path, ItemPath or DefaultEncodingURL doc id: '{docId}' and web url: '{webUrl}' using search.");
                    return string.Empty;
                }

                // The replacements run in order, so a double-encoded "%2523" becomes "%23" and
                // then "#".
                return pathKeyValue.Value.Replace("%25", "%").Replace("%23", "#");
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"Failed to get document path from doc id: '{docId}' and web url: '{webUrl}' using search: {e}");
                return "";
            }

        }

        /// <summary>
        /// Loads the file, its list item and the parent list in one round trip, creates an
        /// SPFileItem from them when none is given, and returns the item serialized as an
        /// XmlElement. The web URL comes from fileItem.SitePath when it is non-blank. Any exception
        /// returns null.
        /// </summary>
        public XmlElement GetLiteListItemFromFilePath(string url, string sFileName, SPFileItem fileItem, Server server)
        {
            try
            {
                string webUrl = !string.IsNullOrWhiteSpace(fileItem?.SitePath) ? fileItem.SitePath : GetWebUrlFromUrl(url);
                using (miveRenClientContext mvClientContext = new miveRenClientContext(webUrl, false))
                {
                    Web web = mvClientContext.Web;
                    string serverrelativeURL = RallaVik.DMF.LocalService.Utilities.LiteServerUtils.GetServerRelativeURLForLiteServer(webUrl, sFileName);
                    File file = null;

                    if (ServiceUtils.Is365Server(webUrl))
                    {
                        file = web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(serverrelativeURL));
                    }
                    else
                    {
                        file = web.GetFileByServerRelativeUrl(serverrelativeURL);
                    }

                    // ListItemAllFields and ParentList are client-side references usable before
                    // execution, so all three loads go in the single ExecuteQuery below.
                    ListItem lisItem = file.ListItemAllFields;
                    mvClientContext.Load(file);
                    mvClientContext.Load(lisItem);
                    List parentList = lisItem.ParentList;
                    mvClientContext.Load(parentList);
                    mvClientContext.ExecuteQuery();

                    if(fileItem == null)
                    {
                        // The folder argument is the server-relative URL without the file name and
                        // trailing slash: "/sites/a/Docs/x.docx" gives "/sites/a/Docs".
                        fileItem = SPFileItem.CreateFromFileName(file.Name, url,
                        serverrelativeURL.Replace(file.Name, "").TrimEnd(new char[] { '/' }), parentList.Id, server);
                    }

                    string fileIteminXmlString = string.Empty;
                    // miveRenLiteList is registered as a known type so the serializer can write the
                    // item's list member.
                    DataContractSerializer ser = new DataContractSerializer(typeof(SPFileItem), new List<Type>() { typeof(miveRenLiteList) });
                    using (MemoryStream memStm = new MemoryStream())
                    {
                        ser.WriteObject(memStm, fileItem);

                        memStm.Position = 0;
                        byte[] serializedData = new byte[memStm.Length + 1];
                        serializedData = memStm.ToArray();
                        // ToArray returns all bytes written, whatever the position. They are read
                        // as UTF-8 and reparsed so that the caller receives a DOM element.
                        fileIteminXmlString = Encoding.UTF8.GetString(serializedData);
                    }

                    XmlDocument xmldoc = new XmlDocument();
                    xmldoc.LoadXml(fileIteminXmlString);
                    return xmldoc.DocumentElement;
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        public void ClearListViewCache(string listurl)
        {
            // Removes the entry that GetListViews stores for the same list URL, so the next cached
            // read goes back to the server.
            LocalServiceCache.Default.Remove(LocalServiceCache.BuildCacheKey("ListViews", listurl));
        }

        public string GetLiteListDefaultViewName(string webUrl, string listid)
        {
            try
            {
                // Trailing slashes are trimmed so the appended "/_api" path has no double slash.
                // Any failure, including a null result, returns an empty string.
                webUrl = webUrl.TrimEnd(new char[] { '/' });
                RestView result = RallaVik.DMF.LocalService.Utilities.RequestHelper.GetJsonRequestData<RestView>(webUrl + "/_api/web/lists(guid'" + listid + "')/DefaultView?$select=Title", webUrl, false, Guid.NewGuid());
                return result.Title;
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// The cache key is built from listUrl only, not from webUrl. With useCache false the cache
        /// is still refreshed with the new result. An empty result is never cached, so it is
        /// fetched again on the next call.
        /// </summary>
        public IList<ViewInfo> GetListViews(string webUrl, string listUrl, bool useCache)
        {
            // get the cached list of views
            var cacheKey = LocalServiceCache.BuildCacheKey("ListViews", listUrl);
            if (useCache && LocalServiceCache.Default.TryGetValue(cacheKey, out IList<ViewInfo> cachedViews))
            {
                return cachedViews;
            }

            // else get the list and cache it
            IList<ViewInfo> views = GetListViewsWithoutCache(webUrl, listUrl);
            if (views.Any())
            {
                LocalServiceCache.Default.Set(cacheKey, views, null);
            }
            return views;
        }
    }
}
