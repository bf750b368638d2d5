/*
 * Helpers that read list, folder, field, file and site metadata from a SharePoint server through
 * client contexts, REST requests and search queries, and return the results as field maps, XML
 * elements or strings. Client contexts and several lookups are kept in LocalServiceCache under
 * keys built from a purpose tag and a URL, so repeated calls for the same web, authority or list
 * reuse earlier results. Most methods catch their own exceptions, trace them, and return null, an
 * empty string or a default value instead of throwing. GetContentTypesByUrl runs a folder request
 * and a content type request in parallel and merges them into one ordered XML element.
 */
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using RallaVik.SharePoint.WebServices.DMF.DMF;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Search.Administration;
using Microsoft.SharePoint.Client.Search.Portability;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using System.Net;


namespace RallaVik.DMF.LocalService.Utilities 
{

    public partial class LiteServerUtils
    {
        /// <summary>
        /// Builds a map from field internal name to FileItemField for each FieldRef in the named
        /// view, using the list's field definitions and the locale of the web's server. Field loads
        /// are queued in a loop and sent in one ExecuteQuery, so the fields must be loaded before
        /// the second loop reads their properties.
        /// </summary>
        public static ObservableDictionary<string, FileItemField> CreateFieldMappings(string webUrl, miveRenClientContext ctx, List lst, string viewTitle)
        {
            var fieldMappings = new ObservableDictionary<string, FileItemField>();

            var oldDocView = lst.Views.GetByTitle(viewTitle);
            // Only ViewFields is requested, so the view's other properties stay unloaded.
            ctx.Load(oldDocView, v => v.ViewFields);
            ctx.ExecuteQuery();

            // ViewFields.SchemaXml is a run of sibling FieldRef elements with no single root, so
            // it is wrapped in a root element before parsing.
            var viewXml = XDocument.Parse("<xml>" + oldDocView.ViewFields.SchemaXml + "</xml>");
            var oldLstSchemaXml = XDocument.Parse(lst.SchemaXml);
            // keys is a lazy query that is enumerated again by each loop below, giving the same
            // Name attributes in view order both times.
            var keys = from p in viewXml.Descendants("FieldRef").Attributes("Name") select p;
            foreach (var key in keys)
            {
                var fld = lst.Fields.GetByInternalNameOrTitle(key.Value);
                ctx.Load(fld);
            }
            // FileLeafRef is loaded as well because the LinkFilename and Type view columns are
            // mapped onto its name, title, id and type.
            var nameFld = lst.Fields.GetByInternalNameOrTitle("FileLeafRef");
            ctx.Load(nameFld);
            ctx.ExecuteQuery();

            // The LCID comes from the culture of the server entry matched by the URL's authority,
            // and is passed to every FileItemField built below.
            var lcid = CultureInfoUtils.GetCultureInfo(webUrl, DMFUtilities.ServerCollection.Current[DMFUtilities.DMFStringProcessing.GetPathAuthority(webUrl)], true).LCID;
            foreach (var key in keys)
            {
                var fld = lst.Fields.GetByInternalNameOrTitle(key.Value);
                // For LinkFilename and Type, the key and every descriptive value come from
                // FileLeafRef, while the schema XML still comes from the view's own field; every
                // other field maps to itself under its own internal name.
                if (key.Value == "LinkFilename")
                    fieldMappings.Add(nameFld.InternalName, new FileItemField(
                        nameFld.InternalName,
                        nameFld.Title,
                        "",
                        nameFld.TypeAsString,
                        nameFld.Title,
                        nameFld.Id,
                        false,
                        "",
                        nameFld.TypeAsString, lcid, fld.SchemaXml, false, false));
                else if (key.Value == "Type")
                    fieldMappings.Add(nameFld.InternalName, new FileItemField(
                       nameFld.InternalName,
                       nameFld.Title,
                       "",
                       nameFld.TypeAsString,
                       nameFld.Title,
                       nameFld.Id,
                       false,
                       "",
                       nameFld.TypeAsString, lcid, fld.SchemaXml, false, false));
                else
                    fieldMappings.Add(fld.InternalName, new FileItemField(
                        fld.InternalName,
                        fld.Title,
                        "",
                        fld.TypeAsString,
                        fld.Title,
                        fld.Id,
                        false,
                        "",
                        fld.TypeAsString, lcid, fld.SchemaXml, false, false));
            }
            return fieldMappings;
        }

