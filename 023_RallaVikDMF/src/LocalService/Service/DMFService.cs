/*
 * Answers document-management calls for SharePoint locations as a WCF service, picking a route on
 * each call. It can forward the call to a remote DMF web service through a DMFServiceWrapper built
 * by dmfService. When ServiceUtils reports a lite server, it does the work locally through
 * LiteServerUtils and CSOM client contexts instead. Some calls go straight to the SharePoint REST
 * API through RequestHelper. One shared instance handles all concurrent calls, so per-call state
 * lives in locals and in LocalServiceCache, which keeps content types, list details, folder
 * details and folder-level defaults for seconds to minutes. Copy, Move and ImportWithVersions
 * rebuild a file's history by uploading old versions one at a time and checking each in as major
 * or minor from its label, while ExportWithVersions packs those versions into a zip.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Xml;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.Cache;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.Utilities;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using RallaVik.SharePoint.WebServices.DMF.DMF;
using Microsoft.SharePoint.Client.UserProfiles;
using Microsoft.SharePoint.Client.RecordsRepository;
using System.Collections;
using System.IO;
using System.IO.Packaging;
using System.Xml.Linq;
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Text;
using System.Web;
using Microsoft.SharePoint.Client.Taxonomy;
using RallaVik.SharePoint.Types;
using System.Reflection;
using log4net;
using RallaVik.DMF.WPFExtensions;
using Aspose.Email;
using Rest = RallaVik.DMF.ServiceTypes.Rest;
using FileVersion = Microsoft.SharePoint.Client.FileVersion;

namespace RallaVik.DMF.LocalService.Service
{
    /// <summary>
    /// One object serves every call, and ConcurrencyMode.Multiple lets calls run on it at the same
    /// time. With UseSynchronizationContext off, they run on pool threads rather than a UI context.
    /// The class therefore declares no instance fields: wrappers, client contexts and XML documents
    /// are created inside each method. Shared data goes only through LocalServiceCache.
    /// IncludeExceptionDetailInFaults sends the details of an unhandled exception, such as the one
    /// GetWebDetails rethrows, to the client in the fault.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, IncludeExceptionDetailInFaults = true,
        UseSynchronizationContext = false, ConcurrencyMode = ConcurrencyMode.Multiple,
        Namespace = "http://rallavik.com.au/localservices")]
    public class DMFService : IDMFService, IDMFWebService
    {
        #region Properties

        /// <summary>
        /// The single process-wide instance. The static constructor fills it once before first use,
        /// and the private constructor keeps other code from making a second one.
        /// </summary>
        public static DMFService Current { get; }

        static DMFService()
        {
            Current = new DMFService();
        }

        private DMFService()
        {
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Builds a fresh DMFServiceWrapper for every forwarded call; no wrapper is reused between
        /// calls. The server entry for the URL comes from ServiceUtils.GetServerFromUrl. If no
        /// entry is found, or the lookup throws, the wrapper is still built with a null server. A
        /// caller therefore always gets a wrapper back, and any problem shows up when the wrapper
        /// method runs. timeoutmultiplier is handed through unchanged; Move passes 6 for its
        /// forwarded moves, and every other caller uses the default of 1.
        /// </summary>
        private DMFServiceWrapper dmfService(string url, int timeoutmultiplier = 1)
        {
            try
            {
                var server = ServiceUtils.GetServerFromUrl(url);
                return server != null ? new DMFServiceWrapper(url, server, timeoutmultiplier) : new DMFServiceWrapper(url, null, timeoutmultiplier);
            }
            catch (Exception)
            {
                return new DMFServiceWrapper(url, null, timeoutmultiplier);
            }
        }

        #endregion

        #region IDMFService Members

        public void CheckReady()
        {
        }

        public void WriteInformation(string message)
        {
        }

        public void WriteWarning(string message)
        {
        }

        public void WriteError(string message)
        {
        }

        #endregion

        #region IDMFWebService Members

        #region IDMFWebService Members 5.7

        // Called at start
        public XmlElement GetValidSites(string sThisServer)
        {
            // Most members below follow one pattern. They test the URL with
            // ServiceUtils.IsLiteServer, answer lite servers locally, and send everything else to
            // the wrapper. The wrapper result is cast to XmlElement where the contract needs one,
            // so a result of any other type throws InvalidCastException to the caller. This one
            // has no lite branch.
            return (XmlElement)dmfService(sThisServer).GetValidSites(sThisServer);
        }

        public XmlElement GetValidSitesWithFormsAuth(string sThisServer, string sUser, string sPassword)
        {
            // The user name and password are handed to the wrapper as given; nothing is kept on
            // this instance, which every caller shares.
            return (XmlElement)dmfService(sThisServer).GetValidSitesWithFormsAuth(sThisServer, sUser, sPassword);
        }

        public XmlElement AdvancedGetBDCFinders(string url, string sLOBInstanceName, string sEntity)
        {
            // url only picks which server's wrapper to use; the BDC instance, entity and finder
            // names go through as given.
            return (XmlElement)dmfService(url).AdvancedGetBDCFinders(sLOBInstanceName, sEntity);
        }

        public DataSet AdvancedQueryBDC(string url, string sLOBInstanceName, string sEntity, string sQueryString, string sFieldName, string sFinderName)
        {
            return dmfService(url).AdvancedQueryBDC(sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName);
        }

        // Called when viewing Recycle bin
        public string GetRecycleBinItems(string url, string pageSize, string pagingInfo, string orderBy, string sortAscending, string view)
        {
            // Lite servers get null from all four recycle-bin operations instead of a result, so
            // the client has to treat null as "not available here" rather than as an empty bin.
            if (ServiceUtils.IsLiteServer(url))
            {
                return null;
            }
            return dmfService(url).GetRecycleBinItems(url, pageSize, pagingInfo, orderBy, sortAscending, view);
        }

        // Called when restoring a file
        public string RestoreFiles(string url, string[] filePaths)
        {
            if (ServiceUtils.IsLiteServer(url))
            {
                return null;
            }
            return dmfService(url).RestoreFiles(url, filePaths);
        }

        // Called when restoring items in recycle bin
        public string RestoreRecycleBinItems(string url, string[] ids, string pageSize, string pagingInfo, string orderBy, string sortAscending,
            string view)
        {
            if (ServiceUtils.IsLiteServer(url))
            {
                return null;
            }
            // The paging, ordering and view arguments pass through as strings, so the wrapper and
            // its server decide how they are parsed.
            return dmfService(url).RestoreRecycleBinItems(url, ids, pageSize, pagingInfo, orderBy, sortAscending, view);
        }

        // Called when deleting items in recycle bin
        public string DeleteRecycleBinItems(string url, string[] ids, string pageSize, string pagingInfo, string orderBy, string sortAscending,
            string view)
        {
            if (ServiceUtils.IsLiteServer(url))
            {
                return null;
            }
            return dmfService(url).DeleteRecycleBinItems(url, ids, pageSize, pagingInfo, orderBy, sortAscending, view);
        }
        #endregion

        // Called at start
        public XmlElement SiteTreeQueryPaged(string sThisServer, string sQuery, string sIncludeDocLibs, int startrow)
        {
            if (ServiceUtils.IsLiteServer(sThisServer))
            {
                // The lite route has no paging: startrow is not passed on, and the query runs
                // against the web URL derived from sThisServer instead of the raw address.
                return LiteServerUtils.SiteTreeQuery(GetWebUrlFromUrl(sThisServer), sQuery, sIncludeDocLibs);
            }

            return (XmlElement)dmfService(sThisServer).SiteTreeQueryPaged(sThisServer, sQuery, sIncludeDocLibs, startrow);
        }

        public XmlElement SiteTreeQueryWithUniqueLibsPaged(string sThisServer, string sQuery, string sIncludeDocLibs, int startrow)
        {
            if (ServiceUtils.IsLiteServer(sThisServer))
            {
                // Same split as SiteTreeQueryPaged: lite servers get the unpaged unique-library
                // query against the derived web URL, and startrow only reaches the wrapper.
                return
                    LiteServerUtils.SiteTreeQueryWithUniqueLibs(GetWebUrlFromUrl(sThisServer), sQuery,
                        sIncludeDocLibs);
            }
            return (XmlElement)dmfService(sThisServer).SiteTreeQueryWithUniqueLibsPaged(sThisServer, sQuery, sIncludeDocLibs, startrow);
        }

        public XmlElement searchSP2(string siteURL, string sql, bool trimDuplicates, bool enableStemming)
        {
            // Search has no lite branch. Every server type goes through the wrapper's
            // searchSharePoint2 with the trim and stemming flags unchanged.
            return (XmlElement)dmfService(siteURL).searchSharePoint2(siteURL, sql, trimDuplicates, enableStemming);
        }

        public XmlElement UploadFile(byte[] FileData, string ListName, XmlElement xmlPropertyUpdates, string FolderURL, string sFileURL,
            bool Compression)
        {
            // The wrapper is chosen from FolderURL, while sFileURL is passed separately as the
            // target; Compression is forwarded for the wrapper to act on.
            return (XmlElement)dmfService(FolderURL).UploadFile(FileData, ListName, xmlPropertyUpdates, FolderURL, sFileURL, Compression);
        }

        // Called when setting metadata into properties dialog window
        public XmlElement SetFileProperties(string url, string ListName, XmlElement xmlPropertyUpdates, string webID, string itemID,
            bool checkIn)
        {
            // url only selects the server; the item itself is named by ListName, webID and itemID,
            // and checkIn is forwarded with the property updates.
            return (XmlElement)dmfService(url).SetFileProperties(ListName, xmlPropertyUpdates, webID, itemID, checkIn);
        }

        public string SetEDLSForFile(string filepath)
        {
            return dmfService(filepath).SetEDLSForFile(filepath);
        }

        public Dictionary<string, string> GetLiteListItemValuesFromPath(string url, string sFileName, string listId)
        {
            // Reads one file's field values from a lite server into a new dictionary copied from
            // item.Values, so rewriting taxonomy fields leaves the item's own map untouched. It
            // returns null when the item or its values are missing. It also returns null on any
            // exception, which is written to the error trace. A non-GUID listId makes new Guid
            // throw, so it ends up on that same null path.
            try
            {
                var item = SPFileItem.CreateFromFilePath(sFileName, url, new Guid(listId));
                if (item?.Values != null)
                {
                    var keyValues = new Dictionary<string, string>(item.Values);

                    // Only fields whose SourceType starts with "TaxonomyField" are rewritten;
                    // their stored value is replaced by the terms
                    // LiteServerUtils.GetLiteTermsForItem returns for this item. ItemID must parse
                    // as an int, or int.Parse throws and the whole call returns null.
                    foreach (var fld in item.Fields.Where(f => f.Value.SourceType.StartsWith("TaxonomyField")).Select(f => f.Value))
                    {
                        var liteterms = LiteServerUtils.GetLiteTermsForItem(item.SitePath, item.ListID, int.Parse(item.ItemID),
                                                                         fld.InternalName);
                        // Terms are joined as Name|ID with ";#" between them. For terms (Red, 11)
                        // and (Blue, 12) the loop first sets "Red|11", then appends to give
                        // "Red|11;#Blue|12". With no terms the field is set to the empty string,
                        // replacing whatever value it had.
                        var strTerms = string.Empty;
                        foreach (var term in liteterms)
                        {
                            if (string.IsNullOrEmpty(strTerms))
                            {
                                strTerms = term.Name + "|" + term.ID;
                            }
                            else
                            {
                                strTerms = strTerms + ";#" + term.Name + "|" + term.ID;
                            }
                        }
                        keyValues[fld.InternalName] = strTerms;
                    }
                    return keyValues;
                }
                else return null;
            }
            catch (Exception ex)
            {

                DMFUtilities.Trace.WriteError(ex.ToString());
                return null;
            }
        }

        public List<Dictionary<string,string>> GetLiteListItemsValuesFromPath(string url, Dictionary<string, string> sFileNames, string listId)
        {
            // Multi-file form of GetLiteListItemValuesFromPath: it walks sFileNames.Keys and adds
            // one dictionary per file that resolves. A file that fails or yields no values is
            // logged or skipped without a placeholder. After any skip, positions in the returned
            // list no longer line up with the input order, and callers should not match entries by
            // index.
            var dicts = new List<Dictionary<string, string>>();
            foreach (var file in sFileNames.Keys)
            {
                try
                {
                    var weburl = GetWebUrlFromUrl(url);
                    // Unlike the single-file form, this resolves the web URL from url first and
                    // builds the item against that web rather than against the raw url.
                    var item = SPFileItem.CreateFromFilePath(file, weburl, new Guid(listId));
                    if (item?.Values != null)
                    {
                        var keyValues = new Dictionary<string, string>(item.Values);

                        foreach (var fld in item.Fields.Where(f => f.Value.SourceType.StartsWith("TaxonomyField")).Select(f => f.Value))
                        {
                            var liteterms = LiteServerUtils.GetLiteTermsForItem(item.SitePath, item.ListID, int.Parse(item.ItemID),
                                                                             fld.InternalName);
                            var strTerms = string.Empty;
                            foreach (var term in liteterms)
                            {
                                if (string.IsNullOrEmpty(strTerms))
                                {
                                    strTerms = term.Name + "|" + term.ID;
                                }
                                else
                                {
                                    strTerms = strTerms + ";#" + term.Name + "|" + term.ID;
                                }
                            }
                            // Same term format as the single-file method, for example
                            // "Red|11;#Blue|12", written under the field's internal name.
                            keyValues[fld.InternalName] = strTerms;
                        }

                        dicts.Add(keyValues);
                    }
                }
                catch (Exception ex)
                {

                    DMFUtilities.Trace.WriteError(ex.ToString());
                }
            }
            return dicts;
        }

        public XmlElement GetListItemsFromPath(string url, Dictionary<string, string>sFileNames , string listId)
        {
            // Non-lite servers get only the file names (the dictionary keys) through the wrapper;
            // listId is not sent.
            if (!ServiceUtils.IsLiteServer(url))
            {
                return (XmlElement)dmfService(url).GetListItemsFromPath(sFileNames.Keys.ToArray());
            }
            // For lite servers the result is an <items> root holding one serialized SPFileItem
            // element per file that could be built.
            XmlDocument parentDoc = new XmlDocument();
            XmlNode parentNode = parentDoc.CreateNode(XmlNodeType.Element, "items", "");
            parentDoc.AppendChild(parentNode);
            var filesData = new ConcurrentBag<XmlDocument>();
            // Files are resolved in parallel. Each worker builds its own XmlDocument and puts it
            // in a ConcurrentBag, because parentDoc and a plain list are not safe for concurrent
            // writes. The bag does not keep input order, so the order of the returned items is not
            // tied to the order of sFileNames.
            Parallel.ForEach(sFileNames, sFile =>
            {
                try
                {
                    // A missing or malformed listId becomes Guid.Empty instead of throwing, unlike
                    // the two dictionary methods above, which call new Guid directly.
                    Guid guid = Guid.TryParse(listId, out var parsedGuid) ? parsedGuid : Guid.Empty;
                    var weburl = GetWebUrlFromUrl(url);

                    var item = SPFileItem.CreateFromFilePath(sFile.Key, weburl, guid);
                    // A file that cannot be resolved is skipped silently, with no trace entry.
                    if (item == null)
                    {
                        return;
                    }

                    // miveRenLiteList is registered as a known type so an item that holds one can be
                    // serialized.
                    DataContractSerializer serializer = new DataContractSerializer(typeof(SPFileItem), new List<Type> { typeof(miveRenLiteList) });
                    using (var ms = new MemoryStream())
                    {
                        // The item is serialized into memory, and the bytes are decoded as UTF-8,
                        // the serializer's default encoding for a stream. The text is then loaded
                        // into a separate XmlDocument per file, which stays local to this worker
                        // thread.
                        serializer.WriteObject(ms, item);
                        ms.Position = 0;
                        byte[] byteArray = ms.ToArray();
                        string ser = Encoding.UTF8.GetString(byteArray);
                        XmlDocument doc = new XmlDocument();
                        doc.LoadXml(ser);
                        filesData.Add(doc);
                    }

                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteWarning($"Exception occurred in GetListItemsFromPath: {ex}");
                }
            });

            // Merging happens on the calling thread after Parallel.ForEach has returned, so
            // parentDoc is only ever touched by one thread.
            foreach (var file in filesData)
            {
                var node = file.DocumentElement;

                    if (node != null)
                    {
                        // ImportNode makes a deep copy owned by parentDoc; appending a node that
                        // belongs to another XmlDocument would throw.
                        XmlNode importedNode = parentDoc.ImportNode(node, true);
                        parentNode.AppendChild(importedNode);
                    }
            }

            // When no file could be serialized, the caller gets null rather than an empty <items/>
            // element.
            if (!filesData.Any())
            {
                return null;
            }
            return parentDoc.DocumentElement;
        }

        // Called when querying a folder after opening a Doc library folder
        public XmlElement GetListItem(string url, string sWebID, string sDocumentLibraryName, string sUniqueID)
        {
            if (ServiceUtils.IsLiteServer(url))
            {
                // On a lite server the list id is unknown here, so Guid.Empty is passed. sUniqueID
                // is converted with Convert.ToInt32, so it must hold a numeric item id; a
                // GUID-style value throws FormatException to the caller. The non-lite route passes
                // it through as a string.
                var weburl = GetWebUrlFromUrl(url);
                var server = ServiceUtils.GetServerFromUrl(url);
                return
                    LiteServerUtils.CreateLiteListItemFromFileID(Guid.Empty, sDocumentLibraryName, Convert.ToInt32(sUniqueID),
                        weburl, LiteServerUtils.GetServerRelativeURLForLiteServer(weburl, url), server).ItemXML;
            }
            return (XmlElement)dmfService(url).GetListItem(sWebID, sDocumentLibraryName, sUniqueID);
        }

        // Called when querying a folder after opening a Doc library folder
        public XmlElement GetListItemByID(string url, string sWebID, string listId, string sDocumentLibraryName, string sID)
        {
            if (ServiceUtils.IsLiteServer(url))
            {
                // Lite lookup by numeric item id within the list given by listId. listId must be a
                // valid GUID, or new Guid throws. sWebID is only used by the wrapper route.
                var weburl = GetWebUrlFromUrl(url);
                var server = ServiceUtils.GetServerFromUrl(url);
                return
                    LiteServerUtils.CreateLiteListItemFromFileID(new Guid(listId), sDocumentLibraryName, Convert.ToInt32(sID),
                        weburl, LiteServerUtils.GetServerRelativeURLForLiteServer(weburl, url), server).ItemXML;
            }
            return (XmlElement)dmfService(url).GetListItemByID(sWebID, sDocumentLibraryName, sID);
        }

        public XmlElement GetFolderChangesForFolder(string SiteID, string WebID, string listid, string ServerURL, string LastChangeToken, string folderurl)
        {
            // Change tracking for a folder is only done by the wrapper; ServerURL picks it, and
            // the change token and folder URL are passed as received.
            return (XmlElement)dmfService(ServerURL).GetFolderChangesForFolder(SiteID, WebID, listid, ServerURL, LastChangeToken, folderurl);
        }

        public string GetEmailFromExchange(string url, string UserName)
        {
            // url only picks the server; the user name goes to the wrapper's Exchange lookup
            // unchanged.
            return dmfService(url).GetEmailFromExchange(UserName);
        }

        public string GetSiteCollectionsCount(string ServerURL)
        {
            // For lite servers the count comes from the web URL derived from ServerURL, not from
            // the raw address.
            if (ServiceUtils.IsLiteServer(ServerURL))
            {
                return LiteServerUtils.GetSiteCollectionsCount(GetWebUrlFromUrl(ServerURL));
            }
            return dmfService(ServerURL).GetSiteCollectionsCount(ServerURL);
        }

        public string GetCustomSearchPage(string url)
        {
            if (ServiceUtils.IsLiteServer(url))
            {
                return LiteServerUtils.GetCustomSearchPage(GetWebUrlFromUrl(url));
            }
            return dmfService(url).GetCustomSearchPage();
        }

        public XmlElement GetServerConfig(string url)
        {
            // Server configuration has no lite branch, so a lite URL is also sent through the
            // wrapper.
            return (XmlElement)dmfService(url).GetServerConfig();
        }

        public XmlElement FindUsersByGroupId(string webUrl, int groupId, string filter, int principalType)
        {
            // There is no lite test here: user lookup always goes through
            // LiteServerUtils.FindUsers, whatever the server type. FindUsersAndGroups below uses
            // the same call with principal type 0 and group id 0.
            return LiteServerUtils.FindUsers(webUrl, filter, principalType, groupId);
        }

        public XmlElement FindUsersAndGroups(string webUrl, string filter)
        {
            return LiteServerUtils.FindUsers(webUrl, filter, 0, 0);
        }

        public XmlElement GetFarmLicence(string url, string productCode)
        {
            return (XmlElement)dmfService(url).GetFarmLicence(productCode);
        }

        public XmlElement GetContentTypesByUrl(string weburl, string listurl, string listid, string itemId)
        {
            // The cache key is built from listurl alone, and the cache is consulted before the
            // server type is known. Only non-lite results are stored, and they live for 10
            // seconds. For example, two calls for the same list 3 seconds apart make one wrapper
            // request; a call 12 seconds later makes another. Lite results are never stored, so
            // lite lists are fetched on every call.
            var key = LocalServiceCache.BuildCacheKey("ContentTypes", listurl);
            if (LocalServiceCache.Default.TryGetValue(key, out XmlElement xRetVal))
            {
                return xRetVal;
            }

            if (ServiceUtils.IsLiteServer(weburl))
            {
                return LiteServerUtils.GetContentTypesByUrl(weburl, listurl, listid, itemId);
            }
            else
            {
                xRetVal = (XmlElement)dmfService(weburl).GetContentTypesByUrl(weburl, listurl);
                LocalServiceCache.Default.Set(key, xRetVal, DateTimeOffset.UtcNow.AddSeconds(10));
                return xRetVal;
            }
        }

        public string GetDocumentInfoFromFileName(string FileName)
        {
            // The lite test runs on the web URL derived from the file name, not on the file name
            // itself, before choosing LiteServerUtils or the wrapper.
            if (ServiceUtils.IsLiteServer(GetWebUrlFromUrl(FileName)))
            {
                return LiteServerUtils.GetDocumentInfoFromFileName(GetWebUrlFromUrl(FileName), FileName);
            }
            return dmfService(FileName).GetDocumentInfoFromFileName(FileName);
        }

        public string GetDocumentInfo(string Site, string FolderName, string Leaf)
        {
            // No lite branch: document info by folder and leaf always comes from the wrapper
            // chosen by Site.
            return dmfService(Site).GetDocumentInfo(Site, FolderName, Leaf);
        }

        // Called from E-Discover, Copy/Move file
        public byte[] GetFile(string Site, string FolderName, string Leaf, string uniqueId)
        {
            // Lite route: the file is located through a CSOM context on Site. It is downloaded
            // with OpenBinaryDirect from the path FolderName/Leaf, so FolderName is expected in
            // server-relative form. uniqueId is not used on this route.
            if (ServiceUtils.IsLiteServer(Site))
            {
                using (miveRenClientContext ctx = new miveRenClientContext(Site, false))
                {
                    var file = ctx.Web.GetFileByServerRelativeUrl($"{FolderName}/{Leaf}");
                    ctx.Load(file, f => f.ListItemAllFields);
                    ctx.ExecuteQuery();
                    using (var stream = Microsoft.SharePoint.Client.File.OpenBinaryDirect(ctx, $"{FolderName}/{Leaf}").Stream)
                    {
                        // The buffer is sized from the File_x0020_Size list field, parsed with the
                        // current culture. The loop keeps reading until the buffer is full or Read
                        // returns 0. For a size of 10 with reads of 6 and then 4, offset goes 0 to
                        // 6 to 10. If the stream ends early, the unread tail of the buffer stays
                        // zero-filled.
                        long fileSize = long.Parse(file.ListItemAllFields["File_x0020_Size"].ToString(), NumberFormatInfo.CurrentInfo);
                        byte[] buffer = new byte[fileSize];
                        int offset = 0;
                        int remainingContent = (int)fileSize;
                        while (remainingContent > 0)
                        {
                            int read = stream.Read(buffer, offset, remainingContent);
                            if (read == 0)
                            {
                                break;
                            }
                            remainingContent -= read;
                            offset += read;
                        }

                        return buffer;
                    }
                }
            }
            else
            {
                // On non-lite servers the DMFSettings flag picks between a plain HTTP GET of the
                // file URL and the wrapper's GetFile.
                if (DMFUtilities.DMFSettings.Current.UseHttpGetForDownload.Value)
                {
                    using (var wc = new mvWebClient(Site))
                    {
                        var fullFilePath = string.Format("{0}/{1}/{2}", Site.Trim('/'), FolderName.Trim('/'), Leaf.Trim('/'));
                        return wc.DownloadData(fullFilePath);
                    }
                }
                else
                {
                    return dmfService(Site).GetFile(Site, FolderName, Leaf);
                }
            }
        }

        // Called from E-Discover, Copy/Move file
        public byte[] GetVersionFromFilePath(string filePath, string version)
        {
            if (ServiceUtils.IsLiteServer(filePath))
            {
                // Lite versions come from LiteServerUtils with the derived web URL; the wrapper is
                // chosen by the file path itself.
                return LiteServerUtils.GetVersionFromFilePath(GetWebUrlFromUrl(filePath), filePath, version);
            }
            return dmfService(filePath).GetVersionFromFilePath(filePath, version);
        }

        /// <summary>
        /// Static helper shared with GetFileFromFilePath. Any failure is logged and returned as an
        /// empty array, so a caller cannot tell a missing file from a zero-length one.
        /// </summary>
        public static byte[] GetFileFromPathLite(string webUrl, string filePath)
        {
            try
            {
                var serverRelativeUrl = LiteServerUtils.GetServerRelativeURLForLiteServer(webUrl, filePath);
                
                using (miveRenClientContext ctx = new miveRenClientContext(webUrl, false))
                {
                    // Servers that support the path selector get GetFileByServerRelativePath with
                    // a decoded ResourcePath. Others get the URL-based lookup.
                    var pathSelectorSupported = DMFUtilities.ServerUtils.ServerSupportsPathSelector(webUrl);
                    var webFile = pathSelectorSupported
                        ? ctx.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeUrl))
                        : ctx.Web.GetFileByServerRelativeUrl(serverRelativeUrl);

                    // OpenBinaryStream only queues the request. result.Value is usable only after
                    // ExecuteQuery, which is why the query runs before the stream is read.
                    var result = webFile.OpenBinaryStream();
                    ctx.ExecuteQuery();
                    using (var stream = result.Value)
                    {
                        using (var memoryStream = new MemoryStream())
                        {
                            stream.CopyTo(memoryStream);
                            return memoryStream.ToArray();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                return new byte[0];
            }
        }

        public byte[] GetFileFromFilePath(string webUrl, string filePath)
        {
            if (ServiceUtils.IsLiteServer(webUrl))
            {
                // Same three-way choice as GetFile, but with a full path. For lite servers the
                // path is resolved against webUrl; the HTTP GET uses filePath as given; the
                // wrapper is picked from filePath rather than webUrl.
                return GetFileFromPathLite(webUrl, filePath);
            }
            else
            {
                if (DMFUtilities.DMFSettings.Current.UseHttpGetForDownload.Value)
                {
                    using (var wc = new mvWebClient(webUrl))
                    {
                        return wc.DownloadData(filePath);
                    }
                }
                else
                {
                    return dmfService(filePath).GetFileFromFilePath(filePath);
                }
            }
        }
        #region funcs

        public string CheckOut(string URL, string uniqueId)
        {
            // Kept for callers without a web URL; it delegates with an empty one.
            return CheckOutWithWebUrl(URL, uniqueId, string.Empty);
        }

        // Called when checking out a file
        public string CheckOutWithWebUrl(string URL, string uniqueId, string weburl)
        {
            // On lite servers the check-out goes through PerformLiteOperation with MinorCheckIn
            // and an empty comment as its remaining arguments. Any failure is traced in full, and
            // the caller only receives "<URL> does not exist.", whatever the real cause was.
            if (ServiceUtils.IsLiteServer(URL))
            {
                try
                {
                    return LiteServerUtils.PerformLiteOperation(URL, uniqueId, LiteOperationType.CheckOut, CheckinType.MinorCheckIn, string.Empty);
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError(ex.ToString());
                    return URL + " does not exist.";
                }
            }
            // The wrapper receives only the URL; uniqueId and weburl are not sent on this route.
            return dmfService(URL).CheckOut(URL);
        }

        public string CheckInWithWebUrl(string URL, string uniqueId, string Comment, string webUrl)
        {
            if (ServiceUtils.IsLiteServer(URL))
            {
                try
                {
                    // Lite check-in is always minor here. Unlike check-out, a failure returns the
                    // full exception text to the caller as the result string.
                    return LiteServerUtils.PerformLiteOperation(URL, uniqueId, LiteOperationType.CheckIn, CheckinType.MinorCheckIn, Comment);
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError(ex.ToString());
                    return ex.ToString();
                }
            }
            // The non-lite check-in passes no check-in type, so the wrapper's own default applies.
            return dmfService(URL).CheckIn(URL, Comment);
        }

        // Called when checking in a file
        public string CheckInWithTypeAndWebUrl(string URL, string uniqueId, string Comment, int checkInType, string webUrl)
        {
            if (ServiceUtils.IsLiteServer(URL))
            {
                try
                {
                    // checkInType is cast straight to CheckinType with no range check, so any
                    // integer reaches PerformLiteOperation unchanged.
                    return LiteServerUtils.PerformLiteOperation(URL, uniqueId, LiteOperationType.CheckIn, (CheckinType)checkInType, Comment);
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError(ex.ToString());
                    return ex.ToString();
                }
            }
            // The same integer goes to the wrapper's three-argument CheckIn overload.
            return dmfService(URL).CheckIn(URL, Comment, checkInType);
        }

        public string CheckInWithType(string URL, string uniqueId, string Comment, int checkInType)
        {
            // Convenience overload that delegates with an empty web URL.
            return CheckInWithTypeAndWebUrl(URL, uniqueId, Comment, checkInType, string.Empty);
        }
         #endregion

        // Called when adding new doc library
        public XmlElement GetValidDocLibTemplates(string Site)
        {
            if (ServiceUtils.IsLiteServer(Site))
            {
                // Lite templates are read against the derived web URL rather than the raw Site
                // address.
                return LiteServerUtils.GetValidDocLibTemplates(GetWebUrlFromUrl(Site));
            }
            return (XmlElement)dmfService(Site).GetValidDocLibTemplates(Site);
        }

        // Called when adding new doc library
        public string DMFCustomAddDocLibWithQuickLaunch(string Site, string DocLibName, string DocLibDescr, string CustomTemplateTemplate,
            bool AddToQuickLaunch)
        {
            if (ServiceUtils.IsLiteServer(Site))
            {
                // Lite libraries are created through LiteServerUtils against the derived web URL;
                // the quick-launch flag is passed in both routes.
                return
                    LiteServerUtils.DMFCustomAddDocLib(GetWebUrlFromUrl(Site), DocLibName, DocLibDescr, CustomTemplateTemplate,
                        AddToQuickLaunch);
            }
            return dmfService(Site).DMFCustomAddDocLibWithQuickLaunch(Site, DocLibName, DocLibDescr, CustomTemplateTemplate, AddToQuickLaunch);
        }

        // Called on dragging and dropping one file onto another
        public string Copy(string SourceWeb, string SourceDocLib, string SourceFullFilePath, string SourceFileUniqueId, string DestinationWeb,
            string DestinationDocLib, string DestinationLibTitle, string DestinationFile, bool OverWrite, string PropertyXml)
        {
            string rv;

            var destFilePath = DestinationWeb + "/" + DestinationDocLib + "/" + DestinationFile;
            if (!string.IsNullOrEmpty(SourceWeb) &&
                SourceWeb.TrimEnd('/') == DestinationWeb.TrimEnd('/'))
            {
                try
                {
                    var serverSourceUrl = GetWebUrlFromUrl(SourceWeb);
                    var serverDestinationUrl = GetWebUrlFromUrl(DestinationWeb);

                    try
                    {
                        // The second constructor argument is true only when
                        // LiteServerUtils.GetServerMajorVersion returns 14 for the source web.
                        var ctx = new miveRenClientContext(serverSourceUrl,
                            LiteServerUtils.GetServerMajorVersion(serverSourceUrl) == 14);
                        var srcFileServRelUrl =
                            LiteServerUtils.GetServerRelativeURLForLiteServer(serverSourceUrl, SourceFullFilePath);
                        // Both the source (by unique id and server-relative URL) and the
                        // destination (by URL only) are read through the same source context,
                        // since both are on one web. Two round trips run: the first loads the
                        // source's list item and URL, the second the destination's Exists flag,
                        // which CopyToSameLocation needs to pick its method.
                        var sourceFile = LiteServerUtils.RetrieveFileFromServer(ctx.Web, SourceWeb, SourceFileUniqueId, srcFileServRelUrl);
                        ctx.Load(sourceFile, f => f.ListItemAllFields, f => f.ServerRelativeUrl);
                        ctx.ExecuteQuery();
                        var destFileServRelURL =
                            LiteServerUtils.GetServerRelativeURLForLiteServer(serverDestinationUrl, destFilePath);
                        var destFile = LiteServerUtils.RetrieveFileFromServer(ctx.Web, SourceWeb, string.Empty, destFileServRelURL);
                        ctx.Load(destFile, f => f.Exists);
                        ctx.ExecuteQuery();
                        CopyToSameLocation(SourceWeb, SourceFullFilePath, destFile, serverDestinationUrl, sourceFile, destFilePath,
                            serverSourceUrl, ctx, destFileServRelURL);
                        // "Succeeded" is only set after CopyToSameLocation has run its own
                        // ExecuteQuery calls without throwing.
                        rv = "Succeeded";
                    }
                    catch (Exception exc)
                    {
                        // If the CSOM copy fails, a lite destination reports "Failed - " with the
                        // message. Otherwise the copy is retried through the wrapper, where the
                        // OverWrite flag is honoured.
                        if (ServiceUtils.IsLiteServer(DestinationWeb))
                        {
                            rv = "Failed - " + exc.Message;
                        }
                        else
                        {
                            rv = dmfService(SourceWeb).Copy(SourceWeb + "/" + SourceDocLib, SourceDocLib, SourceFileUniqueId,
                                DestinationWeb + "/" + DestinationDocLib, DestinationLibTitle, destFilePath, OverWrite);
                        }
                    }
                }
                catch (Exception exc)
                {
                    // The outer catch covers failures while deriving the web URLs, before any
                    // context is opened.
                    rv = "Failed - " + exc.Message;
                }
            }
            else
            {
                // Cross-web copy where at least one side is a lite server. Both sides are reached
                // through CSOM contexts: the source context is built on the source's web URL, the
                // destination context directly on DestinationWeb.
                if (ServiceUtils.IsLiteServer(SourceWeb) || ServiceUtils.IsLiteServer(DestinationWeb))
                {
                    
                    try
                    {
                        var serverSourceUrl = GetWebUrlFromUrl(SourceWeb);
                        var destinationFileServerRelativeURL = LiteServerUtils.GetServerRelativeURLForLiteServer(DestinationWeb,
                                                                        destFilePath);
                        // The destination library's server-relative URL is computed against
                        // DestinationWeb itself, then used to find the upload folder and the final
                        // file URL.
                        var destinationServerRelativeURL = LiteServerUtils.GetServerRelativeURLForLiteServer(DestinationWeb,
                                                                        DestinationWeb.Trim('/') + "/" +
                                                                        DestinationDocLib.Trim('/'));
                        using (miveRenClientContext clientContext = new miveRenClientContext(serverSourceUrl, false))
                        {
                            var sourceServerRelativeURL = LiteServerUtils.GetServerRelativeURLForLiteServer(serverSourceUrl, SourceFullFilePath);
                            var sourceFile = LiteServerUtils.RetrieveFileFromServer(clientContext.Web, SourceWeb, SourceFileUniqueId, sourceServerRelativeURL);
                            clientContext.Load(sourceFile);
                            clientContext.ExecuteQuery();
                            // Source file 
                            FileVersionCollection fileVersions = sourceFile.Versions;
                            // The version history is loaded in a second round trip because the
                            // Versions collection can only be requested once the source file has
                            // been resolved.
                            clientContext.Load(fileVersions);
                            clientContext.ExecuteQuery();


                            using (miveRenClientContext destinationContext = new miveRenClientContext(DestinationWeb, false))
                            {
                                // Becomes true when a check-in is refused because required
                                // properties are empty. After that the file is left checked out,
                                // and the later check-out and check-in steps are skipped, so the
                                // current content still lands.
                                bool noRequiredFieldMetadataComment = false;

                                var targetWeb = destinationContext.Web;
                                destinationContext.ExecuteQuery();

                                Microsoft.SharePoint.Client.File destinationFile;

                                // Despite its name, this holds whether destFilePath already exists
                                // on the destination. History is replayed only when the source has
                                // versions and that destination file is absent. An existing
                                // destination goes to CopyFileWithoutVersionHistory and receives
                                // only the current content.
                                var sourceFileExists = FileExistsOnLiteServer(SourceWeb, DestinationWeb, destFilePath);
                                if (fileVersions != null && fileVersions.Count > 0 && !sourceFileExists)
                                {
                                                                        
                                    foreach (var fileVersion in fileVersions)
                                    {
                                        var versionFilePath = serverSourceUrl + "/" + fileVersion.Url;
                                        // Each historic version is downloaded by HTTP from its
                                        // version URL under the source web. A zero-length download
                                        // is skipped, so that version is not recreated at the
                                        // destination.
                                        var fullFilePathFile = GetByteContent(serverSourceUrl, versionFilePath);
                                        if (fullFilePathFile.Length == 0) {
                                            continue;
                                        }
                                        using (var fileToUploadInMemory = new MemoryStream())
                                        {
                                            fileToUploadInMemory.Write(fullFilePathFile, 0, fullFilePathFile.Length);
                                            fileToUploadInMemory.Position = 0;

                                            fileToUploadInMemory.Seek(0, SeekOrigin.Begin);
                                            destinationFile = LiteServerUtils.RetrieveFileFromServer(targetWeb, DestinationWeb, string.Empty,
                                                destinationFileServerRelativeURL);
                                            destinationContext.Load(targetWeb);
                                            destinationContext.Load(destinationFile, f => f.Exists);
                                            destinationContext.ExecuteQuery();
                                            // From the second replayed version on, the destination
                                            // file exists, so it is checked out before being
                                            // overwritten. CheckOutFileForMove ignores a refused
                                            // check-out, such as one for a file that is already
                                            // checked out.
                                            if (destinationFile.Exists)
                                            {
                                                CheckOutFileForMove(destinationFile, destinationContext);
                                            }
                                            // PropertyXml is parsed again for each version.
                                            // Unparsable XML gives null, and
                                            // AssignMetadataPropertiesToFile then sets nothing.
                                            var fileMetadataProperties =
                                                GetMetadataProperties(PropertyXml);

                                            
                                            var destFolderServRelativeURL = RetrieveFolderFromServer(DestinationWeb, targetWeb, destinationServerRelativeURL);

                                            #region Commons of adding file
                                            // The upload and the metadata update are only queued;
                                            // the single ExecuteQuery below sends both, so a
                                            // failure in either throws before any check-in is
                                            // tried.
                                            destinationFile =
                                                AddFileToFolder(DestinationWeb, destFolderServRelativeURL, destFilePath, fileToUploadInMemory);

                                            AssignMetadataPropertiesToFile(fileMetadataProperties, destinationFile);

                                            destinationContext.ExecuteQuery();

                                            destinationFile = LiteServerUtils.RetrieveFileFromServer(targetWeb, DestinationWeb, string.Empty,
                                                destinationFileServerRelativeURL);
                                            destinationContext.Load(destinationFile,
                                                f => f.Exists, f => f.CheckOutType);
                                            destinationContext.ExecuteQuery();

                                            try
                                            {
                                                // The version's own label decides major or minor:
                                                // "2.0" gives a major check-in and "2.3" a minor
                                                // one. Its check-in comment is reused, rebuilding
                                                // the history label by label.
                                                TryCheckInFile(destinationFile, destinationContext, fileVersion.VersionLabel,
                                                    fileVersion.CheckInComment);
                                            }
                                            catch (ServerException exc)
                                            {
                                                // Only the refusal over empty required properties is
                                                // tolerated; it is recognised by the start of the
                                                // message text. Any other ServerException ends the
                                                // copy at once with "Failed - " and the message.
                                                if (!exc.Message.StartsWith(
                                                    "You must fill out all required properties before checking in this document"))
                                                {
                                                    return "Failed - " + exc.Message;
                                                } else
                                                {
                                                    noRequiredFieldMetadataComment = true;
                                                }
                                            }
                                            #endregion
                                        }
                                    }

                                    // After the replay, the current content is copied by direct
                                    // binary transfer. For a 365 destination, "%" and "#" in the
                                    // source URL are escaped, and "%" is replaced first.
                                    // "/sites/a/Docs/50%#1.docx" becomes
                                    // "/sites/a/Docs/50%25%231.docx"; escaping "#" first would
                                    // turn its "%23" into "%2523".
                                    string sourceHash = sourceFile.ServerRelativeUrl;
                                    // Need to be replaced, character present in file URL | , % , #
                                    if(ServiceUtils.Is365Server(DestinationWeb))
                                    {
                                        if (sourceFile.ServerRelativeUrl.Contains("%") || sourceFile.ServerRelativeUrl.Contains("#"))
                                        {
                                            sourceHash = sourceFile.ServerRelativeUrl.Replace("%", "%25").Replace("#", "%23");
                                        }
                                    }

                                    // OpenBinaryDirect reads from the source context while the
                                    // save goes through the destination context. The
                                    // FileInformation and its stream stay open until the using
                                    // block ends, after the save.
                                    using (FileInformation sourceFileInfo = Microsoft.SharePoint.Client.File.OpenBinaryDirect(clientContext, sourceHash))
                                    {
                                        // Destination file direct access. 
                                        destinationFile = LiteServerUtils.RetrieveFileFromServer(targetWeb, DestinationWeb, string.Empty, destinationFileServerRelativeURL);
                                        destinationContext.Load(targetWeb);
                                        destinationContext.Load(destinationFile,
                                            f => f.Exists);
                                        destinationContext.ExecuteQuery();
                                        // The file is checked out again for the final upload,
                                        // unless a required-field refusal already left it checked
                                        // out.
                                        if (destinationFile.Exists && !noRequiredFieldMetadataComment)
                                        {
                                            CheckOutFileForMove(destinationFile, destinationContext);
                                        }

                                      
                                        // The destination library is looked up by
                                        // DestinationLibTitle. If no list has that title,
                                        // ExecuteQuery throws, and the outer catch returns "Failed
                                        // - ".
                                        var destinationDocLib = targetWeb.Lists.GetByTitle(DestinationLibTitle);

                                        destinationContext.Load(destinationDocLib, l => l.RootFolder);
                                        destinationContext.ExecuteQuery();

                                        SaveBinaryDirect(DestinationWeb, destinationFileServerRelativeURL, destinationContext, sourceFileInfo);

                                        
                                        // The final file is reloaded by the library URL plus
                                        // DestinationFile. It is then checked in with the source
                                        // file's current UIVersionLabel and CheckInComment, unless
                                        // a required-field refusal is pending.
                                        var finalServerRelativeURL = destinationServerRelativeURL.TrimEnd('/') + "/" + DestinationFile;
                                        destinationFile =
                                            LiteServerUtils.RetrieveFileFromServer(targetWeb, DestinationWeb, string.Empty, finalServerRelativeURL);
                                        destinationContext.Load(destinationFile,
                                            f => f.Exists, f => f.CheckOutType);
                                        destinationContext.ExecuteQuery();

                                        if (!noRequiredFieldMetadataComment)
                                        {
                                            try
                                            {
                                                TryCheckInFile(destinationFile, destinationContext, sourceFile.UIVersionLabel, sourceFile.CheckInComment);
                                            }
                                            catch(ServerException exc)
                                            {
                                                if (!exc.Message.StartsWith(
                                                    "You must fill out all required properties before checking in this document"))
                                                {
                                                    return "Failed - " + exc.Message;
                                                }
                                            }
                                        }
                                    }
                                
                                }
                                else
                                {  
                                    // No history to replay, or the destination already exists:
                                    // only the current content is copied, with no per-version
                                    // check-ins.
                                    CopyFileWithoutVersionHistory(SourceWeb, DestinationWeb, DestinationDocLib, DestinationLibTitle, DestinationFile, destinationServerRelativeURL, targetWeb, sourceFile, clientContext, destinationContext);

                                }
                                return "Succeeded";
                            }
                            
                        }
                    }
                    catch (Exception exc)
                    {

                        return "Failed - " + exc.Message;
                    }
                }
                else
                {
                    // Neither side is lite, so the whole copy is delegated to the wrapper with the
                    // combined web-and-library paths and the OverWrite flag.
                    rv = dmfService(SourceWeb).Copy(SourceWeb + "/" + SourceDocLib, SourceDocLib, SourceFileUniqueId,
                        DestinationWeb + "/" + DestinationDocLib, DestinationLibTitle, destFilePath, OverWrite);
                }
            }

            return rv;
        }

        /// <summary>
        /// Answers whether fullDestinationURL exists on a lite web. The context and relative URL
        /// are derived from web, and serverURL is only handed to RetrieveFileFromServer. Any
        /// failure, including an unreachable server, is logged as a warning and reported as false,
        /// so callers treat errors the same as "not there".
        /// </summary>
        private bool FileExistsOnLiteServer(string serverURL, string web, string fullDestinationURL)
        {
            bool isExists;
            try
            {
                var weburl = GetWebUrlFromUrl(web);
                var ctx = new miveRenClientContext(weburl,
                    LiteServerUtils.GetServerMajorVersion(weburl) == 14);
                var destinationFileServerRelativeURL = LiteServerUtils.GetServerRelativeURLForLiteServer(
                                                                                                     weburl,
                                                                                                     fullDestinationURL);
                var destinationFile = LiteServerUtils.RetrieveFileFromServer(ctx.Web, serverURL, string.Empty, destinationFileServerRelativeURL);
                ctx.Load(destinationFile, f => f.Exists);
                ctx.ExecuteQuery();
                isExists = destinationFile.Exists;
            }
            catch (Exception ex)
            {
                isExists = false;
                DMFUtilities.Trace.WriteWarning($"Exception occurred while checking whether file with URL: {fullDestinationURL} exists on" +
                                                $" lite server (serverURL: {serverURL}, web: {web}) : {ex}");
            }

            return isExists;
        }

        /// <summary>
        /// Queues an overwriting upload of fileStream into folder; nothing is sent until the
        /// caller's ExecuteQuery. 365 destinations use AddUsingPath with a decoded ResourcePath,
        /// others the URL-based FileCreationInformation. fullDestinationUrl serves as the path or
        /// Url in both cases.
        /// </summary>
        private static Microsoft.SharePoint.Client.File AddFileToFolder(string destinationWeb, Microsoft.SharePoint.Client.Folder folder, string fullDestinationUrl, MemoryStream fileStream)
        {
            Microsoft.SharePoint.Client.File destinationFile;

            if (ServiceUtils.Is365Server(destinationWeb))
            {
                #region Setup file metadata parameters

                var fileParameters = new FileCollectionAddParameters
                {
                    Overwrite = true
                };

                #endregion

                destinationFile =
                   folder.Files.AddUsingPath(ResourcePath.FromDecodedUrl(fullDestinationUrl), fileParameters, fileStream);
            }
            else
            {
                var fileCreationInformation = new FileCreationInformation
                {
                    // Set the content for file stream
                    ContentStream = fileStream,
                    // Specify the overwrite option
                    Overwrite = true,

                    // Specify URL where the file should be uploaded.
                    Url = fullDestinationUrl

                };

                destinationFile = folder.Files.Add(fileCreationInformation);
            }

            return destinationFile;
        }

        /// <summary>
        /// Copies only the current content of file. Which transfer it uses depends on whether
        /// source and destination share scheme, host and port. The caller must have loaded
        /// file.ServerRelativeUrl for the direct-transfer branch, and the caller must dispose both
        /// contexts.
        /// </summary>
        private static void CopyFileWithoutVersionHistory(string sourceWeb, string destinationWeb, string destinationDocLib, string destinationLibTitle, string destinationFile, string destFolderServerRelativeUrl, Microsoft.SharePoint.Client.Web web, Microsoft.SharePoint.Client.File file, miveRenClientContext context, miveRenClientContext destContext) {
            if (new Uri(sourceWeb).GetLeftPart(UriPartial.Authority) == new Uri(destinationWeb).GetLeftPart(UriPartial.Authority))
            {
                // Is Source 365?
                if (ServiceUtils.Is365Server(sourceWeb))
                {
                    // The folder and target paths have their leading and trailing slashes trimmed.
                    // The target is the library path plus the file name, added to destFolder with
                    // overwrite set.
                    var destinationServerResourcePath = ResourcePath.FromDecodedUrl(destFolderServerRelativeUrl.TrimEnd('/').TrimStart('/'));
                    Microsoft.SharePoint.Client.Folder destFolder = web.GetFolderByServerRelativePath(destinationServerResourcePath);
                    var result = file.OpenBinaryStream();
                    // The source stream has to be opened by the source context's ExecuteQuery
                    // before result.Value can be handed to the upload.
                    context.ExecuteQuery();

                    var uploadFileParams = new FileCollectionAddParameters
                    {
                        Overwrite = true
                    };
                    var dstDocResourcePath = ResourcePath.FromDecodedUrl(destinationDocLib.TrimEnd('/').TrimStart('/') + "/" + destinationFile);
                    destFolder.Files.AddUsingPath(dstDocResourcePath, uploadFileParams, result.Value);
                }
                else
                {
                    Microsoft.SharePoint.Client.Folder destFolder = web.GetFolderByServerRelativeUrl(destFolderServerRelativeUrl.TrimEnd('/').TrimStart('/'));
                    var result = file.OpenBinaryStream();
                    context.ExecuteQuery();
                    var uploadFileParams = new FileCreationInformation
                    {
                        Url = destinationDocLib.TrimEnd('/').TrimStart('/') + "/" + destinationFile,

                        ContentStream = result.Value,

                        Overwrite = true
                    };
                    destFolder.Files.Add(uploadFileParams);
                }
                // One ExecuteQuery on the destination context sends whichever upload was queued
                // above; the source stream is read during this call.
                destContext.ExecuteQuery();
            }
            else
            {
                // Different authorities: the bytes move by a direct download from the source
                // context and a direct save through the destination context.
                using (FileInformation fileInfo = Microsoft.SharePoint.Client.File.OpenBinaryDirect(context, file.ServerRelativeUrl))
                {
                    // Destination file direct access. 
                    var destinationDocLibList = web.Lists.GetByTitle(destinationLibTitle);

                    destContext.Load(destinationDocLibList, l => l.RootFolder);
                    destContext.ExecuteQuery();

                    // SaveBinaryDirect writes to the destination folder URL plus the file name
                    // with overwrite set.
                    Microsoft.SharePoint.Client.File.SaveBinaryDirect(destContext, destFolderServerRelativeUrl.TrimEnd('/') + "/" + destinationFile, fileInfo.Stream, true);

                    // The saved file is loaded back; ExecuteQuery throws if it cannot be found,
                    // which sends the caller to its failure path.
                    var destFileInfo =
                        web.GetFileByServerRelativeUrl(destFolderServerRelativeUrl.TrimEnd('/') + "/" + destinationFile);
                    destContext.Load(destFileInfo);
                    destContext.ExecuteQuery();
                }
            }
        }
        /// <summary>
        /// Save File Direct
        /// </summary>
        private static void SaveBinaryDirect
            (string destinationWeb, string destFileServerRelativeURL, miveRenClientContext destContext, FileInformation fileInfo)
        {
            // For 365 destinations, "%" and "#" in the target URL are escaped before the direct
            // save, "%" first. "/Docs/a%b#c.docx" becomes "/Docs/a%25b%23c.docx". Other servers
            // get the URL unchanged.
            if (ServiceUtils.Is365Server(destinationWeb))
            {
                // Is Destination 365?
                // Need to be replaced, character present in file URL | , % , #
                if (destFileServerRelativeURL.Contains("%") || destFileServerRelativeURL.Contains("#"))
                {
                    Microsoft.SharePoint.Client.File.SaveBinaryDirect(destContext,
                        destFileServerRelativeURL.Replace("%", "%25").Replace("#", "%23"), fileInfo.Stream, true);
                }
                else
                {
                    Microsoft.SharePoint.Client.File.SaveBinaryDirect(destContext,
                        destFileServerRelativeURL, fileInfo.Stream, true);
                }
            }
            else
            {
                Microsoft.SharePoint.Client.File.SaveBinaryDirect(destContext,
                    destFileServerRelativeURL, fileInfo.Stream, true);
            }
        }

        /// <summary>
        /// Check out file for move operation.
        /// </summary>
        /// <param name="file"></param>
        /// <param name="context"></param>
        private static void CheckOutFileForMove(Microsoft.SharePoint.Client.File file, miveRenClientContext context)
        {
            // When SharePoint for the given file version is configured to auto checkout files, checking out
            // given file version in source web will raise a ServerException with message stating that
            // the file is already checked out by a user.
            // This exception can be ignored here as the current API intention is to checkout & move the file
            // and in our version based copy logic, we need to copy earlier version and not the checked out version,
            // hence perform the checkout operation with respect to source web file, if the checkout operation fails
            // since the given version is already checked out, we simply continue with the move operation.
            try
            {
                // On success and on failure alike, Exists and CheckOutType are reloaded, so
                // callers can test them afterwards. The reload in the catch runs its own
                // ExecuteQuery, which can still throw to the caller.
                file.CheckOut();
                context.Load(file, f => f.Exists, f => f.CheckOutType);
                context.ExecuteQuery();
            }
            catch (Exception exc)
            {
                context.Load(file, f => f.Exists, f => f.CheckOutType);
                context.ExecuteQuery();
                DMFUtilities.Trace.WriteWarning(
                    $"Check out of file {file.Name} failed for move: {exc}");
            }
        }

        /// <summary>
        /// Copies within one web. How depends on whether the destination exists and whether both
        /// ends are 365. Every branch ends with an ExecuteQuery on context, so the copy has been
        /// sent before this returns.
        /// </summary>
        private static void CopyToSameLocation(
            string sourceWeb,
            string sourceFullFilePath,
            Microsoft.SharePoint.Client.File destFile,
            string destWebUrl,
            Microsoft.SharePoint.Client.File sourceFile,
            string fullDestinationUrl,
            string sourceWebUrl,
            miveRenClientContext context,
            string destServerRelativeURL)
        {
            // An existing destination is replaced. When both ends are 365 a server-side
            // CopyToUsingPath with overwrite is used; otherwise the bytes are downloaded and saved
            // over it.
            if (destFile.Exists)
            {
                // If source and destination both 365 server then  
                if (ServiceUtils.Is365Server(sourceWeb) && (ServiceUtils.Is365Server(destWebUrl)))
                {
                    // The existing destination is overwritten by the else branch's streamed save;
                    // on the 365 pair this copy is made with overwrite set to true.
                    sourceFile.CopyToUsingPath(ResourcePath.FromDecodedUrl(fullDestinationUrl), overwrite: true);
                    context.ExecuteQuery();
                }
                else
                {
                    // To overwrite existing copy,use the data stream.
                    var client = new mvWebClient(sourceWebUrl);

                    // "#" is encoded as "%23" in both the download URL and the save URL. For
                    // example ".../Docs/a#1.docx" is fetched and saved as ".../Docs/a%231.docx".
                    using (var stream = new MemoryStream(client.DownloadData(sourceFullFilePath.Replace("#", HttpUtility.UrlEncode("#")))))
                    {
                        Microsoft.SharePoint.Client.File.SaveBinaryDirect(context, destServerRelativeURL.Replace("#", HttpUtility.UrlEncode("#")), stream, true);
                        context.ExecuteQuery();
                    }
                }
            }
            else
            {
                // If source and destination both 365 server then  
                if (ServiceUtils.Is365Server(sourceWeb) && (ServiceUtils.Is365Server(destWebUrl)))
                {
                    // A new destination is created by a server-side copy: CopyToUsingPath when
                    // both ends are 365, otherwise CopyTo, both with overwrite set.
                    sourceFile.CopyToUsingPath(ResourcePath.FromDecodedUrl(fullDestinationUrl), overwrite: true);
                }
                else
                {
                    sourceFile.CopyTo(fullDestinationUrl, true);
                }
                context.ExecuteQuery();
            }
        }

        /// <summary>
        /// Callers must have loaded Exists and CheckOutType before calling. Only an existing,
        /// checked-out file is checked in, as major or minor according to IsMajorVersion(version).
        /// </summary>
        private static void TryCheckInFile(Microsoft.SharePoint.Client.File fileToCheckIn, miveRenClientContext destContext, string version, string checkInComment)
        {
            if (fileToCheckIn.Exists && fileToCheckIn.CheckOutType != CheckOutType.None)
            {
                if (IsMajorVersion(version))
                {
                    //New checkin overload for SP 2013 - CheckInComment is NOT NULLABLE
                    fileToCheckIn.CheckIn(checkInComment, CheckinType.MajorCheckIn);
                }
                else
                {
                    fileToCheckIn.CheckIn(checkInComment, CheckinType.MinorCheckIn);
                }
            }
            // ExecuteQuery runs even when nothing was checked in, so any other requests still
            // queued on the context are sent here too.
            destContext.ExecuteQuery();
        }

        /// <summary>
        /// Major means the text after the first dot is exactly "0". "3.0" gives "0" (major), "3.10"
        /// gives "10" (minor), "3.5" gives "5" (minor). A label without a dot is compared whole, so
        /// only "0" counts as major. A null label throws.
        /// </summary>
        private static bool IsMajorVersion(string version) => version.Substring(version.IndexOf('.') + 1) == "0";

        /// <summary>
        /// Queues property values onto the file's list item from the elements GetMetadataProperties
        /// returned. A null sequence queues nothing; the caller's ExecuteQuery sends the update.
        /// </summary>
        private static void AssignMetadataPropertiesToFile(IEnumerable<XElement> metadataProperties, Microsoft.SharePoint.Client.File file)
        {
            if (metadataProperties != null)
            {
                foreach (XElement subNode in metadataProperties)
                {
                    // An empty DateTime value is skipped so the field keeps its value. Empty
                    // values of other types are written as empty strings.
                    if (subNode.Attribute("type")?.Value == "DateTime" && string.IsNullOrWhiteSpace(subNode.Value)) {
                        continue;
                    }
                    file.ListItemAllFields[subNode.Attribute("name")?.Value] = subNode.Value;
                }

                // Update is only queued here; it takes effect when the caller next runs
                // ExecuteQuery.
                file.ListItemAllFields.Update();
            }
        }

        /// <summary>
        /// Retrieve folder
        /// </summary>
        /// <param name="serverURL"></param>
        /// <param name="sourceWeb"></param>
        /// <param name="serverRelativeURL"></param>
        /// <returns></returns>
        private static Microsoft.SharePoint.Client.Folder RetrieveFolderFromServer(
            string serverURL,
            Microsoft.SharePoint.Client.Web sourceWeb,
            string serverRelativeURL)
        {
            // Non-365 servers get the URL-based folder lookup; 365 servers get the decoded-path
            // lookup, which takes "%" and "#" in names literally.
            if (!ServiceUtils.Is365Server(serverURL))
                return sourceWeb.GetFolderByServerRelativeUrl(serverRelativeURL);

            ResourcePath folderResourcePath = ResourcePath.FromDecodedUrl(serverRelativeURL);
            return sourceWeb.GetFolderByServerRelativePath(folderResourcePath);
        }

        // Called when importing zip files to sharepoint locations
        public string ImportWithVersions(byte[] importFile, string DestinationWeb, string DestinationFolderURL, string DestinationFile,
            bool OverWrite, bool isLite)
        {
            // Lite import unpacks a zip made by ExportWithVersions. Each part is one version, and
            // its label is the first segment of the part URI. Each part is uploaded over the
            // destination file and then checked in as major or minor, replaying the history.
            if (isLite)
            {
                try
                {
                    // The web is found from the full folder URL, and the file's server-relative
                    // URL is computed against that web.
                    var weburl = GetWebUrlFromUrl(DestinationWeb.Trim('/') + "/" + DestinationFolderURL.Trim('/'));
                    var destinationFullPath = DestinationWeb.Trim('/') + "/" + DestinationFolderURL.Trim('/') + "/" + DestinationFile;
                    var serverRelativeURL = LiteServerUtils.GetServerRelativeURLForLiteServer(weburl, destinationFullPath);
                    // The package API opens packages from a path here, so the received bytes go to
                    // a uniquely named temp file first.
                    var versionsZipPath = Path.Combine(DMFUtilities.WindowsUtils.TempLocation(), Guid.NewGuid().ToString()) + ".zip";
                    using (FileStream fileStream = new FileStream(versionsZipPath, FileMode.OpenOrCreate, FileAccess.ReadWrite))
                    {
                        fileStream.Write(importFile, 0, importFile.Length);
                        // The file is closed before Package.Open below opens the same path.
                        fileStream.Close();
                    }
                    using (Package package = Package.Open(versionsZipPath, FileMode.Open))
                    {

                        // A new client context is made for each part. Each version's check-out,
                        // upload and check-in runs in its own context.
                        foreach (var part in package.GetParts())
                        {
                            using (miveRenClientContext context = new miveRenClientContext(weburl, false))
                            {
                                Microsoft.SharePoint.Client.Web targetWeb = context.Web;
                                Microsoft.SharePoint.Client.File targetFile = LiteServerUtils.RetrieveFileFromServer(targetWeb,
                                                                                                                  weburl, string.Empty,
                                                                                                                  serverRelativeURL);
                                context.Load(targetWeb, w => w.ServerRelativeUrl);
                                context.Load(targetFile, f => f.Exists);
                                context.ExecuteQuery();

                                // If the file exists from a previous part or from before, it is
                                // checked out so the upload becomes a new version; a refused
                                // check-out is logged and ignored.
                                if (targetFile.Exists)
                                {
                                    CheckOutFileForMove(targetFile, context);                                   
                                }
                                
                                // The folder URL is the file's server-relative URL with the
                                // decoded file name removed, for example "/sites/a/Docs/f.docx"
                                // becomes "/sites/a/Docs". If the name is empty, the whole URL is
                                // used.
                                var fileName = System.Web.HttpUtility.UrlDecode(Path.GetFileName(destinationFullPath));
                                var createFileServerRelativeUrl = string.IsNullOrEmpty(fileName)
                                    ? serverRelativeURL
                                    : serverRelativeURL.Replace(fileName, "");
                                var destinationLiteFolder = RetrieveFolderFromServer(weburl, targetWeb,
                                    createFileServerRelativeUrl.TrimEnd('/'));

                                // Execute here explicitly so that if folder doesn't exist (folder creation failed?), we don't
                                // suppress the error trying to check the existence of target file.
                                // The target folder of the file may not exist when folder creation fails because
                                // either there's a previously existing file in the target location with same name
                                // as the folder being created, or some other error.
                                context.ExecuteQuery();
                                
                                using (Stream partStream = part.GetStream())
                                {
                                    // The whole part is read into memory. The loop stops when the
                                    // buffer is full or Read returns 0; a short stream leaves a
                                    // zero-filled tail.
                                    byte[] buffer = new byte[partStream.Length];
                                    int offset = 0;
                                    int remainingContent = (int)partStream.Length;
                                    while (remainingContent > 0)
                                    {
                                        int read = partStream.Read(buffer, offset, remainingContent);
                                        if (read == 0)
                                        {
                                            break;
                                        }
                                        remainingContent -= read;
                                        offset += read;
                                    }
                                    FileCreationInformation itemCreateInfo = new FileCreationInformation();
                                    itemCreateInfo.Content = buffer;
                                    itemCreateInfo.Overwrite = true;
                                    // DestinationFile is a name relative to the folder, so every
                                    // part overwrites the same file.
                                    itemCreateInfo.Url = DestinationFile;
                                    targetFile = destinationLiteFolder.Files.Add(itemCreateInfo);
                                    context.Load(targetFile, f => f.Exists, f => f.CheckOutType);
                                    context.ExecuteQuery();
                                    if (targetFile.Exists && targetFile.CheckOutType != CheckOutType.None)
                                    {
                                        // The character right after the first dot in the part URI
                                        // decides the check-in type. "/1.0/f.docx" gives '0'
                                        // (major) and "/1.2/f.docx" gives '2' (minor). Only one
                                        // character is read, so "/1.10/f.docx" gives '1' (minor).
                                        if (part.Uri.OriginalString.Substring(part.Uri.OriginalString.IndexOf('.') + 1, 1) == "0")
                                        {
                                            // The check-in comment is the destination's full path,
                                            // not the original comment of the version.
                                            targetFile.CheckIn(destinationFullPath, CheckinType.MajorCheckIn);
                                        }
                                        else
                                        {
                                            targetFile.CheckIn(destinationFullPath, CheckinType.MinorCheckIn);
                                        }
                                        context.ExecuteQuery();
                                    }
                                }
                            }
                        }
                    }

                    return "Succeeded";
                }
                catch (Exception ex)
                {
                    // Any failure in the lite import returns "Failed - " followed by the full
                    // exception text, not just the message.
                    return "Failed - " + ex.ToString();
                }
            }
            else
            {
                // OverWrite only reaches the wrapper route; the lite route always overwrites.
                return dmfService(DestinationWeb).ImportWithVersions(importFile, DestinationWeb, DestinationFolderURL, DestinationFile, OverWrite);
            }
        }

        // Called when exporting file with versions
        public byte[] ExportWithVersions(string SourceWeb, string SourceFile, bool lite)
        {
            string sourceFullPath = SourceWeb.TrimEnd('/') + "/" + SourceFile.TrimStart('/');
            if (lite)
            {
                try
                {
                    string exportZipPath = Path.Combine(DMFUtilities.WindowsUtils.TempLocation(), Guid.NewGuid().ToString()) + ".zip";
                    var weburl = GetWebUrlFromUrl(sourceFullPath);
                    var serverRelativeURL = LiteServerUtils.GetServerRelativeURLForLiteServer(weburl, sourceFullPath);
                    using (miveRenClientContext context = new miveRenClientContext(weburl, false))
                    {
                        Microsoft.SharePoint.Client.Web rootWeb = context.Web;
                        context.ExecuteQuery();                        
                        // OpenBinaryDirect sends its own HTTP request straight away. The stream it
                        // opens here is only read when the file has no history; the history branch
                        // opens a fresh one later.
                        var fileInformation = Microsoft.SharePoint.Client.File.OpenBinaryDirect(context, serverRelativeURL);
                        var myfile = rootWeb.GetFileByServerRelativeUrl(serverRelativeURL);
                        context.Load(myfile, f => f.ServerRelativeUrl, f => f.Name, f => f.UIVersion, f => f.UIVersionLabel, f => f.ListItemAllFields);
                        var fileVersions = myfile.Versions;
                        context.Load(fileVersions);
                        context.ExecuteQuery();

                        using (Package package = Package.Open(exportZipPath, FileMode.Create))
                        {
                            // Numeric value of the last history label seen, from
                            // ServiceUtils.ConvertVersion. It is compared with the current label
                            // to decide whether the current content needs its own part.
                            double lastVersion = 0;
                            if (fileVersions != null && fileVersions.Count > 0)
                            {

                                foreach (FileVersion oldFile in fileVersions)
                                {
                                    var client = new mvWebClient(weburl);
                                    var fullFilePath = weburl + "/" + oldFile.Url;
                                    // Each old version is downloaded over HTTP from its version
                                    // URL under the web; an empty download adds no part.
                                    var fullFilePathFile = client.DownloadData(fullFilePath);
                                    if (fullFilePathFile.Length != 0) {

                                        using (var fileToUploadInMemory = new MemoryStream())
                                        {
                                            fileToUploadInMemory.Write(fullFilePathFile, 0, fullFilePathFile.Length);
                                            fileToUploadInMemory.Position = 0;
                                            Uri partUri = PackUriHelper.CreatePartUri(new Uri("/" + oldFile.VersionLabel + "/" + myfile.Name, UriKind.Relative));
                                            PackagePart packagePart = package.CreatePart(partUri, "application/octet-stream", CompressionOption.Maximum);
                                            ServiceUtils.CopyStream(fileToUploadInMemory, packagePart.GetStream());
                                        }

                                    }
                                    lastVersion = ServiceUtils.ConvertVersion(oldFile.VersionLabel);
                                }
                                var lastVersionLabel = ServiceUtils.ConvertVersion(myfile.UIVersionLabel);
                                //Latest version (double type) of recently fetched file is greater than the previous one,
                                //then add a new part inside the zipped content
                                if (lastVersionLabel > lastVersion)
                                {
                                    fileInformation = Microsoft.SharePoint.Client.File.OpenBinaryDirect(context, myfile.ServerRelativeUrl);
                                    using (var stream = fileInformation.Stream)
                                    {
                                        // As in GetFile, the buffer size comes from
                                        // File_x0020_Size, and the read loop stops on a full
                                        // buffer or end of stream.
                                        long fileSize = long.Parse(myfile.ListItemAllFields["File_x0020_Size"].ToString());
                                        byte[] buffer = new byte[fileSize];
                                        int offset = 0;
                                        int remainingContent = (int)fileSize;
                                        while (remainingContent > 0)
                                        {
                                            int read = stream.Read(buffer, offset, remainingContent);
                                            if (read == 0)
                                            {
                                                break;
                                            }
                                            remainingContent -= read;
                                            offset += read;
                                        }

                                        using (var destinationFileStream = new MemoryStream())
                                        {
                                            destinationFileStream.Write(buffer.ToArray(), 0, buffer.ToArray().Length);
                                            destinationFileStream.Position = 0;
                                            Uri partUri = PackUriHelper.CreatePartUri(new Uri("/" + myfile.UIVersionLabel + "/" + myfile.Name, UriKind.Relative));
                                            PackagePart packagePart = package.CreatePart(partUri, "application/octet-stream", CompressionOption.Maximum);
                                            ServiceUtils.CopyStream(destinationFileStream, packagePart.GetStream());
                                        }
                                    }
                                }
                            }
                            else
                            {
                                using (var destinationFileStream = fileInformation.Stream)
                                {
                                    long fileSize = long.Parse(myfile.ListItemAllFields["File_x0020_Size"].ToString());
                                    byte[] buffer = new byte[fileSize];
                                    int offset = 0;
                                    int remainingContent = (int)fileSize;
                                    while (remainingContent > 0)
                                    {
                                        int read = destinationFileStream.Read(buffer, offset, remainingContent);
                                        if (read == 0)
                                        {
                                            break;
                                        }
                                        remainingContent -= read;
                                        offset += read;
                                    }
                                    using (var newVersionInMemoryStream = new MemoryStream())
                                    {
                                        newVersionInMemoryStream.Write(buffer.ToArray(), 0, buffer.ToArray().Length);
                                        newVersionInMemoryStream.Position = 0;
                                        Uri partUri = PackUriHelper.CreatePartUri(new Uri("/1.0/" + myfile.Name, UriKind.Relative));
                                        PackagePart packagePart = package.CreatePart(partUri, "application/octet-stream", CompressionOption.Maximum);
                                        ServiceUtils.CopyStream(newVersionInMemoryStream, packagePart.GetStream());
                                    }
                                }
                            }
                        }
                    }

                    byte[] allFileBytes;
                    using (FileStream fsSource = new FileStream(exportZipPath, FileMode.Open, FileAccess.Read))
                    {
                        allFileBytes = new byte[fsSource.Length];
                        fsSource.Read(allFileBytes, 0, (int)fsSource.Length);
                    }
                    return allFileBytes;
                }
                catch (Exception)
                {
                    return null;
                }
            }
            else
            {
                return dmfService(SourceWeb).ExportWithVersions(SourceWeb, SourceFile);
            }
        }

        // Called when querying datatable in index.xml
        public string Version(string url)
        {
            if (ServiceUtils.IsLiteServer(url))
            {
                // Lite servers report this service assembly's own version rather than a
                // server-side version.
                var ver = Assembly.GetExecutingAssembly().GetName().Version;
                return ver.ToString();
            }
            return dmfService(url).Version();
        }

        public int EnsureUser(string WebUrl, string UserName)
        {
            if (ServiceUtils.IsLiteServer(WebUrl))
            {
                // Both lite routes run against the web URL derived from the given URL. EnsureUsers
                // returns the root element of the document LiteServerUtils builds.
                return LiteServerUtils.EnsureUser(GetWebUrlFromUrl(WebUrl), UserName);
            }

            return dmfService(WebUrl).EnsureUser(WebUrl, UserName);
        }

        public XmlElement EnsureUsers(string url, XmlElement users)
        {
            if (ServiceUtils.IsLiteServer(url))
            {
                return LiteServerUtils.EnsureUsers(GetWebUrlFromUrl(url), users).DocumentElement;
            }
            return (XmlElement)dmfService(url).EnsureUsers(users);
        }

        public int GetUserGroupId(string url, string groupName)
        {
            // There is no lite test: the group is looked up by name through CSOM on the root web
            // of the site collection for any server. -1 signals failure, for example when no group
            // has that name.
            var siteUrl = GetWebUrlFromUrl(url);

            try
            { 
                using (var ctx = new miveRenClientContext(siteUrl, false))
                {
                    var group = ctx.Site.RootWeb.SiteGroups.GetByName(groupName);
                    ctx.Load(group);
                    ctx.ExecuteQuery();

                    return group.Id;
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(string.Format("User group id for group '{0}' could not be retrieved: {1}", groupName, ex));

                return -1;
            }
        }

        // Called when checking preview panel - images
        public byte[] GetDocumentPreviewPaged(string Site, string FolderName, string Leaf, int Page)
        {
            // Lite preview downloads the whole file over HTTP and ignores Page. A failure is
            // traced and returns null, not an empty array.
            if (ServiceUtils.IsLiteServer(Site))
            {
                try
                {
                    var weburl = GetWebUrlFromUrl(Site);
                    var fullFilePath = $"{Site.Trim('/')}/{FolderName}/{Leaf}";
                    var client = new mvWebClient(weburl);
                     return client.DownloadData(fullFilePath);

                }
                
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError(ex.ToString());
                    return null;
                }
            }
            else
            {
                return dmfService(Site).GetDocumentPreviewPaged(Site, FolderName, Leaf, Page);
            }
        }

        public byte[] GetPDFPreview(string Site, string FolderName, string Leaf)
        {
            // PDF preview has no lite branch; the wrapper chosen by Site does the work.
            return dmfService(Site).GetPDFPreview(Site, FolderName, Leaf);
        }

        // Called for outlook messages - mhtml
        public byte[] GetEmailPreviewBytes(string webUrl, string fileUrl)
        {
            try
            {
                // The message file is fetched over HTTP. Any failure returns an empty array after
                // logging, so an empty result means "nothing to show".
                var client = new mvWebClient(webUrl);
                return client.DownloadData(DMFUtilities.UrlUtility.CreateUri(fileUrl).AbsoluteUri);
            }
            catch(Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                return new byte[] { };
            }
            
        }

        public byte[] GetLiteDocumentPreviewXpsPaged(string siteUrl, string folderWebRelativeUrl, string fileName, out int pages)
        {
            // pages is set to 0 before anything else, so it stays 0 on every path of the lite
            // preview. The bytes returned are the whole file, with no paging.
            pages = 0;
            try
            {
                var weburl = GetWebUrlFromUrl(siteUrl);
                var fullFilePath = $"{siteUrl.TrimEnd('/')}/{folderWebRelativeUrl}/{fileName}";

                using (var ctx = new miveRenClientContext(weburl, false))
                {
                    var relativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(fullFilePath);
                    
                    var pathSelectorSupported = DMFUtilities.ServerUtils.ServerSupportsPathSelector(weburl);
                    var webFile = pathSelectorSupported 
                        ? ctx.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(relativeUrl)) 
                        : ctx.Web.GetFileByServerRelativeUrl(relativeUrl);
                    // The stream is opened and the file loaded in one round trip. result.Value can
                    // only be read after that ExecuteQuery.
                    var result = webFile.OpenBinaryStream();
                    ctx.Load(webFile);
                    ctx.ExecuteQuery();
                    
                    using (var memoryStream = new MemoryStream())
                    {
                        if (result == null)
                        {
                            DMFUtilities.Trace.WriteWarning("OpenBinaryStream returned null data. Cannot read bytes");
                            return new byte[0];
                        }
                        result.Value.CopyTo(memoryStream);
                        return memoryStream.ToArray();
                    }
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(ex.ToString());
                return new byte[0];
            }
        }

        public byte[] GetNonLiteDocumentPreviewXpsPaged(string siteUrl, string folderWebRelativeUrl, string fileName,
            int currentPage, out int pages)
        {
            try
            {
                // Paging is left to the wrapper. On failure the page count is reset to 0 and an
                // empty array is returned, matching the lite method.
                return dmfService(siteUrl).GetDocumentPreviewXPSPaged(siteUrl, folderWebRelativeUrl, fileName, currentPage,
                    out pages);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(ex.ToString());
                pages = 0;
                return new byte[0];
            }
        }

        // Called for doc library Preview Page - SPF and images
        public byte[] GetDocumentPreviewXPSPaged(string siteUrl, string folderWebRelativeUrl, string fileName, int currentPage, out int pages)
        {
            // The route is chosen from the ServerCollection entry for the server part of siteUrl,
            // not from ServiceUtils.IsLiteServer. A siteUrl whose server has no entry depends on
            // what that indexer does.
            if (!DMFUtilities.ServerCollection.Current[DMFUtilities.UrlUtility.GetServerUrlFromUrl(siteUrl)].IsLiteServer)
            {
                return GetNonLiteDocumentPreviewXpsPaged(siteUrl, folderWebRelativeUrl, fileName, currentPage, out pages);
            }
            return GetLiteDocumentPreviewXpsPaged(siteUrl, folderWebRelativeUrl, fileName, out pages);
        }

        // Called for Outlook message attachments
        public byte[] GetEmailAttachment(string webUrl, string fileUrl, int index)
        {
            // Downloads the message over HTTP, loads it with the mail library and returns the
            // bytes of the attachment at index. Any failure or bad index gives an empty array
            // rather than null.
            try
            {
                var client = new mvWebClient(webUrl);
                var fileBytes = client.DownloadData(fileUrl);
                using (MemoryStream stream = new MemoryStream())
                {
                    stream.Write(fileBytes, 0, fileBytes.Length);
                    stream.Position = 0;
                    License license = new License();
                    // The mail library licence is applied on every call from a resource embedded
                    // in this assembly, before the message is parsed.
                    license.SetLicense(Assembly.GetExecutingAssembly().GetManifestResourceStream("RallaVik.DMF.LocalService.Resources.Aspose.Total.lic"));

                    // Names ending in ".msg", compared without regard to case, are parsed as
                    // Outlook messages; every other name is parsed as EML.
                    MailMessage msg = fileUrl.EndsWith(".msg", StringComparison.OrdinalIgnoreCase) ?  
                        MailMessage.Load(stream, new MsgLoadOptions()) : 
                        MailMessage.Load(stream, new EmlLoadOptions());

                    if (msg.Attachments == null)
                    {
                        return new byte[0];
                    }
                    var attachmentsCount = msg.Attachments.Count;
                    // index must lie between 0 and the attachment count minus 1. With 3
                    // attachments, 0 to 2 are valid and 3 or -1 return an empty array.
                    if (index >= attachmentsCount || index < 0)
                    {
                        return new byte[0];
                    }
                    using (var attachmentStream = msg.Attachments[index].ContentStream)
                    {
                        if (attachmentStream == null)
                        {
                            return new byte[0];
                        }
                        using (var attachmentMemoryStream = new MemoryStream())
                        {
                            attachmentStream.CopyTo(attachmentMemoryStream);
                            return attachmentMemoryStream.ToArray();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Unable to open attachment from preview pane - {ex}");
                return new byte[0];
            }
        }

        // Called on first load
        public XmlElement GetFavourites(string url)
        {
            // Favourites have no lite branch and always come from the wrapper chosen by url.
            return (XmlElement)dmfService(url).GetFavourites();
        }

        // Called on first load
        public XmlElement GetWebDetails(string webUrl)
        {
            // One request id is shared by both REST calls and the error trace, so their log lines
            // can be matched.
            var guid = Guid.NewGuid();
            try
            {
                // Remove trailing slash
                webUrl = webUrl.TrimEnd('/');

                // Two REST calls fetch the web's change token, permissions, id, title and URL,
                // then the site collection's id and change token; $select keeps each response to
                // those fields.
                var web = RequestHelper.GetJsonRequestData<Rest.Web>($"{webUrl}/_api/Web?$select=CurrentChangeToken,EffectiveBasePermissions,Id,Title,Url", webUrl, false, guid);
                var site = RequestHelper.GetJsonRequestData<Rest.Site>($"{webUrl}/_api/Site?$select=Id,CurrentChangeToken", webUrl, false, guid);

                XmlDocument xmlDoc = new XmlDocument();
                XmlNode node = xmlDoc.CreateNode(XmlNodeType.Element, "web", "");

                var attr = node.Attributes;
                if(attr == null)
                {
                    return xmlDoc.DocumentElement;
                }

                // The result is a single <web> element whose attributes carry the web URL, both
                // change tokens, the web id, the site collection id and the title. children is
                // always "1". A missing change token becomes an empty string.
                var siteaddress = xmlDoc.CreateAttribute("siteaddress");
                siteaddress.Value = web.Url;
                attr.Append(siteaddress);

                var chtoken = xmlDoc.CreateAttribute("chtoken");
                chtoken.Value = web.CurrentChangeToken?.StringValue ?? string.Empty;
                attr.Append(chtoken);

                var sitecollectionchtoken = xmlDoc.CreateAttribute("sitecollectionchtoken");
                sitecollectionchtoken.Value = site.CurrentChangeToken?.StringValue ?? string.Empty;
                attr.Append(sitecollectionchtoken);

                var children = xmlDoc.CreateAttribute("children");
                children.Value = "1";
                attr.Append(children);

                var webidAttr = xmlDoc.CreateAttribute("webid");
                webidAttr.Value = web.Id.ToString();
                attr.Append(webidAttr);

                var externalSiteIdAttr = xmlDoc.CreateAttribute("externalsiteid");
                externalSiteIdAttr.Value = site.Id.ToString();
                attr.Append(externalSiteIdAttr);

                var nicesitenameAttr = xmlDoc.CreateAttribute("nicesitename");
                nicesitenameAttr.Value = web.Title;
                attr.Append(nicesitenameAttr);

                // The element is attached as the document root only after all attributes are set,
                // and that root is what is returned.
                xmlDoc.AppendChild(node);
                return xmlDoc.DocumentElement;
            }
            catch(Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Failed to get Web details from WebUrl{webUrl} RequestId:{guid} Exception:{ex}");

                // After logging, the exception is rethrown, so the WCF fault reaches the caller.
                throw;
            }
        }

        public XmlElement GetWebDetailsFromUrl(string url)
        {
            // Derives the web URL from any URL inside the web, then reuses GetWebDetails.
            var webUrl = GetWebUrlFromUrl(url);
            return GetWebDetails(webUrl);
        }

        // Called when deleting files
        public XmlElement DeleteFilesAndFolders(string url, XmlElement files)
        {
            try
            {
                if (ServiceUtils.IsLiteServer(url))
                {
                    // Lite deletion walks every File element of the request. It reads FullFilePath
                    // and SitePath, and marks the Deleted attribute "True" on each file it
                    // recycles. The edited XML is sent back, so the caller learns the result for
                    // each file. A file that fails is logged and the loop moves on.
                    var xml = XDocument.Parse(files.OuterXml);
                    foreach (var file in xml.Descendants("File"))
                    {
                        var fileFullUrl = file.Attribute("FullFilePath")?.Value;
                        var fileWeb = file.Attribute("SitePath")?.Value;
                        var fileServerUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(fileFullUrl);
                        try
                        {
                            using (var ctx = new miveRenClientContext(fileWeb, false))
                            {
                                Microsoft.SharePoint.Client.File fileToDelete;
                            #region ResourcePath SPClient Implementation
                            // 365 servers use the decoded path lookup; other servers get the
                            // URL-decoded server-relative URL.
                            if (ServiceUtils.Is365Server(fileWeb))
                            {
                                fileToDelete = ctx.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(fileServerUrl));
                            }
                            else
                            {
                                fileToDelete = ctx.Web.GetFileByServerRelativeUrl(HttpUtility.UrlDecode(fileServerUrl));
                            }
                            #endregion
                            ctx.Load(fileToDelete, f => f.Exists);
                            ctx.ExecuteQuery();
                            if (fileToDelete.Exists)
                            {
                                // Recycle moves the file to the recycle bin rather than deleting
                                // it permanently. The Deleted attribute must already exist on the
                                // element, or setting it throws and the per-file catch logs it.
                                fileToDelete.Recycle();
                                file.Attribute("Deleted").Value = "True";
                                ctx.ExecuteQuery();
                            }
                        }
                        }
                        catch(Exception ex)
                        {
                            DMFUtilities.Trace.WriteWarning($"Exception occurred while trying to delete files and folders: {ex}");
                        }
                        
                    }

                    var doc = new XmlDocument();
                    doc.LoadXml(xml.ToString());
                    return doc.DocumentElement;

                }
                else
                {
                    // Non-lite deletion is done entirely by the wrapper with the request XML
                    // unchanged. An outer failure on either route returns null.
                    return dmfService(url).DeleteFilesAndFolders(files);
                }
            }
            catch(Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred while trying to delete files and folders: {ex}");
                return null;
            }
        }

        /// <summary>
        /// Given a web URL containing the file or folder,
        /// delete the file or folder.
        /// Assumption: webUrl points to root folder and url is server-relative
        /// </summary>
        /// <param name="webUrl">Web URL</param>
        /// <param name="url">File/Folder server-relative url</param>
        /// <param name="isFolder">Whether url points to file or folder</param>
        /// <returns>Boolean value indicating result of deletion</returns>
        public bool DeleteFileOrFolder(string webUrl,
            string url,
            bool isFolder)
        {
                // Routes to DeleteFile or DeleteFolder by isFolder. Both go straight to
                // LiteServerUtils with no lite-server test.
                if (!isFolder)
                {
                    return DeleteFile(webUrl, url);
                }
                return DeleteFolder(webUrl, url);
        }

        /// <summary>
        /// Given a web URL and a file URL within,
        /// delete the file.
        /// </summary>
        /// <param name="webUrl">Web URL</param>
        /// <param name="fileUrl">File URL</param>
        /// <returns>Boolean value indicating result of operation.</returns>
        public bool DeleteFile(string webUrl, string fileUrl)
        {
            return LiteServerUtils.DeleteFile(webUrl, fileUrl);
        }

        /// <summary>
        /// Given a web URL and folder URL within,
        /// delete the folder.
        /// </summary>
        /// <param name="webUrl">Web URL</param>
        /// <param name="folderUrl">Folder URL</param>
        /// <returns>Boolean value indicating result of operation</returns>
        public bool DeleteFolder(string webUrl, string folderUrl)
        {
            return LiteServerUtils.DeleteFolder(webUrl, folderUrl);
        }

        // Called on first load
        public XmlElement GetListDetailsFromURL(string listUrl, bool useCache)
        {
            // Cached list details are keyed by listUrl and used only when useCache is set.
            var key = LocalServiceCache.BuildCacheKey("List", listUrl);
            if (useCache)
            {
                if (LocalServiceCache.Default.TryGetValue(key, out XmlElement element))
                {
                    return element;
                }
            }
            var webUrl = GetWebUrlFromUrl(listUrl);
            var xRetVal = ServiceUtils.IsLiteServer(webUrl)
                ? LiteServerUtils.GetListDetailsFromLiteURL(webUrl, listUrl)
                : (XmlElement) dmfService(listUrl).GetListDetailsFromURL(listUrl);

            // The result is stored for 10 minutes on every call, so a call with useCache false
            // also refreshes the cached entry for later callers.
            LocalServiceCache.Default.Set(key, xRetVal, DateTimeOffset.UtcNow.AddMinutes(10));

            return xRetVal;
        }

        public XmlElement GetListNameFromURL(string Url)
        {
            return (XmlElement)dmfService(Url).GetListNameFromURL(Url);
        }

        /// <summary>The list details (GetListDetailsFromURL) as Unicode XML, gzip-compressed (the client's ListCache inflates them).</summary>
        public byte[] GetListCompressedFromLocation(string listurl, string weburl, string listid)
        {
            // The XML is encoded as UTF-16 (UnicodeEncoding) and gzip-compressed. The inner using
            // disposes the gzip stream before ToArray, which flushes the compressed tail into ms;
            // reading ms earlier would give a truncated archive.
            var bytes = new System.Text.UnicodeEncoding().GetBytes(GetListDetailsFromURL(listurl, true).OuterXml);
            using (var ms = new MemoryStream())
            {
                using (var gzip = new System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionMode.Compress))
                    gzip.Write(bytes, 0, bytes.Length);
                return ms.ToArray();
            }
        }

        public XmlElement GetListDetailsFromFileName(string url, string sFileName)
        {
            var weburl = GetWebUrlFromUrl(url);
            // If no web URL can be derived, the lite test is skipped and the wrapper is used.
            if (!string.IsNullOrEmpty(weburl))
            {
                if (ServiceUtils.IsLiteServer(weburl))
                {
                    return LiteServerUtils.GetListDetailsFromFileName(weburl, sFileName);
                }
            }
            return (XmlElement)dmfService(url).GetListDetailsFromFileName(sFileName);
        }

        // Lite server returns null
        public XmlElement GetFolders(string url, string SiteID, string WebID, string DocumentLibraryID, string FolderURL, string FolderGUID,
            string FolderID)
        {
            // Lite servers get null. As in GetListDetailsFromFileName, an empty derived web URL
            // falls through to the wrapper.
            var weburl = GetWebUrlFromUrl(url);
            if (!string.IsNullOrEmpty(weburl))
            {
                if (ServiceUtils.IsLiteServer(weburl))
                {
                    return null;
                }
            }
            return (XmlElement)dmfService(url).GetFolders(SiteID, WebID, DocumentLibraryID, FolderURL, FolderGUID, FolderID);
        }

        public ValidateItemsArg ValidateItems(string url, ValidateItemsArg arg)
        {
            // Item validation for non-lite servers goes through the wrapper; ValidateLiteItems
            // below is the lite counterpart.
            return dmfService(url).ValidateItems(arg);
        }

        public Dictionary<string, string[]> ValidateLiteItems(string weburl, string url, Dictionary<string, string[]> arg, string fileId)
        {
            // Always uses LiteServerUtils, with the web URL derived from weburl and the file URL
            // and id passed on.
            return LiteServerUtils.ValidateItems(GetWebUrlFromUrl(weburl), url, arg, fileId);
        }

        public string[] ValidateTerms(string url, string termsetid, string[] termids)
        {
            // Lite servers get null; an empty url skips the test and goes to the wrapper.
            if (!string.IsNullOrEmpty(url))
            {
                if (ServiceUtils.IsLiteServer(url))
                {
                    return null;
                }
            }
            return dmfService(url).ValidateTerms(termsetid, termids);

        }

        public XmlElement CheckDuplicateForColumn(string weburl, string libraryid, string columnname, string hashvalue)
        {
            // Both duplicate checks go to the wrapper with the library id and hash value; there is
            // no lite branch.
            return (XmlElement)dmfService(weburl).CheckDuplicateForColumn(weburl, libraryid, columnname, hashvalue);
        }

        public XmlElement CheckDuplicate(string weburl, string libraryid, string hashvalue)
        {
            return (XmlElement)dmfService(weburl).CheckDuplicate(weburl, libraryid, hashvalue);
        }

        public XmlElement GetMetadataNavigationNodesFromURL(string listUrl, string listId)
        {
            // Lite servers build metadata navigation from the list URL and id; the wrapper only
            // needs the URL.
            return ServiceUtils.IsLiteServer(listUrl)
                ? LiteServerUtils.GetMetadataNavigationNodesFromURL(listUrl, listId)
                : (XmlElement) dmfService(listUrl).GetMetadataNavigationNodesFromURL(listUrl);
        }

        // Called in condition of inplace ediscovery enabled
        public List<HoldItem> GetAvailableHolds(string siteURL)
        {
            // Hold and compliance queries have no lite branch; the wrapper chosen by the URL
            // answers them.
            return dmfService(siteURL).GetAvailableHolds(siteURL);
        }

        // called whenever file is selected, declared as record and in place hold is enabled
        public List<HoldItem> GetHoldsForFile(string siteURL)
        {
            return dmfService(siteURL).GetHoldsForFile(siteURL);
        }

        // called whenever file is selected, declared as record and compliance details are enabled
        public ComplianceItem GetComplianceData(string sFileURL)
        {
            return dmfService(sFileURL).GetComplianceData(sFileURL);
        }

        public byte[] GetImagePreview(string Site, string FolderName, string FileLeaf)
        {
            throw new NotImplementedException("GetImagePreview is not implemented. Use GetDocumentPreview instead.");
        }

        // called when dragging a file from one location to another
        public string Move(string SourceWeb, string SourceDocLib, string SourceFileFullPath, string DestinationWeb, string DestinationDocLib,
            string DestinationLibTitle, string DestinationFile, bool OverWrite, bool isOnSameLibrary, string PropertyXml)
        {
            // Both webs must be known. Otherwise the problem is traced and returned as "Failed - "
            // with the same text, before anything is touched.
            if (String.IsNullOrEmpty(SourceWeb) || String.IsNullOrEmpty(DestinationWeb))
            {
                string ProblemDesc = "Cannot move file from \"" + SourceFileFullPath + "\". Source or destination web unknown. SourceWeb:" +
                                     SourceWeb + " \tDestinationWeb:" + DestinationWeb;
                DMFUtilities.Trace.WriteError(ProblemDesc);
                return "Failed - " + ProblemDesc;
            }
            
            // Trailing slashes are dropped so that the equality test and the path joins below see
            // one form of each web URL.
            SourceWeb = SourceWeb.TrimEnd('/');
            DestinationWeb = DestinationWeb.TrimEnd('/');
            // A 365 web counts as lite. Only when neither side is lite or 365 is the whole move
            // delegated.
            var sourceIs365 = DMFUtilities.ServerUtils.Is365(SourceWeb);
            var sourceIsLite = sourceIs365 || ServiceUtils.IsLiteServer(SourceWeb);
            var destinationIs365 = DMFUtilities.ServerUtils.Is365(DestinationWeb);
            var destinationIsLite = destinationIs365 || ServiceUtils.IsLiteServer (DestinationWeb);
            if (!sourceIsLite && !destinationIsLite)
            {
                // Wrapper moves get a timeout multiplier of 6 instead of the default 1.
                return dmfService(SourceWeb, 6).Move(SourceWeb, SourceDocLib, SourceFileFullPath, DestinationWeb, DestinationDocLib,
                    DestinationFile, OverWrite, PropertyXml);
            }
            // Same web, compared without regard to case. The file is moved server-side in one
            // request, with no byte transfer and no version replay.
            if (string.Equals(SourceWeb, DestinationWeb, StringComparison.OrdinalIgnoreCase)) //same site (could be diff libraries)
            {
                var weburl = GetWebUrlFromUrl(SourceWeb);
                var destFilePath = DestinationWeb + "/" + DestinationDocLib + "/" + DestinationFile;
                try
                {
                    var sourceContext = new miveRenClientContext(weburl, true);
                    var sourceServerRelativeURL = LiteServerUtils.GetServerRelativeURLForLiteServer(weburl,
                                                                                                    SourceFileFullPath);
                    var sourceFile = LiteServerUtils.GetFileByServerRelativeUrl(sourceContext.Web, sourceIs365, sourceServerRelativeURL);
                    sourceContext.Load(sourceFile);
                    sourceContext.ExecuteQuery();
                    if (destinationIsLite)
                    {
                        // 365 and SharePoint 2019 destinations use MoveToUsingPath with a decoded
                        // path; others use MoveTo. Both overwrite an existing target.
                        if (ServiceUtils.Is365Server(DestinationWeb) || ServiceUtils.IsSharePoint2019Server(DestinationWeb))
                        {
                            sourceFile.MoveToUsingPath(ResourcePath.FromDecodedUrl(destFilePath), MoveOperations.Overwrite);
                        }
                        else
                        {
                            sourceFile.MoveTo(destFilePath, MoveOperations.Overwrite);
                        }
                    }
                    else
                    {
                        // When the destination is not lite, only a move inside the same library is
                        // done here; a move to another library on that web is delegated to the
                        // wrapper.
                        if (isOnSameLibrary)
                        {
                            sourceFile.MoveTo(destFilePath, MoveOperations.Overwrite);
                        }
                        else
                        {
                            return dmfService(SourceWeb, 6).Move(SourceWeb, SourceDocLib, SourceFileFullPath, DestinationWeb,
                                DestinationDocLib, DestinationFile, OverWrite, PropertyXml);
                        }
                    }
                    // The queued move is sent here; a failure is traced with both paths and
                    // returned as "Failed - ".
                    sourceContext.ExecuteQuery();
                    return "Succeeded";
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError("An Exception occurred attempting to move a file from \"" + SourceFileFullPath +
                                                  "\" to \"" + destFilePath + "\". \tException Message:" + ex.Message);
                    return "Failed - " + ex.Message;
                }
            }
            
            {
                // moving file to a different web, lite<>lite or lite<>normal.                
                try
                {
                    // Different webs: the file's history and content are copied to the
                    // destination, and the source is deleted only after every step has succeeded.
                    using (miveRenClientContext sourceContext = new miveRenClientContext(SourceWeb, false))
                    {
                        using (miveRenClientContext destContext = new miveRenClientContext(DestinationWeb, false))
                        {
                            var destFilePath = DestinationWeb + "/" + DestinationDocLib + "/" + DestinationFile;
                            var destDocLibURL =
                                DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(DestinationWeb + "/" + DestinationDocLib);
                            var destFolderServerRelativeURL = destDocLibURL.TrimEnd('/') + "/" + DestinationFile;
                            var sourceServerRelativeURL = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(SourceFileFullPath);


                            var sourceFile = LiteServerUtils.GetFileByServerRelativeUrl(sourceContext.Web, sourceIs365, sourceServerRelativeURL);
                            #region Version history copy
                            FileVersionCollection fileVersions = sourceFile.Versions;
                            sourceContext.Load(sourceFile);
                            sourceContext.Load(fileVersions);
                            sourceContext.ExecuteQuery();
                            #region Destination context
                            bool noRequiredFieldMetadataComment = false;

                            var destContextDestWeb = destContext.Web;

                            Microsoft.SharePoint.Client.File destinationFile;
                            // destFolderServRelativeURL is the library's folder object, into which
                            // every upload goes. The library's versioning flags are loaded with it
                            // because they decide whether history is replayed and whether minor
                            // check-ins are possible.
                            var destFolderServRelativeURL = LiteServerUtils.GetFolderByServerRelativeUrl(destContextDestWeb, destinationIs365, destDocLibURL);
                            var destDocLib = destContextDestWeb.GetList(destDocLibURL);
                            destContext.Load(destDocLib, l => l.EnableVersioning, l => l.EnableMinorVersions);
                            destContext.ExecuteQuery();
                            #endregion

                            // History is replayed only when the destination library keeps versions
                            // and the source has some; otherwise only the current content is
                            // copied.
                            if (destDocLib.EnableVersioning && fileVersions != null && fileVersions.Count > 0)
                            {
                                //upload File with versions
                                var fileMetadataProperties = GetMetadataProperties(PropertyXml);
                                foreach (FileVersion oldFile in fileVersions)
                                {
                                    var fullFilePath = SourceWeb + "/" + oldFile.Url;
                                    var fullFilePathFile = GetByteContent(SourceWeb, fullFilePath);
                                    if (fullFilePathFile.Length == 0) { continue; }
                                    using (var fileToUploadInMemory = new MemoryStream())
                                    {
                                        fileToUploadInMemory.Write(fullFilePathFile, 0, fullFilePathFile.Length);
                                        fileToUploadInMemory.Position = 0;

                                        fileToUploadInMemory.Seek(0, SeekOrigin.Begin);

                                        // Destination file direct access. 
                                        destinationFile = LiteServerUtils.GetFileByServerRelativeUrl(destContextDestWeb, destinationIs365, destFolderServerRelativeURL);
                                        destContext.Load(destinationFile, f => f.Exists);
                                        destContext.ExecuteQuery();
                                        // Records whether the destination existed before this
                                        // version's upload, so a freshly created file can be
                                        // checked out after it is uploaded.
                                        var tmpExists = false;
                                        if (destinationFile.Exists)
                                        {
                                            CheckOutFileForMove(destinationFile, destContext);
                                            tmpExists = true;
                                        }

                                        FileCreationInformation fc = new FileCreationInformation
                                        {
                                            ContentStream = fileToUploadInMemory,
                                            Overwrite = true,
                                            Url = DestinationFile
                                        };
                                        destinationFile = destFolderServRelativeURL.Files.Add(fc);
                                        destContext.Load(destinationFile, f => f.Exists);
                                        destContext.ExecuteQuery();
                                        // If the upload reports Exists false, the move stops with
                                        // "Failed - " and the source file is left in place.
                                        if (!destinationFile.Exists)
                                        {
                                            string ProblemDesc =
                                                "File returned an Exist of false. An error may have occured during file transfer. \tFrom:" +
                                                SourceFileFullPath +
                                                " \tTo:" + destFilePath + " \tVersion:" + oldFile.VersionLabel;
                                            DMFUtilities.Trace.WriteError(ProblemDesc);
                                            return "Failed - " + ProblemDesc;
                                        }

                                        //upload new file (from source) and version it
                                        if (!tmpExists)
                                        {
                                            // Destination file direct access. 
                                            destinationFile = LiteServerUtils.GetFileByServerRelativeUrl(destContextDestWeb, destinationIs365, destFolderServerRelativeURL);
                                            destContext.Load(destinationFile, f => f.Exists, f => f.CheckOutType);
                                            destContext.ExecuteQuery();
                                            // A newly created file that is not yet checked out is
                                            // checked out. The metadata update and the check-in
                                            // below then produce this version.
                                            if (destinationFile.CheckOutType == CheckOutType.None)
                                            {
                                                CheckOutFileForMove(destinationFile, destContext);
                                            }
                                        }

                                        AssignMetadataPropertiesToFile(fileMetadataProperties, destinationFile);

                                        destContext.ExecuteQuery();

                                        // Destination file direct access. 
                                        destinationFile = LiteServerUtils.GetFileByServerRelativeUrl(destContextDestWeb, destinationIs365, destFolderServerRelativeURL);
                                        destContext.Load(destinationFile,
                                            f => f.Exists, f => f.CheckOutType);
                                        destContext.ExecuteQuery();

                                        try
                                        {
                                            // A version is checked in as major when its label is
                                            // major, or when the destination library has minor
                                            // versions turned off. For example "1.1" goes in as
                                            // major into such a library.
                                            if (destinationFile.Exists && (destinationFile.CheckOutType != CheckOutType.None))
                                            {
                                                // Using shared method for major/minor version detection logic
                                                if (IsMajorVersion(oldFile.VersionLabel) ||
                                                    !(destDocLib.EnableMinorVersions))
                                                {
                                                    //New checkin overload for SP 2013 - CheckInComment is NOT NULLABLE
                                                    destinationFile.CheckIn(oldFile.CheckInComment, CheckinType.MajorCheckIn);
                                                }
                                                else
                                                {
                                                    destinationFile.CheckIn(oldFile.CheckInComment, CheckinType.MinorCheckIn);
                                                }
                                                destContext.ExecuteQuery();
                                            }
                                        }
                                        catch (ServerException exc)
                                        {
                                            // Only the refusal over empty required properties is
                                            // tolerated, and it is matched by the message's start.
                                            // Any other ServerException ends the move, with the
                                            // source untouched.
                                            if (!exc.Message.StartsWith(
                                                "You must fill out all required properties before checking in this document"))
                                            {
                                                return "Failed - " + exc.Message;
                                            }
                                            noRequiredFieldMetadataComment = true;
                                        }
                                    }
                                }

                                // After the replay the file is checked out once more for the
                                // current-content upload, unless a required-field refusal already
                                // left it checked out.
                                destinationFile = LiteServerUtils.GetFileByServerRelativeUrl(destContextDestWeb, destinationIs365, destFolderServerRelativeURL);
                                destContext.Load(destinationFile, f => f.Exists);
                                destContext.ExecuteQuery();
                                if (destinationFile.Exists && !noRequiredFieldMetadataComment)
                                {
                                    CheckOutFileForMove(destinationFile, destContext);
                                }
                            }

                            // Upload the current version of the source file
                            var sourceStream = sourceFile.OpenBinaryStream();
                            // The source stream only becomes readable after the source context's
                            // ExecuteQuery, so the upload is built after it.
                            sourceContext.ExecuteQuery();
                            using (var stream = sourceStream.Value)
                            {
                                FileCreationInformation uploadFileParams = new FileCreationInformation
                                {
                                    ContentStream = stream,

                                    Overwrite = true,

                                    Url = DestinationFile
                                };

                                // The current content is uploaded with overwrite set, whether or
                                // not history was replayed.
                                destinationFile = destFolderServRelativeURL.Files.Add(uploadFileParams);
                                destContext.Load(destinationFile, f => f.Exists);
                                destContext.ExecuteQuery();

                                if (!destinationFile.Exists)
                                {
                                    string ProblemDesc =
                                        "The newly created file returned an Exist of false. An error may have occured during file transfer. \tFrom:"
                                        + SourceFileFullPath +
                                        " \tTo:" + destFilePath;
                                    DMFUtilities.Trace.WriteError(ProblemDesc);
                                    return "Failed - " + ProblemDesc;
                                }

                                // Destination file direct access. 
                                destinationFile = LiteServerUtils.GetFileByServerRelativeUrl(destContextDestWeb, destinationIs365, destFolderServerRelativeURL);
                                destContext.Load(destinationFile, f => f.Exists, f => f.CheckOutType);
                                destContext.ExecuteQuery();
                            }

                            try
                            {
                                // The final check-in uses the source's current label and comment,
                                // and is skipped when a required-field refusal is pending.
                                if (!noRequiredFieldMetadataComment && destinationFile.Exists && destinationFile.CheckOutType != CheckOutType.None)
                                {
                                    //New checkin overload for SP 2013 - CheckInComment is NOT NULLABLE
                                    // Using shared method for major/minor version detection logic
                                    if (IsMajorVersion(sourceFile.UIVersionLabel))
                                    {
                                        destinationFile.CheckIn(sourceFile.CheckInComment, CheckinType.MajorCheckIn);
                                    }
                                    else
                                    {
                                        destinationFile.CheckIn(sourceFile.CheckInComment, CheckinType.MinorCheckIn);
                                    }
                                    destContext.ExecuteQuery();
                                }
                            }
                            catch (ServerException exc)
                            {
                                // A check-in failure is always traced. Only the
                                // required-properties refusal lets the move go on to delete the
                                // source.
                                DMFUtilities.Trace.WriteError(
                                    "An Exception occured attempting to checkin a copied file. \tFrom:" +
                                    SourceFileFullPath + " \tTo:" + destFilePath + " \tException Message:" + exc.Message);
                                if (
                                    !exc.Message.StartsWith(
                                        "You must fill out all required properties before checking in this document"))
                                {
                                    return "Failed - " + exc.Message;
                                }
                            }
                            // DeleteObject removes the source permanently rather than recycling
                            // it. It is queued only after every earlier step succeeded, so any
                            // early return leaves the source in place.
                            sourceFile.DeleteObject();
                            #endregion
                            sourceContext.ExecuteQuery();
                            return "Succeeded";
                        }
                    }
                }
                catch (Exception exc)
                {
                    return "Failed - " + exc.Message;
                }
            }
        }

        /// <summary>
        /// Parses PropertyXml into the property elements to copy onto a file. Any element with an
        /// attribute valued "ContentType" or "ID" is excluded. A parse error, or a later failure in
        /// the passes below, returns null, and callers then set no metadata.
        /// </summary>
        private IEnumerable<XElement> GetMetadataProperties(string propertyXml)
        {
            var varText = new StringBuilder();
            IEnumerable<XElement> metadataProperties = null;
            #region for upload with metadata properties
            try
            {
                // The query is deferred. XDocument.Parse runs once here, but the filter is
                // evaluated again each time the result is enumerated.
                metadataProperties = from p in XDocument.Parse(propertyXml).Descendants("property")
                                     where p.Attributes().Count(x => x.Value == "ContentType") == 0 &&
                                           p.Attributes().Count(x => x.Value == "ID") == 0
                                     select p;

                #region Text type
                // These passes read each element's type and name attributes directly. A property
                // without a type attribute throws here, which sends the method to its catch and a
                // null result.
                metadataProperties.Where(p =>
                    p.Attribute("type").Value == "Text" ||
                    p.Attribute("type").Value == "MultiText" ||
                    p.Attribute("type").Value == "Choice" ||
                    p.Attribute("type").Value == "ChoiceRadio" ||
                    p.Attribute("type").Value == "ChoiceDropDown").ToList()
                .ForEach(prop => varText.AppendFormat("'{0}': '{1}', ", prop.Attribute("name").Value, prop.Value)); ;
                #endregion

                #region Number type
                metadataProperties.Where(p =>
                                     p.Attribute("type").Value == "Number" && !string.IsNullOrEmpty(p.Value))
                            .ToList()
                            .ForEach(prop => varText.AppendFormat("'{0}': {1}, ", prop.Attribute("name")
                                                                           .Value, prop.Value));

                metadataProperties.Where(p =>
                                      p.Attribute("type").Value == "Number" && string.IsNullOrEmpty(p.Value))
                            .ToList()
                            .ForEach(prop => varText.AppendFormat("'{0}': {1}, ", prop.Attribute("name")
                                                                           .Value, "null"));
                #endregion

                string delimeter = ",";
                #region Multichoice
                metadataProperties.Where(p =>
                                     p.Attribute("type").Value == "MultiChoice" && !string.IsNullOrEmpty(p.Value))
                            .ToList()
                            .ForEach(prop => varText.AppendFormat("'{0}': {1}, ", prop.Attribute("name").Value,
                                                                  "{\"results\":['" + prop.Value
                                                                                 .Split(new string[] {";#"}, StringSplitOptions.RemoveEmptyEntries)
                                                                                 .Aggregate((i, j) => i + delimeter + j) + "']}"));

                metadataProperties.Where(p =>
                                      p.Attribute("type").Value == "MultiChoice" && string.IsNullOrEmpty(p.Value)).ToList()
                            .ForEach(prop => varText.AppendFormat("'{0}': {1}, ", prop.Attribute("name").Value,
                                                                  "{\"results\":[]}"));
                #endregion
            }
            catch (Exception)
            {
                metadataProperties = null;
            }
            #endregion
            return metadataProperties;
        }

        private byte[] GetByteContent(string weburl, string fullFilePath)
        {
            // The path is turned into an absolute URI before downloading, and the web client is
            // disposed after each call.
            using (var client = new mvWebClient(weburl))
            {
                var downloadUri = DMFUtilities.UrlUtility.CreateUri(fullFilePath);
                return client.DownloadData(downloadUri.AbsoluteUri);
            }
        }

        public string UnDeclareRecord(string webUrl, string fileUrl)
        {
            try
            {
                // Servers reported as build type none or 2013 go to the wrapper, except lite ones,
                // which get the fixed string "No Supported". Newer servers use the CSOM records
                // API directly.
                if ((DMFUtilities.ServerUtils.IsBuildTypeNoneOr2013(webUrl)))
                {
                    if ((DMFUtilities.ServerUtils.IsLite(webUrl)))
                    {
                        return "No Supported";
                    }
                    return dmfService(webUrl).UndeclareRecord(fileUrl);
                }
                else
                {
                    using (miveRenClientContext ctx = new miveRenClientContext(webUrl, false))
                    {
                        var relativeURL = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(fileUrl);
                        var file = DMFUtilities.ServerUtils.ServerSupportsPathSelector(webUrl) ?
                                             ctx.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(relativeURL)).ListItemAllFields
                                             : ctx.Web.GetFileByServerRelativeUrl(relativeURL).ListItemAllFields;
                        // The list item is resolved with the path selector when the server
                        // supports it. The undeclare request is queued and sent by ExecuteQuery.
                        // An empty string means success and the exception message means failure.
                        Records.UndeclareItemAsRecord(ctx, file);
                        ctx.ExecuteQuery();
                        return string.Empty;
                    }
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                return ex.Message;
            }
        }

        public string DeclareRecord(string webUrl, string fileUrl)
        {
            try
            {
                if ((DMFUtilities.ServerUtils.IsBuildTypeNoneOr2013(webUrl)))
                {
                    if ((DMFUtilities.ServerUtils.IsLite(webUrl)))
                    {
                        return "No Supported";
                    }
                    return dmfService(webUrl).DeclareRecord(fileUrl);
                }
                else
                {
                    using (miveRenClientContext ctx = new miveRenClientContext(webUrl, false))
                    {
                        var relativeURL = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(fileUrl);
                        var file = DMFUtilities.ServerUtils.ServerSupportsPathSelector(webUrl) ?
                                         ctx.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(relativeURL)).ListItemAllFields
                                         : ctx.Web.GetFileByServerRelativeUrl(relativeURL).ListItemAllFields;
                        // Mirror of UnDeclareRecord: the declare call is queued on the file's list
                        // item and sent by ExecuteQuery, with the same return convention.
                        Records.DeclareItemAsRecord(ctx, file);
                        ctx.ExecuteQuery();
                        return string.Empty;
                    }
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                return ex.Message;
            }
        }
 
        public string AddExemption(string url, string fileName)
        {
            // Exemptions and holds have no lite branch; url only picks the wrapper, and the file
            // name, comment, hold id and hold list URL go through unchanged.
            return dmfService(url).AddExemption(fileName);
        }

        public string RemoveExemption(string url, string fileName)
        {
            return dmfService(url).RemoveExemption(fileName);
        }

        public string PutFileOnHold(string url, string fileName, string holdComment, int holdID, string holdListURL)
        {
            return dmfService(url).PutFileOnHold(fileName, holdComment, holdID, holdListURL);
        }

        public string TakeFileOffHold(string url, string fileName, string holdComment, int holdID, string holdListURL)
        {
            return dmfService(url).TakeFileOffHold(fileName, holdComment, holdID, holdListURL);
        }
        
        public int getLocalId(string url)
        {
            // The request id ties the REST call to its trace lines. Any failure falls back to the
            // invariant culture's LCID, 127.
            var requestId = Guid.NewGuid();
            try
            {

                var webUrl = GetWebUrlFromUrl(url).TrimEnd('/');

                var webLocaleId =
                    RequestHelper.GetJsonRequestData<Rest.RegionalSettings>(
                        $"{webUrl}/_api/web/RegionalSettings?$select=LocaleId", webUrl, false, requestId);

                // A LocaleId of 0 or less counts as missing and also falls back to the invariant
                // culture, with a warning.
                if (webLocaleId.LocaleId > 0)
                {
                    return webLocaleId.LocaleId;
                }

                DMFUtilities.Trace.WriteWarning(
                    $"Could not retrieve LocalId for url \"{url}\" using InvariantCulture. RequestId:{requestId}.");
                return CultureInfo.InvariantCulture.LCID;
            }
            catch(Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Could not retrieve LocalId for url \"{url}\" using InvariantCulture. RequestId:{requestId}. Exception:{ex}");
                return CultureInfo.InvariantCulture.LCID;
            }
        }

        /// <summary>
        /// A non-blank inWebUrl is returned as it is. Otherwise the web is derived from
        /// inFolderUrl, and false means neither URL produced one.
        /// </summary>
        private bool EnsureWebUrl(string inWebUrl, string inFolderUrl, out string outWebUrl)
        {
            outWebUrl = inWebUrl;

            if (!string.IsNullOrWhiteSpace(outWebUrl))
            {
                return true;
            }

            if (string.IsNullOrWhiteSpace(inFolderUrl))
            {
                return false;
            }

            outWebUrl = GetWebUrlFromUrl(inFolderUrl);

            return !string.IsNullOrWhiteSpace(outWebUrl);
        }

        /// <summary>
        /// A non-empty inListId is returned as it is. Otherwise the folder's Properties are read by
        /// REST and their ListId taken; false means no folder URL was given or the folder reported
        /// an empty id.
        /// </summary>
        private static bool EnsureListId(string webUrl, string folderUrl, Guid inListId, Guid requestId, out Guid outListId)
        {
            outListId = inListId;

            if (inListId != Guid.Empty)
            {
                return true;
            }

            if (string.IsNullOrWhiteSpace(folderUrl))
            {
                return false;
            }

            var path = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(folderUrl);
            var url = SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, path, "Properties");
            outListId = RequestHelper.GetJsonRequestData<FolderProperties>(url, webUrl, false, requestId)
                .ListId;

            return outListId != Guid.Empty;
        }

        /// <summary>
        /// Builds one REST request for the list with exactly the fields folder details need. For
        /// list G without defaults the URL ends
        /// ".../_api/web/lists(guid'G')?$select=EffectiveBasePermissions,ContentTypes/Name,...,Views/Id&amp;$expand=ContentTypes,RootFolder,Views".
        /// With loadFieldDefaults, Fields/Title, Fields/InternalName and Fields/Id are added to
        /// $select and Fields to $expand.
        /// </summary>
        private static Rest.List GetRequiredListInfoForFolderDetails(string webUrl, Guid listId,
            bool loadFieldDefaults, Guid requestId)
        {
            var requiredContentTypeProperties =
                string.Join(",",
                    "EffectiveBasePermissions",
                    "ContentTypes/Name",
                    "ContentTypes/StringId",
                    "RootFolder/ContentTypeOrder",
                    "RootFolder/Name",
                    "RootFolder/ServerRelativeUrl",
                    "RootFolder/UniqueId",
                    "Views/DefaultView",
                    "Views/DefaultViewForContentType",
                    "Views/Title",
                    "Views/ContentTypeId",
                    "Views/Id"
                );

            var requiredExpandProperties = string.Join(",", "ContentTypes", "RootFolder", "Views");

            if (loadFieldDefaults)
            {
                requiredContentTypeProperties = string.Join(",",
                    requiredContentTypeProperties,
                    "Fields/Title",
                    "Fields/InternalName",
                    "Fields/Id");
                requiredExpandProperties = string.Join(",", requiredExpandProperties, "Fields");
            }

            var url =
                $"{webUrl}/_api/web/lists(guid'{listId}')?$select={requiredContentTypeProperties}&$expand={requiredExpandProperties}";

            var list = RequestHelper.GetJsonRequestData<Rest.List>(url, webUrl, false, requestId);
            return list;
        }

        /// <summary>
        /// Assembles folder metadata in order: web URL, list id, list info, then either root-folder
        /// details or a folder request. After that come permissions, optional field defaults and,
        /// for document sets, shared fields and welcome-page view. Any exception produces the
        /// invalid-folder result rather than throwing.
        /// </summary>
        private FolderMetadataInfo GetFolderDetailsFromRequest(string webUrl, string folderUrl, Guid listId, bool loadFieldDefaults)
        {
            try
            {
                var requestId = Guid.NewGuid();
                DMFUtilities.Trace.WriteInformation(
                    $"RequestId:{requestId}");

                if (!EnsureWebUrl(webUrl, folderUrl, out webUrl))
                {
                    DMFUtilities.Trace.WriteWarning($"Could not ensure WebUrl! RequestId:{requestId}");
                    return CreateInvalidFolderInfo();
                }

                if (!EnsureListId(webUrl, folderUrl, listId, requestId, out listId))
                {
                    DMFUtilities.Trace.WriteWarning($"Could not determine ListId! RequestId:{requestId}");
                    return CreateInvalidFolderInfo();
                }

                var list = GetRequiredListInfoForFolderDetails(webUrl, listId, loadFieldDefaults, requestId);
                var rootFolderUrl =
                    $"{DMFUtilities.UrlUtility.GetServerUrlFromUrl(webUrl)}{list.RootFolder.ServerRelativeUrl}";
                if (rootFolderUrl.Equals(folderUrl, StringComparison.OrdinalIgnoreCase)) // Folder is root
                {
                    return CreateRootFolderInfo(webUrl, list, requestId);
                }

                var folderProperties =
                    string.Join(",",
                        "ContentTypeOrder",
                        "Name",
                        "UniqueId",
                        "ListItemAllFields/ContentTypeId",
                        "ListItemAllFields/EffectiveBasePermissions");

                var folderListItemAllFields = "ListItemAllFields";

                // The list's content types decide whether to ask for the folder's
                // FieldValuesAsText: only when defaults are wanted and the list has a content type
                // whose id starts with 0X0120D520. The bitwise & on two bools gives the same
                // result as &&.
                var folderIsDocSet =
                    list.ContentTypes.results.Exists(ct => ct.StringId.StartsWith("0X0120D520", StringComparison.OrdinalIgnoreCase));

                if (loadFieldDefaults & folderIsDocSet)
                {
                    folderProperties = string.Join(",", folderProperties, "ListItemAllFields/FieldValuesAsText");
                    folderListItemAllFields = string.Join(",", folderListItemAllFields, "ListItemAllFields/FieldValuesAsText");
                }

                var folderServerRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(folderUrl);
                
                var url =
                    $"{SharePointRESTData.GetFolderByServerRelativeUrlEndpoint(webUrl, folderServerRelativeUrl)}&$select={folderProperties}&$expand={folderListItemAllFields}";

                var folder = RequestHelper.GetJsonRequestData<Rest.Folder>(url, webUrl, false, requestId);
                // The folder's own content type id, from its list item, picks the content-type
                // default view and whether the document-set steps below run.
                var contentTypeId = folder.ListItemAllFields.ContentTypeId;

                var views = list.Views.results ?? new List<Rest.View>();
                var contentTypes = list.ContentTypes?.results ?? new List<Rest.ContentType>();
                var folderOrder = folder.ContentTypeOrder?.results ?? new List<ContentTypeOrderValue>();

                var defaultViewTitle = GetContentTypeDefaultViewTitle(contentTypeId, views);
                var metadataInfo = new FolderMetadataInfo
                {
                    Name = folder.Name,
                    Url = folderServerRelativeUrl,
                    DefaultView = defaultViewTitle,
                    ContentTypeOrder = GetAllowedContentTypes(folderOrder, contentTypes),
                    Exists = true,
                    UniqueId = EnsureValidUniqueId(webUrl, folderServerRelativeUrl, folder.UniqueId, requestId)
                };

                // isListRoot is passed as true. If the folder's own permissions convert to None,
                // the fallback asks the list-property endpoint rather than the folder endpoint.
                var permissions =
                    GetValidBasePermissions(webUrl, folderServerRelativeUrl, true, folder.ListItemAllFields.EffectiveBasePermissions,
                        requestId);

                SetFolderMetadataInfoPermissions(metadataInfo, permissions);

                // The prefix is matched without regard to case against the folder's content type
                // id, so "0x0120D520..." ids pass.
                var folderIsDocSetFromContentTypeId = contentTypeId.StartsWith("0x0120D52", StringComparison.OrdinalIgnoreCase);

                if (!loadFieldDefaults && !folderIsDocSetFromContentTypeId)
                {
                    return metadataInfo; // Nothing more to do here ;^)
                }

                // Get the loyal list of field defaults
                var defaults = !loadFieldDefaults 
                    ? new Dictionary<string, FieldDefaultInfo>() 
                    : GetFolderLevelDefaults(webUrl, folderServerRelativeUrl, rootFolderUrl, list.Fields.results, requestId);

                // Plain folders stop after defaults are attached. Only folders whose content type
                // id matched the prefix go on to read the content type's SchemaXml.
                if (!folderIsDocSetFromContentTypeId)
                {
                    metadataInfo.FieldDefaults = defaults.Values.ToArray();
                    return metadataInfo;
                }

                // Get DocSet CT just to get all the other info needed (shared field ids and welcome page)
                var contentType = RequestHelper.GetJsonRequestData<Rest.ContentType>(
                    string.Format(
                        "{0}/_api/web/lists(guid'{1}')/ContentTypes/getById(@id)?@id='{2}'&$select=SchemaXml", webUrl,
                        listId, contentTypeId), webUrl, false, requestId);

                // we only need to call GetSharedFieldIds if we need to loadFieldDefaults (filter list of fields to only shared fields)
                if (loadFieldDefaults)
                {
                    // The shared-field ids from the schema are returned to the client. Defaults
                    // are then overlaid with the folder's own values, but only for fields the
                    // schema lists as shared.
                    var sharedFileIds = GetSharedFieldIds(contentType.SchemaXml, requestId);
                    metadataInfo.SharedFields = sharedFileIds.Values.ToArray();
                
                
                    //Only keep shared fields
                    AddSharedFieldsDefaultValues(
                        list.Fields.results.Where(f => sharedFileIds.ContainsKey(f.Id)),
                        folder.ListItemAllFields.FieldValuesAsText,
                        defaults);

                    metadataInfo.FieldDefaults = defaults.Values.ToArray();
                }

                // If the schema names a welcome-page view whose title is found, that title
                // replaces the default view. A view id with no matching view keeps the earlier
                // title.
                var welcomePageViewId = LiteServerUtils.GetDocSetWelcomePageViewId(contentType.SchemaXml);
                if (welcomePageViewId == Guid.Empty)
                {
                    return metadataInfo;
                }

                var welcomePageTitle = views.FirstOrDefault(v => v.Id == welcomePageViewId)?.Title;
                metadataInfo.DefaultView = string.IsNullOrWhiteSpace(welcomePageTitle) ? defaultViewTitle : welcomePageTitle;

                return metadataInfo;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(ex.ToString());

                return CreateInvalidFolderInfo();
            }
        }

        /// <summary>
        /// Results are cached per folder URL, lower-cased, for one minute, and only when defaults
        /// were requested and the folder exists. The key leaves out loadFieldDefaults, so a later
        /// call without defaults can be answered with an entry that has them.
        /// </summary>
        public FolderMetadataInfo GetFolderDetails(string webUrl, string folderUrl, Guid listId,
            bool loadFieldDefaults)
        {
            var cacheKey = LocalServiceCache.BuildCacheKey("Folder", folderUrl.ToLowerInvariant());
            if (LocalServiceCache.Default.TryGetValue(cacheKey, out FolderMetadataInfo info))
            {
                return info;
            }

            var retVal = GetFolderDetailsFromRequest(webUrl, folderUrl, listId, loadFieldDefaults);
            if (loadFieldDefaults && retVal.Exists)
            {
                LocalServiceCache.Default.Set(cacheKey, retVal, DateTimeOffset.UtcNow.AddMinutes(1));
            }

            return retVal;
        }

        /// <summary>
        /// Root folder details come straight from the list request. The default view is looked up
        /// with content type id "0x", shared fields are empty, and field defaults are always loaded
        /// from the root folder's defaults file.
        /// </summary>
        private static FolderMetadataInfo CreateRootFolderInfo(string webUrl, Rest.List list, Guid requestId)
        {
            var serverRelativeUrl = list.RootFolder.ServerRelativeUrl;
            var rootFolderUrl = $"{DMFUtilities.UrlUtility.GetServerUrlFromUrl(webUrl)}{serverRelativeUrl}";

            var fields = list.Fields?.results ?? new List<Rest.Field>();

            var metadataInfo = new FolderMetadataInfo
            {
                Name = list.RootFolder.Name,
                Url = serverRelativeUrl,
                DefaultView = GetContentTypeDefaultViewTitle("0x", list.Views.results),
                Exists = true,
                ContentTypeOrder = GetAllowedContentTypes(list.RootFolder.ContentTypeOrder.results, list.ContentTypes.results),
                SharedFields = new string[0],
                FieldDefaults = GetFolderLevelDefaults(webUrl, serverRelativeUrl, rootFolderUrl, fields,
                    requestId).Values.ToArray(),
                UniqueId = EnsureValidUniqueId(webUrl, serverRelativeUrl, list.RootFolder.UniqueId, requestId)
            };

            var permissions =
                GetValidBasePermissions(webUrl, serverRelativeUrl, true, list.EffectiveBasePermissions, requestId);
            SetFolderMetadataInfoPermissions(metadataInfo, permissions);

            return metadataInfo;
        }

        private static FolderMetadataInfo CreateInvalidFolderInfo()
        {
            // Folder result marking a failure: Exists is false, and the arrays are empty rather
            // than null, so callers can iterate them.
            return new FolderMetadataInfo()
            {
                Exists = false,
                ContentTypeOrder = new ContentTypeInfo[0],
                FieldDefaults = new FieldDefaultInfo[0],
            };
        }

        /// <summary>
        /// A non-empty id from the earlier response is trusted. Otherwise the folder is queried for
        /// UniqueId alone; an empty answer is logged and returned, and a failure returns
        /// Guid.Empty.
        /// </summary>
        private static Guid EnsureValidUniqueId(string webUrl, string folderServerRelativeUrl, Guid inFolderUniqueId, Guid requestId)
        {
            try
            {
                if (inFolderUniqueId != Guid.Empty)
                {
                    return inFolderUniqueId;
                }

                DMFUtilities.Trace.WriteInformation(
                    $"WebUrl:{webUrl} FolderServerRelativeUrl:{folderServerRelativeUrl} RequestId:{requestId}");

                var url = $"{SharePointRESTData.GetFolderByServerRelativeUrlEndpoint(webUrl, folderServerRelativeUrl)}&$select=UniqueId";
                var folderResult = RequestHelper.GetJsonRequestData<Rest.Folder>(url, webUrl, false, requestId);

                if (folderResult.UniqueId == Guid.Empty)
                {
                    DMFUtilities.Trace.WriteWarning($"UniqueId returned empty guid! RequestId:{requestId}");
                }

                return folderResult.UniqueId;
            }
            catch(Exception ex)
            {
                DMFUtilities.Trace.WriteWarning($"RequestId:{requestId} Exception:{ex}");

                return Guid.Empty;
            }
        }

        /// <summary>
        /// Permissions from the earlier response are used unless they convert to None. Then a
        /// second request fetches EffectiveBasePermissions from the list or folder endpoint, chosen
        /// by isListRoot. A failure gives None, which SetFolderMetadataInfoPermissions turns into
        /// all-false flags.
        /// </summary>
        private static SPBasePermissions GetValidBasePermissions(string webUrl, string folderServerRelativeUrl, bool isListRoot, EffectiveBasePermissions inPermissions, Guid requestId)
        {
            try
            {
                var permissions = EffectiveBasePermissionsToBasePermissions(inPermissions);

                if(permissions != SPBasePermissions.None)
                {
                    return permissions;
                }

                DMFUtilities.Trace.WriteInformation(
                    $"WebUrl:{webUrl} FolderServerRelativeUrl:{folderServerRelativeUrl} IsListRoot:{isListRoot} RequestId:{requestId}");

                string url; 

                if (!isListRoot)
                {
                    url = SharePointRESTData.GetFolderPropertyByServerRelativeUrlEndpoint(webUrl, folderServerRelativeUrl, "EffectiveBasePermissions") ?? "";
                }
                else
                {
                    url = SharePointRESTData.GetListPropertyByServerRelativeUrlEndpoint(webUrl, folderServerRelativeUrl, "EffectiveBasePermissions", string.Empty);
                }

                var basePermissions = RequestHelper.GetJsonRequestData<EffectiveBasePermissions>(url, webUrl, false, requestId);

                return EffectiveBasePermissionsToBasePermissions(basePermissions);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(
                    $"RequestId:{requestId} Exception:{ex}");

                return SPBasePermissions.None;
            }
        }

        private static void SetFolderMetadataInfoPermissions(FolderMetadataInfo folder, SPBasePermissions permissions)
        {
            // Each flag is true only when every bit of its permission value is present in the
            // combined mask.
            folder.Add = ((long)permissions & (long)SPBasePermissions.AddListItems) == (long)SPBasePermissions.AddListItems;
            folder.Edit = ((long)permissions & (long)SPBasePermissions.EditListItems) == (long)SPBasePermissions.EditListItems;
            folder.Delete = ((long)permissions & (long)SPBasePermissions.DeleteListItems) == (long)SPBasePermissions.DeleteListItems;
            folder.View = ((long)permissions & (long)SPBasePermissions.ViewListItems) == (long)SPBasePermissions.ViewListItems;
            folder.Open = ((long)permissions & (long)SPBasePermissions.Open) == (long)SPBasePermissions.Open;
        }

        private static SPBasePermissions EffectiveBasePermissionsToBasePermissions(EffectiveBasePermissions restPermissions)
        {
            try
            {
                // REST returns the 64-bit mask in two halves. High is shifted into the upper 32
                // bits and OR-ed with Low: High 0x1 and Low 0x2 give 0x100000002. A null object
                // gives 0, which is None.
                var low = (ulong)(restPermissions?.Low ?? 0);
                var high = (ulong)(restPermissions?.High ?? 0);
                var converted = (high << 32) | low;

                return (SPBasePermissions)converted;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(
                    $"Exception thrown converting SPBasePermissions Exception:{ex}");

                return SPBasePermissions.None;
            }
        }

        /// <summary>
        /// Writes the folder's own text value for each shared field, replacing any location default
        /// already in results for that field. Fields with no internal name, or with no value in
        /// fieldValues, are left out.
        /// </summary>
        private static void AddSharedFieldsDefaultValues(IEnumerable<Rest.Field> fields, IDictionary<string, string> fieldValues, IDictionary<string, FieldDefaultInfo> results)
        {
            foreach (var field in fields)
            {
                if (string.IsNullOrWhiteSpace(field.InternalName) ||
                    !fieldValues.ContainsKey(field.InternalName))
                {
                    continue;
                }
                var defaultInfo = new FieldDefaultInfo
                {
                    DefaultValue = fieldValues[field.InternalName],
                    DisplayName = field.Title,
                    InternalName = field.InternalName
                };

                if (!results.ContainsKey(field.InternalName))
                {
                    results.Add(field.InternalName, defaultInfo);
                }
                else
                {
                    results[field.InternalName] = defaultInfo;
                }

            }
        }

        /// <summary>
        /// Reads the list's location-based defaults file and converts it to defaults for one
        /// folder. The parsed file is cached by list URL, upper-cased, for 30 minutes, so the file
        /// is fetched once for all folders of that list. A list with no fields returns no defaults
        /// before the cache is touched.
        /// </summary>
        private static IDictionary<string, FieldDefaultInfo> GetFolderLevelDefaults(string webUrl, string folderServerRelativeUrl, string listUrl, IList<Rest.Field> fields, Guid requestId)
        {
            var cacheKey = LocalServiceCache.BuildCacheKey("FolderLevelDefaults", listUrl.ToUpperInvariant());
            // Adding a 30 minute cache in case someone deletes the client config file. This time is not too long to prevent real time updates
            var defaultsCacheTime = DateTimeOffset.Now + TimeSpan.FromMinutes(30);

            try
            {
                if (!fields.Any())
                {
                    return new Dictionary<string, FieldDefaultInfo>();
                }

                DMFUtilities.Trace.WriteInformation($"WebUrl:{webUrl} FolderServerRelativeUrl:{folderServerRelativeUrl} ListUrl:{listUrl} RequestId:{requestId}");


                FolderLevelDefaults defaults;

                if (LocalServiceCache.Default.TryGetValue(cacheKey, out defaults))
                {
                    return ConvertToFieldDefaultInfoCollection(defaults,
                        fields,
                        folderServerRelativeUrl);
                }

                // The defaults live in Forms/client_LocationBasedDefaults.html under the list.
                // Asking for its $value property returns the file's content, which is parsed as
                // XML into FolderLevelDefaults.
                var url = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(listUrl + "/Forms/client_LocationBasedDefaults.html");

                url = SharePointRESTData.GetFilePropertyByServerRelativeUrl(webUrl, url, "$value");
                defaults = (RequestHelper.GetXmlRequestData<FolderLevelDefaults>(url, webUrl, false, requestId) ??
                            new FolderLevelDefaults());

                LocalServiceCache.Default.Set(cacheKey, defaults, defaultsCacheTime);

                return ConvertToFieldDefaultInfoCollection(defaults,
                    fields,
                    folderServerRelativeUrl);
            }
            catch (Exception ex)
            {
                var webEx = ex as WebException;

                if (webEx != null)
                {
                    var httpResponse = webEx.Response as HttpWebResponse;

                    // A 404 means the list has no defaults file. An empty FolderLevelDefaults is
                    // cached for 30 minutes so the request is not repeated. Other errors are not
                    // cached and will be retried on the next call.
                    if (httpResponse != null && httpResponse.StatusCode == HttpStatusCode.NotFound)
                    {
                        DMFUtilities.Trace.WriteInformation($"RequestId:{requestId} Error:{ex}");
                        LocalServiceCache.Default.Set(cacheKey, new FolderLevelDefaults(), defaultsCacheTime);

                        return new Dictionary<string, FieldDefaultInfo>();
                    }
                }

                DMFUtilities.Trace.WriteWarning($"RequestId:{requestId} Error:{ex}");

                return new Dictionary<string, FieldDefaultInfo>();
            }
        }

        private static IDictionary<string, FieldDefaultInfo> ConvertToFieldDefaultInfoCollection(
            FolderLevelDefaults folderLevelDefaults, IList<Rest.Field> fields, string folderServerRelativeUrl)
        {
            // A missing file object or scoped list gives no defaults; otherwise matching scopes
            // are applied in order.
            var defaults = folderLevelDefaults?.ScopedFolderLevelDefaults;

            if (defaults == null)
            {
                return new Dictionary<string, FieldDefaultInfo>();
            }

            var scopedValues = GetScopedAndOrderedFolderLevelDefaultValues(defaults, folderServerRelativeUrl);

            return ConvertToFieldDefaultInfoCollection(scopedValues, fields);
        }

        /// <summary>
        /// Scopes are applied in the order given, and a later value for the same field overwrites
        /// an earlier one. Values for fields the list does not have, or with a blank field name,
        /// are ignored.
        /// </summary>
        private static IDictionary<string, FieldDefaultInfo> ConvertToFieldDefaultInfoCollection(
            IEnumerable<ScopedDefaultValues> scopedDefaultValues,
            IList<Rest.Field> fields)
        {
            var results = new Dictionary<string, FieldDefaultInfo>();

            foreach (var scope in scopedDefaultValues)
            {
                foreach (var defaultValue in scope.DefaultValues)
                {
                    var fieldName = defaultValue.FieldInternalName;

                    if (string.IsNullOrWhiteSpace(fieldName))
                    {
                        continue;
                    }

                    var value = defaultValue.Value;
                    var field = fields.FirstOrDefault(f => f.InternalName == fieldName);

                    if (field != null)
                    {
                        var defaultInfo = new FieldDefaultInfo
                        {
                            DisplayName = field.Title,
                            InternalName = field.InternalName,
                            DefaultValue = value
                        };

                        if (!results.ContainsKey(fieldName))
                        {
                            results.Add(fieldName, defaultInfo);
                        }
                        else
                        {
                            results[fieldName] = defaultInfo;
                        }
                    }
                }
            }

            return results;
        }

        /// <summary>
        /// Keeps the scopes that apply to the folder, keyed by decoded URL. A scope applies when
        /// the folder URL starts with it, ignoring case. Sorting by key puts a shorter prefix
        /// before a longer one. For folder "/sites/a/Docs/A/B", scopes "/sites/a/Docs" and
        /// "/sites/a/Docs/A" both apply, and the deeper one comes last, so its values win. The test
        /// is a plain string prefix, so "/sites/a/Docs/A" also applies to "/sites/a/Docs/AB".
        /// </summary>
        private static IEnumerable<ScopedDefaultValues> GetScopedAndOrderedFolderLevelDefaultValues(
            IList<ScopedDefaultValues> scopedFolderLevelDefaults, string folderServerRelativeUrl)
        {
            if (scopedFolderLevelDefaults == null || !scopedFolderLevelDefaults.Any())
            {
                return new List<ScopedDefaultValues>();
            }

            var dict = new Dictionary<string, ScopedDefaultValues>(StringComparer.OrdinalIgnoreCase);

            foreach (var d in scopedFolderLevelDefaults)
            {
                var scope = DMFUtilities.UrlUtility.Decode(d.EncodedServerRelativeUrl);

                if (string.IsNullOrWhiteSpace(scope)) continue;
                if (!folderServerRelativeUrl.StartsWith(scope, StringComparison.OrdinalIgnoreCase)) continue;
                if (!d.DefaultValues.Any()) continue;

                // Two entries that decode to the same scope, ignoring case, make Add throw.
                // GetFolderLevelDefaults' catch then returns no defaults.
                dict.Add(scope, d);
            }

            var results = dict.OrderBy(kvp => kvp.Key).Select(kvp => kvp.Value).ToList();

            return results;
        }

        /// <summary>
        /// Pulls the GUIDs from SharedField elements of the form &lt;SharedField id="GUID" /&gt; in
        /// the content type schema. Each id is returned once, keyed by Guid. A blank schema or an
        /// error gives an empty map.
        /// </summary>
        private static IDictionary<Guid, string> GetSharedFieldIds(string contentTypeSchemaXml, Guid requestId)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(contentTypeSchemaXml))
                {
                    return new Dictionary<Guid, string>();
                }

                var regex = new Regex("(<SharedField\\s+id=\")([0-9a-fA-F]{8}[-]?(?:[0-9a-fA-F]{4}[-]?){3}[0-9a-fA-F]{12})(\"\\s+?\\/>)",
                    RegexOptions.None, TimeSpan.FromSeconds(30));
                var matches = regex.Matches(contentTypeSchemaXml);

                var results = new Dictionary<Guid, string>();
                foreach (var match in matches)
                {
                    var m = match as Match;

                    if (m == null || !m.Success)
                    {
                        continue;
                    }

                    var groups = m.Groups;

                    // Index 2 --> GUID match
                    if (groups.Count != 4 || !Guid.TryParse(groups[2].Value, out var val) || results.ContainsKey(val))
                    {
                        continue;
                    }

                    results.Add(val, val.ToString());
                }

                return results;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(
                    $"RequestId:{requestId} ContentTypeSchemaXml:{contentTypeSchemaXml} Error:{ex}");

                return new Dictionary<Guid, string>();
            }
        }

        /// <summary>
        /// Chooses a view title in three steps: the default view for this content type, then the
        /// list's default view, then the first view. With no views at all the result is an empty
        /// string.
        /// </summary>
        private static string GetContentTypeDefaultViewTitle(string contentTypeId, IList<Rest.View> views)
        {
            // Try CT-specific default view
            var contentDefaultView =
                views.FirstOrDefault(v =>
                    v.DefaultViewForContentType && v.ContentTypeId.StringValue == contentTypeId);

            if (contentDefaultView != null)
            {
                return contentDefaultView.Title;
            }

            // Try List/Folder default view
            var folderDefaultView = views.FirstOrDefault(v => v.DefaultView);

            if (folderDefaultView != null)
            {
                return folderDefaultView.Title;
            }

            // Otherwise, return First View
            return views.FirstOrDefault()?.Title ?? string.Empty;
        }

        /// <summary>
        /// Builds the content types a folder allows, in folder order, as id/name pairs without
        /// duplicates. The list's first content type goes first if the folder order mentions it.
        /// Unknown or empty ids are skipped. The list's "Folder" type is appended if the order had
        /// none. For example, order [Doc, Memo] with list types [Doc, Memo, Folder] gives Doc,
        /// Memo, Folder; a list with no content types gives an empty array.
        /// </summary>
        private static ContentTypeInfo[] GetAllowedContentTypes(IList<ContentTypeOrderValue> contentTypeOrder,
            IList<Rest.ContentType> listContentTypes)
        {
            var contentTypesDict = new Dictionary<string, ContentTypeInfo>();

            var firstListContentType = listContentTypes.FirstOrDefault();

            if (firstListContentType == null)
            {
                return new ContentTypeInfo[] { }; 
            }

            var foundFolder = false;
            
            // First process the undeclared first (inherited/List-level) content type
            // if List-level content type also exists in the array
            if (contentTypeOrder.Any(ct => ct.StringValue == firstListContentType.StringId))
            {
                foundFolder = firstListContentType.Name == "Folder";

                contentTypesDict.Add(
                    firstListContentType.StringId, 
                    new ContentTypeInfo
                    {
                        Id = firstListContentType.StringId,
                        Name = firstListContentType.Name
                    });
            }

            // Process the declared in-order content type collection
            foreach (var id in contentTypeOrder.Select(ct => ct?.StringValue ?? String.Empty))
            {
                // If somehow content type Id is empty, skip over it
                if (string.IsNullOrEmpty(id))
                {
                    continue;
                }

                if (contentTypesDict.ContainsKey(id))
                {
                    continue;
                }

                var contentType = listContentTypes.FirstOrDefault(c => c.StringId == id);

                if (contentType == null)
                {
                    continue;
                }

                var contentTypeInfo =
                new ContentTypeInfo
                {
                    Id = contentType.StringId,
                    Name = contentType.Name
                };

                foundFolder = foundFolder || contentType.Name == "Folder";

                contentTypesDict.Add(id, contentTypeInfo);
            }

            // If after processing all declared content types no Folder has been found in content type order, we need to
            // add the Folder content type to the found collection of types, regardless of it not being declared folderOrder.
            // This is because the Shared OpenDialog (not VS Open dialog) will allow you to create a new sub folder in a folder.
            // The list of content types used to created the folder is the lists Folder content type. If the Folder type
            // StringId is not in the returned collection the coded won't let you Create the new folder.
            // However, the Word doc lib and others allow you to create the new folder with a content type that is not 
            // declared in the list folderOrder collection
            if (foundFolder)
            {
                return contentTypesDict.Values.ToArray();
            }
            
            var folderContentType = listContentTypes.FirstOrDefault(ct => ct.Name == "Folder");

            if (folderContentType != null && 
                !string.IsNullOrWhiteSpace(folderContentType.StringId) &&
                !contentTypesDict.ContainsKey(folderContentType.StringId))
            {
                contentTypesDict.Add(folderContentType.StringId, new ContentTypeInfo()
                {
                    Id = folderContentType.StringId,
                    Name = folderContentType.Name
                });
            }

            return contentTypesDict.Values.ToArray();
        }

        #endregion


        public int getUserRating(string pathToFile, string weburl)
        {
            // On lite servers the rating is read for the file, with the web URL derived if none
            // was given. A blank rating counts as 0; a non-integer rating makes int.Parse throw to
            // the caller.
            if (ServiceUtils.IsLiteServer(pathToFile))
            {
                if (string.IsNullOrWhiteSpace(weburl))
                {
                    weburl = GetWebUrlFromUrl(pathToFile);
                }

                var rating = LiteServerUtils.GetRatingOfUserOnUrl(pathToFile, weburl);

                if (string.IsNullOrWhiteSpace(rating))
                {
                    return 0;
                }

                return int.Parse(rating);
            }
            return dmfService(pathToFile).getUserRating(pathToFile);
        }

        public DataTable GetAuditInfoForSPFile(string itemUrl)
        {
            // Audit data has no lite branch and always comes from the wrapper chosen by the item
            // URL.
            return dmfService(itemUrl).GetAuditInfoForSPFile(itemUrl);
        }

        // Called when loading BDC field
        public List<BusinessDataEntityField> GetBusinessDataEntityInstance(string webUrl, string systemInstance, string entityName, string entityIdentity)
        {
            // The wrapper's entity fields are copied into a new List to match the contract's
            // return type.
            return new List<BusinessDataEntityField>(dmfService(webUrl).GetBusinessDataEntityInstance(systemInstance, entityName, entityIdentity));
        }

        public XmlElement SetItemProperties(string url, string ListName, XmlElement xmlPropertyUpdates, string webID, string itemID)
        {
            // Item properties, version data, document-id lookup and alternate URLs have no lite
            // branch; each is answered by the wrapper chosen from the URL given.
            return (XmlElement)dmfService(url).SetItemProperties(ListName, xmlPropertyUpdates, webID, itemID);
        }

        public XmlElement GetVersionData(string fileurl)
        {
            return dmfService(fileurl).GetVersionData(fileurl);
        }

        public string GetUrlFromDocId(string weburl, string documentid)
        {
            return dmfService(weburl).GetUrlFromDocId(documentid);
        }
        
        public string GetAlternateURLList(string siteURL)
        {
            return dmfService(siteURL).GetAlternateURLList(siteURL);
        }

        public string GetWebUrlFromUrl(string url)
        {
            // Every "derived web URL" in this class comes from this one call. Lite-server tests,
            // CSOM contexts and cache lookups therefore all depend on how LiteServerUtils maps a
            // file, folder or list URL to its web.
            return LiteServerUtils.GetWebUrlFromUrl(url);
        }
    }
}
