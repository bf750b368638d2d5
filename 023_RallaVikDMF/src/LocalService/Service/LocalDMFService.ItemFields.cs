namespace RallaVik.DMF.LocalService.Service
{
    using System;
    using System.Net;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Xml.Linq;
    using System.Xml;
    using System.Collections.Generic;
    using System.ServiceModel;

    using RallaVik.SharePoint.WebServices.Core;

    using RallaVik.DMF.Types;
    using RallaVik.DMF.ServiceTypes;
    using RallaVik.DMF.WPFExtensions;
    using RallaVik.DMF.WPFExtensions.Utilities;
    using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
    using RallaVik.DMF.LocalService.Utilities;
    using RallaVik.DMF.ServiceTypes.Rest;
    using RallaVik.DMF.WPFExtensions.Models;
    using RallaVik.DMF.ServiceTypes.DataContracts;
    using RallaVik.DMF.ServiceTypes.ServiceContracts;

    /// <summary>
    /// Class LocalDMFService.
    /// Implements the <see cref="RallaVik.DMF.ServiceTypes.ServiceContracts.ILocalDMFService" />
    /// </summary>
    /// <seealso cref="RallaVik.DMF.ServiceTypes.ServiceContracts.ILocalDMFService" />
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices,
        IRegistryServicesNoCallBack
    {
        /// <summary>
        /// Gets the recycle bin items.
        /// </summary>
        /// <param name="filter">The filter.</param>
        /// <param name="itemstoupdate">The itemstoupdate.</param>
        /// <exception cref="Exception">Server does not exist</exception>
        /// <exception cref="FaultException">Server not in registry</exception>
        public void GetRecycleBinItems(RecycledItemFilter filter, List<Guid> itemstoupdate)
        {
            try
            {
                // Parse filter (get data for list)
                DMFServiceWrapper dmfServiceWrapper =
                    new DMFServiceWrapper(filter.Location.OriginalString);

                IDMFItemsCollection items = new DMFItemsCollection();

                // Subscribers always get a list, and it is empty when itemstoupdate is null. Ids
                // are lowercased so that they compare consistently as strings.
                List<string> changedids = new List<string>();
                if (itemstoupdate != null)
                {
                    changedids = new List<string>();
                    foreach (Guid id in itemstoupdate)
                    {
                        changedids.Add(id.ToString().ToLowerInvariant());
                    }
                }

                string inStr = string.Empty;

                // PageInfo is set to an empty string here so that the ToString call in the request
                // never sees null.
                if (filter.PageInfo == null)
                {
                    filter.PageInfo = string.Empty;
                }

                // The server must be registered. A match on the authority of either Location or
                // WebAppUrl is enough, and the comparison ignores case. WebAppUrl is only checked
                // when it is not blank.
                if (this.GetServers().Count(srv => srv.path.GetLeftPart(UriPartial.Authority).ToLowerInvariant() == filter.Location.GetLeftPart(UriPartial.Authority).ToLowerInvariant()
                    || !string.IsNullOrWhiteSpace(filter.WebAppUrl) && srv.path.GetLeftPart(UriPartial.Authority).ToLowerInvariant() == new Uri(filter.WebAppUrl).GetLeftPart(UriPartial.Authority).ToLowerInvariant()) == 0)
                {
                    // The catch block below spots this error by its message prefix and turns it
                    // into an InvalidServerFault, so the text must stay as it is.
                    throw new Exception("Server does not exist");
                }

                // view def
                // recycle bin = original
                // first stage = first stage
                // second stage = second stage
                string viewDef = string.Empty;
                // A null or empty view name, or the localised "Recycle Bin" name, selects the full
                // bin. A name that matches none of these leaves viewDef empty.
                if (string.IsNullOrEmpty(filter.ViewName) || filter.ViewName == DMFUtilities.DMFLanguageCentre._RecycleBin())
                {
                    viewDef = "RecycleBin";
                }
                else if (filter.ViewName == DMFUtilities.DMFLanguageCentre._FirstStageRecycleBinItems())
                {
                    viewDef = "FirstStageRecycleBin";
                }
                else if (filter.ViewName == DMFUtilities.DMFLanguageCentre._SecondStageRecycleBinItems())
                {
                    viewDef = "SecondStageRecycleBin";
                }

                // On a lite server no request is sent. inStr stays empty, so the code reaches the
                // empty branch below and no callback is raised.
                if (ServiceUtils.IsLiteServer(DMFUtilities.DMFStringProcessing.GetPathAuthority(filter.WebAppUrl)))
                {
                    items.ItemsCollection.Clear();
                }
                else
                {
                    inStr = dmfServiceWrapper.GetRecycleBinItems(filter.Location.OriginalString,
                    filter.PageSize.ToString(),
                    filter.PageInfo.ToString(),
                    filter.OrderBy.ToString(),
                    filter.SortAscending.ToString(),
                    viewDef);
                }

                // The LCID comes from the server entry keyed by WebAppUrl. It is stored on every
                // item as a string and also passed to each item's constructor.
                int lcid = CultureInfoUtils.GetCultureInfo(filter.Location.OriginalString, DMFUtilities.ServerCollection.Current[filter.WebAppUrl], true).LCID;


                // These checks run before any XML parsing. The server's error text becomes the
                // exception message and passes through the catch block unchanged.
                if (StringResourceUtility.IsListViewThresholdException(inStr))
                {
                    throw new Exception(inStr);
                }

                if (inStr.Contains("Recycle Bin is disabled"))
                {
                    throw new Exception(inStr);
                }

                if (!string.IsNullOrEmpty(inStr))
                {
                    // Create a new xml document with returned data.
                    XmlDocument doc = new XmlDocument();
                    doc.LoadXml(inStr);

                    XmlDocument itemdoc = new XmlDocument();
                    itemdoc.LoadXml(inStr);

                    XDocument newdoc = XDocument.Parse(inStr);

                    RecycleBinVM vm = new RecycleBinVM();

                    // Get child node containing all x number of items
                    XElement itemsroot = newdoc.Descendants("items").FirstOrDefault();

                    // Get each item in child node
                    foreach (XElement node in itemsroot.Descendants("item"))
                    {
                        // Every listed attribute must be on each item. One missing attribute
                        // throws, and the whole page is then reported through the catch block.
                        RecycledFileItem newItem = new RecycledFileItem(new Dictionary<string, string>()
                        {
                            { "authoremail", node.Attribute("authoremail").Value },
                            { "authorname", node.Attribute("authorname").Value },
                            { "deletedby", node.Attribute("deletedby").Value },
                            { "deletedbyemail", node.Attribute("deletedbyemail").Value },
                            { "deletedbyid", node.Attribute("deletedbyid").Value },
                            { "deletedbyname", node.Attribute("deletedbyname").Value },
                            { "deleteddate", node.Attribute("deleteddate").Value },
                            { "dirname", node.Attribute("dirname").Value },
                            { "id", node.Attribute("id").Value },
                            { "imageurl", node.Attribute("imageurl").Value },
                            { "itemstate", node.Attribute("itemstate").Value },
                            { "itemtype", node.Attribute("itemtype").Value },
                            { "leafname", node.Attribute("leafname").Value },
                            { "size", node.Attribute("size").Value },
                            { "title", node.Attribute("title").Value },
                            { "lcid", lcid.ToString() }
                        }, lcid);

                        items.ItemsCollection.Add(newItem);
                    }

                    if (itemsroot.Attribute("changetoken") != null)
                    {
                        items.ChangeToken = itemsroot.Attribute("changetoken").Value;
                    }

                    if (itemsroot.Attribute("datetimeformat") != null)
                    {
                        items.DateTimeFormat = itemsroot.Attribute("datetimeformat").Value;
                    }

                    if (itemsroot.Attribute("dateonlyformat") != null)
                    {
                        items.DateOnlyFormat = itemsroot.Attribute("dateonlyformat").Value;
                    }

                    // A missing or empty nextpageinfo is stored as an empty string. Subscribers
                    // get an empty string rather than null when there is no further page.
                    if (itemsroot.Attribute("nextpageinfo") != null &&
                       !string.IsNullOrEmpty(itemsroot.Attribute("nextpageinfo").Value))
                    {
                        items.nextPageInfo = itemsroot.Attribute("nextpageinfo").Value;
                    }
                    else
                    {
                        items.nextPageInfo = string.Empty;
                    }

                    // Add data to collection
                    items.ViewName = filter.ViewName;

                    // Add the schema to the collection
                    items.ListSchema = inStr;

                    // Add correlation Id to the collection
                    items.CorrelationId = filter.CorrelationId;

                    // Send the response
                    string hashCode = this.GetFilterXML(filter);

                    // Let callbacks know about the recycle bin items
                    ProcessCallbacks<IMessageCallbacks>(LocalServiceCallbackSubscribers, (callback) =>
                    {
                        // Every subscriber gets the same items collection, hash, changed ids and
                        // filter.
                        callback.UpdatedRecycleBinItems(items, hashCode, changedids, filter);
                    });


                }
                else
                {
                    // An empty response raises no callback, so subscribers are not told about an
                    // empty page.
                    items.ItemsCollection.Clear();
                }
            }
            catch (Exception err)
            {
                // Indicate that we hit an error
                LocalServiceApplication.Current.TrayApp.NotifyIcon.ShowBalloonTip(
                    10000,
                    DMFUtilities.DMFLanguageCentre._UnexpectedError(),
                    DMFUtilities.DMFLanguageCentre._UnexpectedErrorOccurred(),
                    System.Windows.Forms.ToolTipIcon.Error);

                // This matches the message thrown above. Any other error, including the threshold
                // and disabled-bin messages, is rethrown without being wrapped.
                if (err.Message.StartsWith("Server does not exist"))
                {
                    // The UI culture is captured before the fault reason is built and put back
                    // afterwards, so the thread's UI culture is the same once this block ends.
                    var currentCulture = Thread.CurrentThread.CurrentUICulture;
                    FaultReasonText reason = new FaultReasonText(
                        DMFUtilities.DMFLanguageCentre._ServerNotInRegistry(), Thread.CurrentThread.CurrentUICulture);
                    Thread.CurrentThread.CurrentUICulture = currentCulture;
                    throw new FaultException<InvalidServerFault>(
                        new InvalidServerFault(DMFUtilities.DMFLanguageCentre._ServerNotInRegistry(),
                        DMFUtilities.DMFStringProcessing.GetPathAuthority(filter.Location.OriginalString)),
                        new FaultReason(reason));
                }
                else
                {
                    throw err;
                }
            }
        }

        /// <summary>
        /// Returns data relating to listItemAllFields for a folder, either by item id or by its server relative url
        /// </summary>
        /// <param name="webUrl">web url containing the folder</param>
        /// <param name="itemId">The item id.</param>
        /// <param name="listid">The listid.</param>
        /// <param name="serverRelativeFolderUrl">server relative url to the folder</param>
        /// <returns>XDocument in the form of All Fields data for a folder</returns>
        public XDocument GetFolderServerRelativeListItemAllFields(string webUrl, string itemId, string listid, string serverRelativeFolderUrl)
        {
            // The same trace id is passed to the request and written to the error log, so a
            // failure can be linked to its request.
            Guid traceId = Guid.NewGuid();

            try
            {
                // A non-empty itemId selects the list and item endpoint. Otherwise the folder is
                // looked up by its server-relative url. The folder query string is appended in
                // both cases.
                XDocument xmlDoc = RequestHelper.GetXmlRequestData(
                    (!string.IsNullOrEmpty(itemId)
                        ? webUrl + "/_api/web/Lists(guid'" + listid + "')/Items(" + itemId + ")/Folder/ListItemAllFields?"
                        : SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, serverRelativeFolderUrl, "ListItemAllFields"))
                    + SharePointRESTData.ListItemAllFieldsQueryStringForFolders,
                    webUrl, false, traceId);

                return xmlDoc;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(String.Format("An Exception occured attempting to retrieve ListItemAllField for url \"{0}\". " +
                    "RequestId:{1} \tException Message:{2}", serverRelativeFolderUrl, traceId, ex.Message));
                // Callers get null on any failure, not an exception.
                return null;
            }
        }

        /// <summary>
        /// Gets the user data from a SharePoint On-Premise server
        /// </summary>
        /// <param name="webUrl">Url of the site to retrieve data</param>
        /// <returns>SPLiteUser containing the user data</returns>
        public SPLiteUser GetLiteUserData(string webUrl)
        {
            HttpWebResponse spResponse = null;

            try
            {
                SPLiteUser user = LiteServerUtils.GetCurrentUser(webUrl);

                return user;
            }
            finally
            {
                if (spResponse != null)
                {
                    spResponse.Close();
                }
            }
        }

        /// <summary>
        /// Get file data by server URL
        /// </summary>
        /// <param name="serverRelativeFileUrl">The server url containing all url values</param>
        /// <param name="webUrl">Url location of web</param>
        /// <returns>Returns XDocument containing all data about a file in XML.</returns>
        public XDocument GetFileWithCheckoutUserFields(string serverRelativeFileUrl, string webUrl, CancellationTokenSource cts)
        {
            HttpWebResponse spResponse = null;

            try
            {
                // The "File" prefix keeps this result apart from the "FileItem" entries in
                // GetOnlyFile, because the two come from different endpoints.
                string cacheKey = LocalServiceCache.BuildCacheKey("File", serverRelativeFileUrl);

                XDocument cachedResult;
                if (LocalServiceCache.Default.TryGetValue(cacheKey, out cachedResult))
                {
                    return cachedResult;
                }

                var request = mvWebRequest.CreateGET(SharePointRESTData.ListItemAllFieldsEndPointForFilesWithCheckout(webUrl, serverRelativeFileUrl), webUrl.TrimEnd('/'));

                // Allow thread to terminate at any time
                if (!cts.IsCancellationRequested)
                {
                    spResponse = (HttpWebResponse)request.GetResponse();

                    XDocument fileData = RequestHelper.LoadResponseXDocument(spResponse.GetResponseStream(), null);
                    // The result is cached for 5 seconds only. Calls repeated inside that window
                    // reuse it.
                    LocalServiceCache.Default.Set(cacheKey, fileData, DateTimeOffset.UtcNow.AddSeconds(5));
                    return fileData;
                }

                return null;
            }
            catch(Exception err)
            {
                // The second attempt leaves out the checked-out user fields. Its result is not
                // cached.
                try
                {
                    DMFUtilities.Trace.WriteError("CreateItemAndListFromFilePath - Error retrieving file details for '" + serverRelativeFileUrl + "'. Trying again without checked out user. " + err.ToString());
                    var request = mvWebRequest.CreateGET(SharePointRESTData.ListItemAllFieldsEndPointForFiles(webUrl, serverRelativeFileUrl), webUrl.TrimEnd('/'));

                    // Allow thread to terminate at any time
                    if (!cts.IsCancellationRequested)
                    {
                        spResponse = (HttpWebResponse)request.GetResponse();

                        return RequestHelper.LoadResponseXDocument(spResponse.GetResponseStream(), null);
                    }

                    return null;
                }
                catch (Exception err2)
                {
                    DMFUtilities.Trace.WriteWarning("CreateItemAndListFromFilePath - Error retrieving file details '" + serverRelativeFileUrl + "'. This is most likely not a file. " + err2.ToString());
                    // The shared token is cancelled here, so other work using the same source
                    // stops as well.
                    cts.Cancel();
                    return null;
                }
            }
            finally
            {
                if (spResponse != null)
                {
                    spResponse.Close();
                }
            }
        }

        /// <summary>
        /// Get file data by server URL
        /// </summary>
        /// <param name="serverRelativeFileUrl">The server url containing all url values</param>
        /// <param name="webUrl">Url location of web</param>
        /// <returns>Returns XDocument containing all data about a file in XML.</returns>
        public XDocument GetOnlyFile(string serverRelativeFileUrl, string webUrl, CancellationTokenSource cts)
        {
            HttpWebResponse spResponse = null;

            try
            {
                string cacheKey = LocalServiceCache.BuildCacheKey("FileItem", serverRelativeFileUrl);

                XDocument cachedResult;
                if (LocalServiceCache.Default.TryGetValue(cacheKey, out cachedResult))
                {
                    return cachedResult;
                }

                var request = mvWebRequest.CreateGET(SharePointRESTData.GetFileListItemAllFieldsBasic(webUrl, serverRelativeFileUrl), webUrl.TrimEnd('/'));

                // Allow thread to terminate at any time
                if (!cts.IsCancellationRequested)
                {
                    spResponse = (HttpWebResponse)request.GetResponse();

                    XDocument fileData = RequestHelper.LoadResponseXDocument(spResponse.GetResponseStream(), null);
                    LocalServiceCache.Default.Set(cacheKey, fileData, DateTimeOffset.UtcNow.AddSeconds(5));
                    return fileData;
                }

                return null;
            }
            catch (Exception)
            {
                // Any failure cancels the shared token and returns null, without logging.
                cts.Cancel();
                return null;
            }
            finally
            {
                if (spResponse != null)
                {
                    spResponse.Close();
                }
            }
        }

        /// <summary>
        /// Gets the user fields for item.
        /// </summary>
        /// <param name="serverRelativeFileUrl">File Path</param>
        /// <param name="webUrl">URL of location of file</param>
        /// <param name="server">The server holding the file.</param>
        /// <param name="cts">Cancellation source allowing the request to be abandoned.</param>
        /// <returns>Returns dictionary of object values</returns>
        public Dictionary<string, object> GetUserFieldsForItem(string serverRelativeFileUrl, string webUrl, Server server, CancellationTokenSource cts)
        {
            using (var context = new miveRenClientContext(webUrl.TrimEnd('/'), false))
            {
                var web = context.Web;

                Microsoft.SharePoint.Client.ListItem item;
                // For 365 servers the path API is used with a decoded path. Other servers use the
                // url-based lookup.
                if (Convert.ToBoolean(server.Is365))
                {
                    item = web.GetFileByServerRelativePath(Microsoft.SharePoint.Client.ResourcePath.FromDecodedUrl(serverRelativeFileUrl)).ListItemAllFields;
                }
                else
                {
                    item = web.GetFileByServerRelativeUrl(serverRelativeFileUrl).ListItemAllFields;
                }

                context.Load(item);

                // Allow thread to terminate at any time
                if (!cts.IsCancellationRequested)
                {
                    context.ExecuteQuery();

                    // Only user fields, single or multi-valued, are kept, keyed by internal field
                    // name. A file with no user fields gives an empty dictionary.
                    return item.FieldValues.Where(x => x.Value is Microsoft.SharePoint.Client.FieldUserValue || x.Value is Microsoft.SharePoint.Client.FieldUserValue[]).ToDictionary(x => x.Key, x => x.Value);
                }

                // Null means the token was cancelled before the query ran. This is different from
                // an empty dictionary.
                return null;
            }
        }

        /// <summary>
        /// Gets the site id.
        /// </summary>
        /// <param name="webUrl">The web URL.</param>
        /// <returns>Guid.</returns>
        public Guid GetSiteId(string webUrl)
        {
            return SharePointRESTData.GetSiteId(webUrl);
        }

        /// <summary>
        /// Returns data relating to listItemAllFields for a folder
        /// </summary>
        /// <param name="webUrl">web url containing the folder</param>
        /// <param name="serverRelativeFolderUrl">server relative url to the folder</param>
        /// <returns>XDocument in the form of All Fields data for a folder</returns>
        public XDocument GetFolderListItemAllFields(string webUrl, string serverRelativeFolderUrl)
        {
            HttpWebResponse spResponse = null;

            try
            {
                spResponse =
                    (HttpWebResponse)mvWebRequest.CreateGET(
                            SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint
                                (webUrl, serverRelativeFolderUrl, "ListItemAllFields"), webUrl.TrimEnd('/')).GetResponse();

                XDocument xdoc = RequestHelper.LoadResponseXDocument(spResponse.GetResponseStream(), null);

                return xdoc;
            }
            finally
            {
                if (spResponse != null)
                {
                    spResponse.Close();
                }
            }
        }

        /// <summary>
        /// Gets the user data from a SharePoint On-Premise server
        /// </summary>
        /// <param name="webUrl">Url of the site to retrieve data</param>
        /// <returns>SPLiteUser containing the user data</returns>
        public SPLiteUser GetLiteFolderUserData(string webUrl)
        {
            HttpWebResponse spResponse = null;

            try
            {
                SPLiteUser user = LiteServerUtils.GetCurrentUser(webUrl);

                return user;
            }
            finally
            {
                if (spResponse != null)
                {
                    spResponse.Close();
                }
            }
        }

        /// <summary>
        /// Gets the user fields for folder.
        /// </summary>
        /// <param name="serverRelativeFolderUrl">File Path</param>
        /// <param name="webUrl">URL of location of file</param>
        /// <returns>Returns dictionary of object values</returns>
        public Dictionary<string, object> GetFolderUserFieldsForItem(string serverRelativeFolderUrl, string webUrl)
        {
            using (var context = new miveRenClientContext(webUrl.TrimEnd('/'), false))
            {
                var web = context.Web;

                Microsoft.SharePoint.Client.ListItem item = null;

                // The server type is worked out from the url here, not from a Server flag.
                if (ServiceUtils.Is365Server(webUrl))
                {
                    item = web.GetFolderByServerRelativePath(Microsoft.SharePoint.Client.ResourcePath.FromDecodedUrl(serverRelativeFolderUrl)).ListItemAllFields;
                }
                else
                {
                    item = web.GetFolderByServerRelativeUrl(serverRelativeFolderUrl).ListItemAllFields;
                }
                

                context.Load(item);

                context.ExecuteQuery();

                return item.FieldValues.Where(x => x.Value is Microsoft.SharePoint.Client.FieldUserValue || x.Value is Microsoft.SharePoint.Client.FieldUserValue[]).ToDictionary(x => x.Key, x => x.Value);
            }
        }

        /// <summary>
        /// Gets the site ID of the site containing the specified folder
        /// </summary>
        /// <param name="webUrl">web url where folder is located</param>
        /// <returns>GUID of site in the form the folder resides in</returns>
        public Guid GetFolderSiteId(string webUrl)
        {
            return SharePointRESTData.GetSiteId(webUrl);
        }

        /// <summary>
        /// Gets the basic list item data of a file.
        /// </summary>
        /// <param name="serverRelativeFileUrl">Full Server Path of File</param>
        /// <param name="webUrl">The web URL.</param>
        /// <returns>Returns XDocument containing the basic file data.</returns>
        private XDocument GetFileBasicData(string serverRelativeFileUrl, string webUrl)
        {
            HttpWebResponse spResponse = null;

            try
            {
                spResponse = (HttpWebResponse)mvWebRequest.CreateGET(SharePointRESTData.GetFileListItemAllFieldsBasic(webUrl, serverRelativeFileUrl), webUrl.TrimEnd('/')).GetResponse();

                return RequestHelper.LoadResponseXDocument(spResponse.GetResponseStream(), null);
            }
            finally
            {
                if (spResponse != null)
                {
                    spResponse.Close();
                }
            }
        }

        /// <summary>
        /// Gets the current user from a SharePoint On-Premise server
        /// </summary>
        /// <param name="webUrl">Url of the site to retrieve data</param>
        /// <returns>SPLiteUser containing the user data</returns>
        private SPLiteUser GetLitePublicUserData(string webUrl)
        {
            return LiteServerUtils.GetCurrentUser(webUrl);
        }

        /// <summary>
        /// Get file data, trying first with the checked out user fields.
        /// </summary>
        /// <param name="serverRelativeFileUrl">Full Server Path of File</param>
        /// <param name="webUrl">The web URL.</param>
        /// <returns>Returns XDocument containing the file data.</returns>
        public XDocument GetFileWithoutUserFields(string serverRelativeFileUrl, string webUrl)
        {
            HttpWebResponse spResponse = null;

            try
            {
                // When the first request fails, the second one runs outside any try block, so its
                // errors reach the caller. The finally block closes whichever response was
                // assigned last.
                spResponse = (HttpWebResponse)mvWebRequest.CreateGET(SharePointRESTData.ListItemAllFieldsEndPointForFilesWithCheckout(webUrl, serverRelativeFileUrl), webUrl.TrimEnd('/')).GetResponse();

                return RequestHelper.LoadResponseXDocument(spResponse.GetResponseStream(), null);
            }
            catch (Exception err)
            {
                DMFUtilities.Trace.WriteError(string.Format("Failed to get item data for file '{0}'. Trying without user fields. - {1}", serverRelativeFileUrl, err));
                var request = mvWebRequest.CreateGET(SharePointRESTData.ListItemAllFieldsEndPointForFiles(webUrl, serverRelativeFileUrl), webUrl.TrimEnd('/'));

                spResponse = (HttpWebResponse)request.GetResponse();

                return RequestHelper.LoadResponseXDocument(spResponse.GetResponseStream(), null);
            }
            finally
            {
                if (spResponse != null)
                {
                    spResponse.Close();
                }
            }
        }

        /// <summary>
        /// Gets the field data of the parent list named in the file data.
        /// </summary>
        /// <param name="task">The task returning the file data.</param>
        /// <param name="webUrl">The web URL.</param>
        /// <returns>Returns the list field data.</returns>
        private List GetParentListFieldData(Task<XDocument> task, string webUrl)
        {
            // This reads the Id under the atom link titled "ParentList". It throws if that link or
            // the Id is missing.
            string parentListId = task.Result.Descendants(atom + "link")
                .FirstOrDefault(l => l.Attribute("title") != null && l.Attribute("title").Value == "ParentList")
                .Descendants(d + "Id")
                .FirstOrDefault().Value;

            return this.GetListFieldData(webUrl, parentListId);
        }

        /// <summary>
        /// Gets the field data of a list.
        /// </summary>
        /// <param name="webUrl">The web URL.</param>
        /// <param name="listid">The listid.</param>
        /// <returns>Returns the list field data.</returns>
        private List GetListFieldDataForList(string webUrl, Guid listid)
        {
            return this.GetListFieldData(webUrl, listid.ToString());
        }

        /// <summary>
        /// Gets the regional settings of a server.
        /// </summary>
        /// <param name="webUrl">The web URL.</param>
        /// <param name="server">The server.</param>
        /// <returns>Returns the regional settings.</returns>
        private RegionalSettingsInfo GetRegionalSettings(string webUrl, Server server)
        {
            return LiteServerUtils.GetRegionalSettingsData(webUrl, server);
        }

        /// <summary>
        /// Gets the version data of a file, falling back to the file data without user fields.
        /// </summary>
        /// <param name="uniqueId">The unique id.</param>
        /// <param name="webUrl">The web URL.</param>
        /// <param name="listid">The listid.</param>
        /// <param name="server">The server.</param>
        /// <param name="serverRelativeFileUrl">Full Server Path of File</param>
        /// <returns>Returns XDocument containing the version data.</returns>
        private XDocument GetFileVersionsWithTimeCreated(string uniqueId, string webUrl, Guid listid, Server server, string serverRelativeFileUrl)
        {
            try
            {
                return RequestHelper.LoadResponseXDocument(
                    ((HttpWebResponse)mvWebRequest.CreateGET(SharePointRESTData.GetFileByServerRelativeUrlVersionsWithTimeCreated(webUrl, serverRelativeFileUrl), webUrl.TrimEnd('/')).GetResponse()).GetResponseStream(),
                    null);
            }
            catch (Exception err)
            {
                DMFUtilities.Trace.WriteWarning(string.Format("Failed to get version data for file '{0}'. Trying without user fields - {1}", serverRelativeFileUrl, err));
                // A failed version request is logged as a warning, and the call falls back to the
                // five-argument overload.
                return GetFileWithoutUserFields(serverRelativeFileUrl, webUrl);
            }
        }

        /// <summary>
        /// Gets the user fields for item.
        /// </summary>
        /// <param name="serverRelativeFileUrl">File Path</param>
        /// <param name="webUrl">URL of location of file</param>
        /// <returns>Returns dictionary of object values</returns>
        public Dictionary<string, object> GetUserFieldsForItempublic(string serverRelativeFileUrl, string webUrl)
        {
            using (var context = new miveRenClientContext(webUrl.TrimEnd('/'), false))
            {
                var web = context.Web;

                Microsoft.SharePoint.Client.ListItem item = null;

                if (ServiceUtils.Is365Server(webUrl))
                {
                    // A percent-encoded path is decoded before FromDecodedUrl, so "My%20Docs"
                    // becomes "My Docs" and is not encoded twice.
                    string decodedPath = Uri.UnescapeDataString(serverRelativeFileUrl);
                    item = web.GetFileByServerRelativePath(Microsoft.SharePoint.Client.ResourcePath.FromDecodedUrl(decodedPath)).ListItemAllFields;
                }
                else
                {
                    item = web.GetFileByServerRelativeUrl(serverRelativeFileUrl).ListItemAllFields;
                }

                context.Load(item);

                context.ExecuteQuery();

                return item.FieldValues.Where(x => x.Value is Microsoft.SharePoint.Client.FieldUserValue || x.Value is Microsoft.SharePoint.Client.FieldUserValue[]).ToDictionary(x => x.Key, x => x.Value);
            }
        }

        /// <summary>
        /// Gets the site id.
        /// </summary>
        /// <param name="webUrl">The web URL.</param>
        /// <returns>Guid.</returns>
        public Guid GetSitePublicId(string webUrl)
        {

            return SharePointRESTData.GetSiteId(webUrl);
        }

        /// <summary>
        /// Checks whether the search result url ends with the given text.
        /// </summary>
        /// <param name="res">The search result.</param>
        /// <param name="s">The text to compare.</param>
        /// <returns>True when the url ends with the text.</returns>
        private bool IsUrlSuffix(SiteSearchResult res, string s)
        {
            // s must be no longer than the url, or Substring throws. For example, url "a/b/c" with
            // s "b/c" returns true.
            return s == res.URL.Substring(res.URL.Length - s.Length);
        }

        /// <summary>
        /// Checks whether the search result has the given url.
        /// </summary>
        /// <param name="r">The search result.</param>
        /// <param name="url">The url.</param>
        /// <returns>True when the urls match.</returns>
        private bool IsResultUrl(SiteSearchResult r, string url)
        {
            return r.URL == url;
        }

        /// <summary>
        /// Checks whether the tree item points at the given url.
        /// </summary>
        /// <param name="p">The tree item.</param>
        /// <param name="url">The url.</param>
        /// <returns>True when the decoded paths match, ignoring case and surrounding slashes.</returns>
        private bool IsTreeItemPath(TreeItemVM p, string url)
        {
            // The comparison decodes both paths, trims slashes at either end and ignores case. For
            // example, "/sites/a%20b/" matches "sites/A B". A blank Path never matches.
            return !string.IsNullOrWhiteSpace(p.Path)
                && string.Equals(
                    System.Web.HttpUtility.UrlDecode(p.Path.Trim('/')),
                    System.Web.HttpUtility.UrlDecode(url.Trim('/')),
                    StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>
        /// Checks whether the taxonomy term is the anchor term.
        /// </summary>
        /// <param name="t">The taxonomy term.</param>
        /// <param name="anchorId">The anchor id.</param>
        /// <returns>True when the term has the anchor id.</returns>
        private bool IsAnchorTerm(TaxonomyTerm t, Guid anchorId)
        {
            // A term with no Id never matches.
            return t.Id.HasValue && t.Id.Value == anchorId;
        }
    }
}