        /// <summary>
        /// Returns one client context per web URL, created on first request and then handed from
        /// the cache to every later caller for that URL.
        /// </summary>
        public static miveRenClientContext GetClientContext(string webUrl)
        {
            miveRenClientContext ctx;
            try
            {
                // Key example: the tag "ClientContext" plus the web URL, so two different webs on
                // the same server get separate contexts.
                var cacheKey = LocalServiceCache.BuildCacheKey("ClientContext", webUrl);
                if (LocalServiceCache.Default.TryGetValue(cacheKey, out ctx))
                    return ctx;

                // The context is cached only after it is constructed, so a failed construction
                // leaves nothing in the cache and the next call tries again.
                ctx = new miveRenClientContext(webUrl, false);
                LocalServiceCache.Default.Set(cacheKey, ctx);
            }
            catch (Exception ex)
            {
                // Any failure is traced and the caller receives null rather than an exception.
                DMFUtilities.Trace.WriteError("Couldn't get ClientContext. " + ex.ToString());
                ctx = null;
            }
            return ctx;
        }

        /// <summary>
        /// Returns the major version of the server hosting the URL, cached per authority; on any
        /// error it traces the exception and returns 12.
        /// </summary>
        public static int GetServerMajorVersion(string url)
        {
            try
            {
                var uri = new Uri(url);
                var baseUrl = uri.GetLeftPart(UriPartial.Authority);

                var cacheKey = LocalServiceCache.BuildCacheKey("ServerMajorVersion", baseUrl);
                int serverVersionMajor;
                if (LocalServiceCache.Default.TryGetValue(cacheKey, out serverVersionMajor))
                    return serverVersionMajor;

                // An ExecuteQuery with nothing loaded still makes a round trip, after which
                // ServerVersion is filled from the server's response.
                using (miveRenClientContext ctx = new miveRenClientContext(baseUrl, true))
                {
                    ctx.ExecuteQuery();
                    LocalServiceCache.Default.Set(cacheKey, ctx.ServerVersion.Major);
                    DMFUtilities.Trace.WriteInformation("Server version for " + baseUrl + " is " + ctx.ServerVersion.ToString());
                    return ctx.ServerVersion.Major;
                }
            }
            catch (Exception ex)
            {
                // A malformed URL, a failed request or an unreachable server all end here with the
                // value 12.
                DMFUtilities.Trace.WriteError("Could not get major version via CSOM, falling back to 12.0. " + ex.ToString());
                return 12;
            }
        }


        /// <summary>
        /// Reads a field's definition through the REST API and returns its CHOICE values as a
        /// miveRenChoice, or null when the schema has no choices or any step throws.
        /// </summary>
        public static miveRenChoice GetFieldChoice(string webUrl, Guid listId, Guid fieldId, string fieldName)
        {
            HttpWebResponse responseResult = null;

            try
            {
                string requestUrl = webUrl.TrimEnd('/') + "/_api/Web/Lists(guid'" + listId + "')" + "/Fields(guid'" + fieldId + "')";
                var request = mvWebRequest.CreateGET(requestUrl, webUrl.TrimEnd('/'));
                request.Method = "GET";
                request.Accept = "application/atom+xml";
                request.ContentType = "application/atom+xml;type=entry";
                // The response is closed in the finally block on every path, including when
                // parsing throws after it was received.
                responseResult = (HttpWebResponse)request.GetResponse();

                //parse response
                var entries = from choice in XDocument.Parse(RequestHelper.LoadResponseXDocument(responseResult.GetResponseStream()).Descendants(d + "SchemaXml").FirstOrDefault().Value).
                                            Descendants("CHOICE")
                              select choice;

                // The field's SchemaXml text from the d namespace is parsed as its own XML
                // document, and each CHOICE element's text is kept in document order.
                if (entries.Any())
                {
                    List<string> choices = new List<string>();
                    foreach (var entry in entries)
                    {
                        choices.Add(entry.Value);
                    }
                    return new miveRenChoice(fieldId, fieldName, choices);
                }
                return null;
            }
            catch (Exception)
            {
                return null;
            }
            finally
            {
                if (responseResult != null)
                    responseResult.Close();
            }
        }

        /// <summary>
        /// Returns a contenttypes element listing the list's content types in the order stored on
        /// the item's folder or the list's root folder, followed by the first Folder content type,
        /// each with its name, form URL, id and schema XML.
        /// </summary>
        public static XmlElement GetContentTypesByUrl(string webUrl, string listUrl, string listId, string itemId)
        {
            //get data, then filter by those from the documents list
            try
            {
                string cacheKey = LocalServiceCache.BuildCacheKey("ContentTypes", listUrl);
                // The built element is cached per list URL for ten seconds of absolute time, so
                // calls for the same list within that window share one result even if they pass
                // different item ids.
                return LocalServiceCache.Default.AddOrGetExisting(cacheKey,
                    () =>
                    { 
                        // The server-relative path is only needed when no item id is given and the
                        // folder has to be found by URL.
                        var serverRelativeURL = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(listUrl);
                        HttpWebResponse folderResponse = null;
                        HttpWebResponse responseResult = null;

                        try
                        {
                            var tasks = new List<Task>();

                            // The folder request and the content type request are started as
                            // separate tasks so both round trips run at the same time.
                            var getFolderTask = new Task<XDocument>(() =>
                            {
                                string folderRESTKey = LocalServiceCache.BuildCacheKey("RESTFolder", listUrl);
                                XDocument folderXDocument;
                                if (LocalServiceCache.Default.TryGetValue(folderRESTKey, out folderXDocument))
                                    return folderXDocument;

                                XDocument xdoc;
                                // Without an item id the folder is looked up by URL; an id greater
                                // than zero reads that item's folder, otherwise the list's root
                                // folder is used.
                                if (string.IsNullOrEmpty(itemId))
                                {
                                    var mayBeDocSet = true;
                                    var folderId = GetFolderId(webUrl, serverRelativeURL, out mayBeDocSet);
                                    itemId = folderId.ToString();
                                    if (int.Parse(itemId) > 0)
                                    {
                                        string requestUrl = webUrl.TrimEnd('/') + "/_api/Web/Lists(guid'" + listId + "')" + "/Items(" + itemId + ")/Folder?$select=Name,ContentTypeOrder,ServerRelativeUrl";
                                        var folderRequest = mvWebRequest.CreateGET(requestUrl, webUrl.TrimEnd('/'));
                                        folderResponse = (HttpWebResponse)folderRequest.GetResponse();
                                        xdoc = RequestHelper.LoadResponseXDocument(folderResponse.GetResponseStream());
                                    }
                                    else
                                    {
                                        // The root folder request selects the same three
                                        // properties as the item folder request, so later parsing
                                        // works the same for both.
                                        string requestUrl = webUrl.TrimEnd('/') + "/_api/Web/Lists(guid'" + listId + "')" + "/RootFolder?$select=Name,ContentTypeOrder,ServerRelativeUrl";
                                        var folderRequest = mvWebRequest.CreateGET(requestUrl, webUrl.TrimEnd('/'));
                                        folderResponse = (HttpWebResponse)folderRequest.GetResponse();
                                        xdoc = RequestHelper.LoadResponseXDocument(folderResponse.GetResponseStream());
                                    }
                                }
                                else
                                {
                                    string requestUrl = webUrl.TrimEnd('/') + "/_api/Web/Lists(guid'" + listId + "')" + "/Items(" + itemId + ")/Folder?$select=Name,ContentTypeOrder,ServerRelativeUrl";
                                    var folderRequest = mvWebRequest.CreateGET(requestUrl, webUrl.TrimEnd('/'));
                                    folderResponse = (HttpWebResponse)folderRequest.GetResponse();
                                    xdoc = RequestHelper.LoadResponseXDocument(folderResponse.GetResponseStream());
                                }
                                return xdoc;
                            });
                            tasks.Add(getFolderTask);
                            getFolderTask.Start();

                            // The content type data comes from the local service's lite content
                            // type call, with true passed as its third argument.
                            var getCTsTask = new Task<XDocument>(() =>
                            {
                                return LocalDMFService.Current.GetLiteContentTypes(webUrl, listId, true);
                            });
                            tasks.Add(getCTsTask);
                            getCTsTask.Start();
                            // WaitAll blocks until both tasks finish; if either throws, the
                            // failure surfaces here as an AggregateException and is caught by the
                            // outer handler.
                            Task.WaitAll(tasks.ToArray());
                            var xdoc = getFolderTask.Result;
                            var responseXml = getCTsTask.Result;

                            // Maps each content type id string to its name, schema XML and new
                            // form URL, taken from the entries under the atom link titled
                            // ContentTypes.
                            var Ids = new Dictionary<string, ListContentType>();

                            var contentTypesLink = responseXml.Descendants(atom + "link").FirstOrDefault(l => l.Attribute("title") != null && l.Attribute("title").Value == "ContentTypes");
                            foreach (var entry in contentTypesLink.Descendants(atom + "entry"))
                            {
                                var lct = new ListContentType(entry.Descendants(d + "Name").FirstOrDefault().Value, entry.Descendants(d + "SchemaXml").FirstOrDefault().Value, entry.Descendants(d + "NewFormUrl").FirstOrDefault().Value);
                                // Dictionary.Add throws if the response lists the same content
                                // type id twice.
                                Ids.Add(entry.Descendants(d + "Id").FirstOrDefault().Descendants(d + "StringValue").FirstOrDefault().Value, lct);
                            }

                            var msInfo = new FolderMetadataInfo()
                            {
                                Name = xdoc.Descendants(atom + "entry").FirstOrDefault().Descendants(d + "Name").FirstOrDefault().Value,
                                Url = xdoc.Descendants(atom + "entry").FirstOrDefault().Descendants(d + "ServerRelativeUrl").FirstOrDefault().Value,
                                Exists = true,
                                FieldDefaults = new List<FieldDefaultInfo>().ToArray()
                            };

                            var lstInfos = new List<ContentTypeInfo>();
                            // Content types are listed in the folder's ContentTypeOrder, and an
                            // ordered id is kept only if it matches a key of Ids exactly,
                            // comparing case-sensitively.
                            foreach (var ctOrder in xdoc.Descendants(atom + "entry").FirstOrDefault().Descendants(d + "ContentTypeOrder").Descendants(d + "element"))
                            {
                                var q = from p in Ids.Keys where p.ToString() == ctOrder.Descendants(d + "StringValue").FirstOrDefault().Value select p;
                                if (q.Any())
                                {
                                    var val = Ids[q.First()];
                                    lstInfos.Add(new ContentTypeInfo() { Name = val.Name, Id = ctOrder.Descendants(d + "StringValue").FirstOrDefault().Value });
                                }
                            }
                            // Only the first content type named "Folder" in dictionary order is
                            // appended, after the ordered ones.
                            foreach (var dictVal in Ids)
                            {
                                if (dictVal.Value.Name == "Folder")
                                {
                                    var ct = dictVal.Value.Name.ToString();
                                    lstInfos.Add(new ContentTypeInfo() { Name = ct, Id = dictVal.Key.ToString() });
                                    break;
                                }
                            }

                            // Output shape: each contenttype element has formurl and id
                            // attributes, the name as text and a schemaXML child holding the
                            // schema as escaped text.
                            var doc = new System.Xml.XmlDocument();
                            var root = doc.CreateElement("contenttypes");

                            foreach (var el in lstInfos)
                            {
                                if (Ids.ContainsKey(el.Id))
                                {
                                    var listCT = Ids[el.Id.ToString()];
                                    XmlNode ctypeDocument = doc.CreateElement("contenttype");
                                    ctypeDocument.InnerText = listCT.Name.ToString();
                                    XmlAttribute formUrlAttrib;
                                    formUrlAttrib = doc.CreateAttribute("formurl");
                                    formUrlAttrib.Value = listCT.NewFormUrl;
                                    ctypeDocument.Attributes.Append(formUrlAttrib);
                                    XmlAttribute idAttrib = doc.CreateAttribute("id");
                                    idAttrib.Value = el.Id.ToString();
                                    ctypeDocument.Attributes.Append(idAttrib);

                                    XmlNode schemaElement = doc.CreateElement("schemaXML");
                                    schemaElement.InnerText = listCT.SchemaXml;
                                    ctypeDocument.AppendChild(schemaElement);

                                    root.AppendChild(ctypeDocument);
                                }
                            }
                            doc.AppendChild(root);
                            return doc.DocumentElement;
                        }
                        finally
                        {
                            if (folderResponse != null)
                                folderResponse.Close();

                            if (responseResult != null)
                                responseResult.Close();
                        }

                    },
                    DateTimeOffset.UtcNow.AddSeconds(10));
            }
            catch (Exception ex)
            {
                // Any exception raised inside this try is traced as a warning and the caller
                // receives null.
                DMFUtilities.Trace.WriteWarning($"Exception occurred in {nameof(GetContentTypesByUrl)}: {ex}");
                return null;
            }
        }

        /// <summary>
        /// Opens a context for the web, loads the site and then the web's lists in separate round
        /// trips, loads the search configuration and an owner at web level, and requests an export
        /// of the search configuration.
        /// </summary>
        internal static XmlElement GetSearchManagedProperties(string webUrl, string siteUrl)
        {
            using (miveRenClientContext ctx = new miveRenClientContext(webUrl, false))
            {
                Web web = ctx.Web;
                Site site = ctx.Site;
                ctx.Load(site);
                ctx.ExecuteQuery();
                ctx.Load(web, w => w.Lists);
                ctx.ExecuteQuery();
                SearchConfigurationPortability config = new SearchConfigurationPortability(web.Context);
                ctx.Load(config);
                ctx.ExecuteQuery();
                SearchObjectOwner owner = new SearchObjectOwner(ctx, SearchObjectLevel.SPWeb);
                ctx.Load(owner);
                ctx.ExecuteQuery();
                config.ExportSearchConfiguration(owner);
                ctx.Load(config);
                ctx.ExecuteQuery();
            }
            return null;
        }

        /// <summary>
        /// Returns an empty string when the file exists and an error fragment naming the file when
        /// it does not.
        /// </summary>
        public static string GetDocumentInfoFromFileName(string webUrl, string fileName)
        {
            var fileInfo = String.Empty;
            using (miveRenClientContext ctx = new miveRenClientContext(webUrl, false))
            {
                Web web = ctx.Web;

                // The file name is turned into a server-relative URL against the web before the
                // lookup.
                string fileUrl = GetServerRelativeURLForLiteServer(webUrl, fileName);
                File liteFile;
                // For Microsoft 365 servers the path overload with ResourcePath.FromDecodedUrl is
                // used, which takes the decoded path; other servers use the plain server-relative
                // URL overload.
                if (ServiceUtils.Is365Server(webUrl))
                {
                    liteFile = web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(fileUrl));
                }
                else
                {
                    liteFile = web.GetFileByServerRelativeUrl(fileUrl);
                }
                
                ctx.Load(liteFile, f => f.Exists);
                ctx.ExecuteQuery();

                // Only the Exists property is loaded, so nothing else about the file is read.
                if (!liteFile.Exists)
                    fileInfo = "<error>File '" + fileName + "' was not found.</error>";
            }
            return fileInfo;
        }

        /// <summary>
        /// Looks up a site's URL by its id through a SharePoint search query, returning an empty
        /// string when no result is found or any step throws.
        /// </summary>
        public static string GetSiteUrlFromId(string serverUrl, Guid siteId)
        {
            var requestId = Guid.NewGuid();
            try
            {
                // The query restricts results to site entries whose SiteId matches, returns only
                // OriginalPath and SiteId, and asks for one row.
                ServiceTypes.Rest.Search.SearchResults response = RequestHelper.GetJsonRequestData<ServiceTypes.Rest.Search.SearchResults>(new SearchRequestUrl(serverUrl)
                {
                    QueryText = $"ContentClass:\"STS_Site\" SiteId:\"{siteId}\"",
                    SelectProperties = "OriginalPath,SiteId",
                    RowLimit = 1
                }.ToString(), serverUrl, false, requestId);

                // TotalRows below one means no indexed site has that id, so the failure is traced
                // and an empty string returned.
                if (response.query.PrimaryQueryResult.RelevantResults.TotalRows < 1)
                {
                    DMFUtilities.Trace.WriteError($"Could not find Site via Id {siteId}");
                    return string.Empty;
                }

                // The first row's cells are turned into a key to value dictionary; a repeated key
                // makes ToDictionary throw, which lands in the catch below.
                var dict = response.query.PrimaryQueryResult.RelevantResults.Table.Rows.results[0].Cells.results.ToDictionary(item => item.Key, item => item.Value);
                if (dict.ContainsKey("OriginalPath"))
                {
                    return dict["OriginalPath"];
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"An exception occured attempting to retrieve the Site Url from the Id {siteId}. RequestId:{requestId} Exception Message:{ex.Message}");
            }

            // Reached after an exception or when the row has no OriginalPath cell.
            return string.Empty;
        }

        /// <summary>
        /// Fetches a site collection through REST and converts it into a site XML element,
        /// returning null if the request throws.
        /// </summary>
        public static XmlElement GetSiteCollectionDetails(string siteUrl)
        {
            var requestId = Guid.NewGuid();
            try
            {
                // The request id is passed along and written into the warning, so the trace entry
                // can be matched to the request.
                return GetSiteInfoFromRestObject(SharePointRESTData.GetSite(siteUrl, requestId));
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning($"Exception occurred while trying to get Site Collection details. RequestId:{requestId} Exception Message:{ex.Message}");
                return null;
            }
        }

        /// <summary>
        /// Builds a single site element whose attributes hold the root web's description, URL,
        /// title, id and template, the site id, both change tokens and the effective permissions;
        /// any error returns null.
        /// </summary>
        static XmlElement GetSiteInfoFromRestObject(RallaVik.DMF.ServiceTypes.Rest.Site site)
        {
            var xdoc = new System.Xml.XmlDocument();
            try
            {
                // All attributes below are created on this node and it becomes the document
                // element only after every attribute is set.
                var mainNode = xdoc.CreateNode(XmlNodeType.Element, "site", "");

                RallaVik.DMF.ServiceTypes.Rest.Web rootWeb = site.RootWeb;

                XmlAttribute insWebUrlAttrib;
                insWebUrlAttrib = xdoc.CreateAttribute("Description");
                insWebUrlAttrib.Value = rootWeb.Description;
                mainNode.Attributes.Append(insWebUrlAttrib);

                insWebUrlAttrib = xdoc.CreateAttribute("siteaddress");
                insWebUrlAttrib.Value = rootWeb.Url;
                mainNode.Attributes.Append(insWebUrlAttrib);

                insWebUrlAttrib = xdoc.CreateAttribute("SiteId");
                insWebUrlAttrib.Value = site.Id.ToString();
                mainNode.Attributes.Append(insWebUrlAttrib);

                insWebUrlAttrib = xdoc.CreateAttribute("nicesitename");
                insWebUrlAttrib.Value  = rootWeb.Title;
                mainNode.Attributes.Append(insWebUrlAttrib);

                insWebUrlAttrib = xdoc.CreateAttribute("webid");
                insWebUrlAttrib.Value = rootWeb.Id.ToString();
                mainNode.Attributes.Append(insWebUrlAttrib);

                insWebUrlAttrib = xdoc.CreateAttribute("WebTemplate");
                insWebUrlAttrib.Value = rootWeb.WebTemplate;
                mainNode.Attributes.Append(insWebUrlAttrib);

                insWebUrlAttrib = xdoc.CreateAttribute("chtoken");
                // A missing change token leaves the attribute with a null value instead of
                // throwing.
                insWebUrlAttrib.Value = site.CurrentChangeToken?.StringValue;
                mainNode.Attributes.Append(insWebUrlAttrib);

                insWebUrlAttrib = xdoc.CreateAttribute("rootwebchtoken");
                insWebUrlAttrib.Value = rootWeb.CurrentChangeToken?.StringValue;
                mainNode.Attributes.Append(insWebUrlAttrib);

                // The two 32-bit halves of the permission mask are joined into one 64-bit value,
                // e.g. High 1 and Low 2 give 0x100000002, which is passed to
                // GetPermissionsFromMask.
                var high = (ulong)rootWeb.EffectiveBasePermissions.High << 32;
                var low = rootWeb.EffectiveBasePermissions.Low;
                string effectivePermissionValue = Convert.ToString(ServiceUtils.GetPermissionsFromMask(high | low));

                insWebUrlAttrib = xdoc.CreateAttribute("effectivepermissions");
                insWebUrlAttrib.Value = effectivePermissionValue;
                mainNode.Attributes.Append(insWebUrlAttrib);

                xdoc.AppendChild(mainNode);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning("Exception occurred while read the Web details. Exception Message: " + ex.Message);
                
                // An exception while reading the site or root web, such as a null RootWeb, ends
                // here with null.
                return null;
            }
            return xdoc.DocumentElement;
        }

        /// <summary>
        /// Returns true when any content type entry under the ContentTypes link has an id beginning
        /// with 0x0120d5, ignoring case; the loop stops at the first match.
        /// </summary>
        public static bool ListHasDocumentSetContentType(string webUrl, Guid listId, XNamespace atom, XNamespace d)
        {
            bool hasDocSet = false;
            XDocument responseXml = LocalDMFService.Current.GetLiteContentTypes(webUrl, listId.ToString(), true);
            var contentTypesLink = responseXml.Descendants(atom + "link").FirstOrDefault(l => l.Attribute("title") != null && l.Attribute("title").Value == "ContentTypes");
            foreach (var entry in contentTypesLink.Descendants(atom + "entry"))
            {
                // The id is lowered before comparing, so an id such as 0x0120D5... also matches
                // the lowercase prefix.
                if (entry.Descendants(d + "Id").FirstOrDefault().Descendants(d + "StringValue").FirstOrDefault().Value.ToLower().StartsWith("0x0120d5"))
                {
                    hasDocSet = true;
                    break;
                }
            }
            return hasDocSet;
        }

        /// <summary>
        /// Runs a lite operation on one file in a fresh context for the web containing the URL and
        /// returns the string the operation produces.
        /// </summary>
        internal static string PerformLiteOperation(string URL, string uniqueId, LiteOperationType liteOperationType, CheckinType checkInType, string comment)
        {
            string retval = string.Empty;
            // The web URL is derived from the file URL so the context and server-relative path are
            // computed against the same web.
            string webUrl = GetWebUrlFromUrl(URL);
            using (miveRenClientContext ctx = new miveRenClientContext(webUrl, false))
            {
                var fileServerRelativeUrl = GetServerRelativeURLForLiteServer(webUrl, URL);
                Web web = ctx.Web;
                File liteFile;
                try
                {
                    // The first attempt locates the file with the unique id as well as the
                    // server-relative URL.
                    liteFile = RetrieveFileFromServer(web, webUrl, uniqueId, fileServerRelativeUrl);
                    retval = ExecuteLiteOperation(ctx, web, liteFile, webUrl, URL, liteOperationType, checkInType, comment);
                    return retval;
                }
                catch (Exception ex)
                {
                    // After tracing the error, the operation is tried once more with the file
                    // taken straight from its server-relative URL; an exception on this second
                    // attempt is not caught here and reaches the caller.
                    DMFUtilities.Trace.WriteError(ex.ToString());
                    liteFile = web.GetFileByServerRelativeUrl(fileServerRelativeUrl);
                    retval = ExecuteLiteOperation(ctx, web, liteFile, webUrl, URL, liteOperationType, checkInType, comment);
                    return retval;
                }
            }
        }
    }
}
