/*
 * Wraps many remote service operations as ordinary methods. Each method forwards its arguments
 * through one of three channel helpers on ServiceClient: LocalServiceProxy and WebService for
 * blocking calls, and LocalServiceAsync for awaited ones. Almost every method declares a local
 * result with a default, hands the helper a lambda that calls the matching contract operation and
 * stores its return value in that local, then returns the local. The instance keeps only Path and
 * Server from construction. Path is sent as the leading argument of the operations that take a
 * service path; the other calls pass only the caller's own arguments.
 */
using System;
using System.ServiceModel.Channels;
using System.Xml;
using System.Data;
using System.Collections.Generic;

using RallaVik.SharePoint.WebServices.DMF.DMF;

using ServerInterface = RallaVik.DMF.ServiceTypes.ServiceContracts;

namespace RallaVik.DMF.ServiceProxy
{
    /// <summary>
    /// The constructor only stores two values. Every call reaches its channel through the
    /// static-style ServiceClient members rather than through a field of this object, so Path is
    /// the only per-instance value that can change what a call sends.
    /// </summary>
    public class DMFServiceClient
    {
        /// <summary>
        /// Service path fixed at construction. It is sent as the first argument by the path-taking
        /// operations, such as SetFileProperties, GetListItem, GetServerConfig, Version,
        /// ValidateItems and the hold and exemption calls.
        /// </summary>
        public string Path { get; }
        /// <summary>
        /// Server descriptor supplied at construction and exposed read-only.
        /// </summary>
        public ServiceTypes.Server Server { get; }

        /// <summary>
        /// Both values are stored exactly as given, with no null or format checks, so a null or
        /// empty servicePath reaches the service unchanged on every call that forwards Path.
        /// </summary>
        public DMFServiceClient( string servicePath, ServiceTypes.Server server )
        {
            this.Path = servicePath;
            this.Server = server;
        }

        /// <summary>
        /// This is the pattern most methods below share. The lambda writes the proxy's return value
        /// into the captured local, and that local is returned once RunOnChannel comes back. If the
        /// lambda never runs or never assigns, the caller receives the initial null.
        /// </summary>
        public XmlNode AdvancedGetBDCFinders(string url, string sLOBInstanceName, string sEntity)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(proxy => xmlReturn = proxy.AdvancedGetBDCFinders(url, sLOBInstanceName, sEntity));

            return xmlReturn;
        }

        /// <summary>
        /// Returns the DataSet from the service as given, with no inspection of its tables. It
        /// stays null unless the proxy call assigns it.
        /// </summary>
        public DataSet AdvancedQueryBDC(string url, string sLOBInstanceName, string sEntity, string sQueryString, string sFieldName, string sFinderName)
        {
            DataSet xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(proxy => xmlReturn = proxy.AdvancedQueryBDC(url, sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName));

            return xmlReturn;
        }
        /// <summary>
        /// The result starts from string.Empty rather than null, so an unassigned result reaches
        /// the caller as an empty string instead of a null reference.
        /// </summary>
        public string GetAlternateURLList(string siteURL)
        {
            string xmlReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(proxy => xmlReturn = proxy.GetAlternateURLList(siteURL));

            return xmlReturn;
        }

        /// <summary>
        /// The public name differs from the contract: it forwards to proxy.searchSP2, passing the
        /// query text and both flags through unchanged.
        /// </summary>
        public XmlNode searchSharePoint2(string siteURL, string sql, bool trimDuplicates, bool enableStemming)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(proxy => xmlReturn = proxy.searchSP2(siteURL, sql, trimDuplicates, enableStemming));

            return xmlReturn;
        }

        /// <summary>
        /// The contract operation takes an XmlElement, so the property updates are normalised
        /// inside the lambda before the call. The file bytes, names and Compression flag are
        /// forwarded untouched.
        /// </summary>
        public XmlNode UploadFile(System.Byte[] FileData, System.String ListName, XmlNode xmlPropertyUpdates, System.String FolderURL, System.String sFileURL, System.Boolean Compression)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(proxy =>
            {
                // A whole XmlDocument is unwrapped to its DocumentElement. Any other node is cast
                // directly: a null xmlPropertyUpdates fails the is-test and casts to null, while a
                // node of another kind, such as an XmlText, makes the cast throw
                // InvalidCastException inside the lambda.
                if (xmlPropertyUpdates is XmlDocument xdoc)
                    xmlReturn = proxy.UploadFile(FileData, ListName, xdoc.DocumentElement, FolderURL, sFileURL, Compression);
                else
                    xmlReturn = proxy.UploadFile(FileData, ListName, (XmlElement)xmlPropertyUpdates, FolderURL, sFileURL, Compression);
            });
            return xmlReturn;
        }

        /// <summary>
        /// This is the async form of the same pattern. The lambda awaits the proxy call and stores
        /// its string, and xmlReturn is read only after the RunOnChannelAsync task completes. It
        /// holds the reply only if that helper awaits the delegate's task; otherwise the caller
        /// sees the initial empty string.
        /// </summary>
        public async System.Threading.Tasks.Task<string> GetWebUrlFromUrl(string path)
        {
            string xmlReturn = string.Empty;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => xmlReturn = await proxy.GetWebUrlFromUrl(path));

            return xmlReturn;
        }

        /// <summary>
        /// Returns no value: completion is carried by the awaited task, and callbackid is forwarded
        /// unchanged alongside the two paths.
        /// </summary>
        public async System.Threading.Tasks.Task DownloadFile(string filepath, string localpath, Guid callbackid)
        {
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => await proxy.DownloadFile(filepath, localpath, callbackid));
        }
        /// <summary>
        /// Works like DownloadFile but also forwards webUrl and versionLabel. Nothing is kept
        /// locally.
        /// </summary>
        public async System.Threading.Tasks.Task DownloadFileVersion(string webUrl, string fileUrl,
                            string localSavePath, string versionLabel, Guid callbackId)
        {
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => await proxy.DownloadFileVersion(webUrl, fileUrl, localSavePath, versionLabel, callbackId));
        }

        /// <summary>
        /// Uses the same XmlDocument-to-DocumentElement unwrapping and cast rules as UploadFile,
        /// and in addition prepends Path to the contract call, with checkIn forwarded last.
        /// </summary>
        public XmlNode SetFileProperties(System.String ListName, XmlNode xmlPropertyUpdates, System.String webID, System.String itemID, System.Boolean checkIn)
        {
            XmlNode xmlReturn = null;

            ServiceClient.LocalServiceProxy.RunOnChannel(server =>
            {
                if (xmlPropertyUpdates is XmlDocument xdoc)
                    xmlReturn = server.SetFileProperties(Path, ListName, xdoc.DocumentElement, webID, itemID, checkIn);
                else
                    xmlReturn = server.SetFileProperties(Path, ListName, (XmlElement)xmlPropertyUpdates, webID, itemID, checkIn);
            });
            return xmlReturn;
        }

        /// <summary>
        /// Forwards only filepath. The statement-bodied lambda behaves exactly like the
        /// expression-bodied form used elsewhere.
        /// </summary>
        public string SetEDLSForFile(string filepath)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server =>
            {
                strReturn = server.SetEDLSForFile(filepath);
            });
            return strReturn;
        }

        /// <summary>
        /// The sFileNames dictionary is handed to the contract call as the same reference the
        /// caller passed. This method neither copies nor reads it.
        /// </summary>
        public XmlNode GetListItemsFromPath(string webUrl, Dictionary<string, string> sFileNames, string listId)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetListItemsFromPath(webUrl, sFileNames, listId));

            return xmlReturn;
        }

        /// <summary>
        /// Takes a Guid, but the contract expects text, so listid is formatted with
        /// Guid.ToString(). That gives the default hyphenated 36-character form
        /// xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx.
        /// </summary>
        public Dictionary<string, string> GetLiteListItemValuesFromPath(string webUrl, string sFileName, Guid listid)
        {
            Dictionary<string, string> dicReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => dicReturn = server.GetLiteListItemValuesFromPath(webUrl, sFileName, listid.ToString()));

            return dicReturn;
        }

        /// <summary>
        /// In this plural counterpart, listId is already a string and goes through untouched. The
        /// caller's dictionary of file names is forwarded as is.
        /// </summary>
        public List<Dictionary<string, string>> GetLiteListItemsValuesFromPath(string webUrl, Dictionary<string, string> sFileNames, string listId)
        {
            List<Dictionary<string, string>> xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetLiteListItemsValuesFromPath(webUrl, sFileNames, listId));

            return xmlReturn;
        }

        /// <summary>
        /// Prepends this.Path to the web, library and unique-id arguments. The result is whatever
        /// node the contract returns, or null if unassigned.
        /// </summary>
        public XmlNode GetListItem(string sWebID, string sDocumentLibraryName, string sUniqueID)
        {
            XmlNode xmlReturn = null;

            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetListItem(this.Path, sWebID, sDocumentLibraryName, sUniqueID));
            return xmlReturn;
        }

        /// <summary>
        /// Differs from GetListItem by also sending listId and by sending sID where GetListItem
        /// sends sUniqueID.
        /// </summary>
        public XmlNode GetListItemByID(string sWebID, string listId, string sDocumentLibraryName, string sID)
        {
            XmlNode xmlReturn = null;

            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetListItemByID(this.Path, sWebID, listId, sDocumentLibraryName, sID));
            return xmlReturn;
        }

        /// <summary>
        /// A Path-first call: UserName is the only other argument and is passed unchanged.
        /// </summary>
        public string GetEmailFromExchange(string UserName)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.GetEmailFromExchange(this.Path, UserName));

            return strReturn;
        }


        /// <summary>
        /// The count comes back as a string and is not parsed here. An unassigned result is the
        /// empty string, which int.Parse would reject, so a caller converting the value must handle
        /// that case.
        /// </summary>
        public string GetSiteCollectionsCount(string ServerURL)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.GetSiteCollectionsCount(ServerURL));
            return strReturn;
        }

        /// <summary>
        /// Takes no arguments of its own; Path is the only input sent with the request.
        /// </summary>
        public string GetCustomSearchPage()
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.GetCustomSearchPage(this.Path));
            return strReturn;
        }

        /// <summary>
        /// Like GetCustomSearchPage, the request carries only Path.
        /// </summary>
        public XmlNode GetServerConfig()
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetServerConfig(this.Path));

            return xmlReturn;
        }
        /// <summary>
        /// groupId and principalType are plain ints passed as given. No range checks are made here,
        /// so zero or negative values reach the service.
        /// </summary>
        public XmlNode FindUsersByGroupId(string webUrl, int groupId, string filter, int principalType)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.FindUsersByGroupId(webUrl, groupId, filter, principalType));

            return xmlReturn;
        }

        /// <summary>
        /// Forwards the web url and filter text unchanged and returns the resulting node, or null.
        /// </summary>
        public XmlNode FindUsersAndGroups(string webUrl, string filter)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.FindUsersAndGroups(webUrl, filter));

            return xmlReturn;
        }

        /// <summary>
        /// A Path-first call with productCode as the only extra argument.
        /// </summary>
        public XmlNode GetFarmLicence(string productCode)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetFarmLicence(this.Path, productCode));

            return xmlReturn;
        }

        /// <summary>
        /// All four identifiers are strings forwarded in the order Site, ListUrl, listid, itemId.
        /// No Path is sent.
        /// </summary>
        public XmlNode GetContentTypesByUrl(string Site, string ListUrl, string listid, string itemId)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetContentTypesByUrl(Site, ListUrl, listid, itemId));

            return xmlReturn;
        }


        /// <summary>
        /// Returns the raw bytes from the service, or null if the lambda never assigns, so callers
        /// must check for null before reading Length.
        /// </summary>
        public byte[] GetFileFromFilePath(string webUrl, string filepath)
        {
            byte[] xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetFileFromFilePath(webUrl, filepath));
            return xmlReturn;
        }

        /// <summary>
        /// Forwards the single url and returns the node unchanged.
        /// </summary>
        public XmlNode GetListNameFromURL(string Url)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetListNameFromURL(Url));
            return xmlReturn;
        }

        /// <summary>
        /// Forwards only the file name; the reply string is returned unparsed.
        /// </summary>
        public string GetDocumentInfoFromFileName(string FileName)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.GetDocumentInfoFromFileName(FileName));
            return strReturn;
        }

        /// <summary>
        /// Sends the site, folder and leaf as separate strings and returns the reply as text.
        /// </summary>
        public string GetDocumentInfo(string Site, string FolderName, string Leaf)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.GetDocumentInfo(Site, FolderName, Leaf));
            return strReturn;
        }

        /// <summary>
        /// The public name is shorter than the contract operation it calls, CheckOutWithWebUrl. The
        /// three strings go through in the same order.
        /// </summary>
        public string CheckOut(string URL, string uniqueId, string weburl)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.CheckOutWithWebUrl(URL, uniqueId, weburl));
            return strReturn;
        }

        /// <summary>
        /// Forwards the url and document id; the resolved url string is returned, or the empty
        /// string if unassigned.
        /// </summary>
        public string GetUrlFromDocId(string URL, string documentid)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.GetUrlFromDocId(URL, documentid));

            return strReturn;
        }
        /// <summary>
        /// This check-in takes no type. CheckInWithTypeAndWebUrl below inserts an int checkInType
        /// between Comment and weburl.
        /// </summary>
        public string CheckInWithWebUrl(string URL, string uniqueId, string Comment, string weburl)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.CheckInWithWebUrl(URL, uniqueId, Comment, weburl));

            return strReturn;
        }

        /// <summary>
        /// checkInType is forwarded as a raw int, with no validation or enum mapping here.
        /// </summary>
        public string CheckInWithTypeAndWebUrl(string URL, string uniqueId, string Comment, int checkInType, string weburl)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.CheckInWithTypeAndWebUrl(URL, uniqueId, Comment, checkInType, weburl));

            return strReturn;
        }
        /// <summary>
        /// Forwards Site alone and returns the template node, or null.
        /// </summary>
        public XmlNode GetValidDocLibTemplates(string Site)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetValidDocLibTemplates(Site));

            return xmlReturn;
        }

        /// <summary>
        /// Forwards five values, including the AddToQuickLaunch flag. The string reply is returned
        /// unparsed.
        /// </summary>
        public string DMFCustomAddDocLibWithQuickLaunch(string Site, string DocLibName, string DocLibDescr, string CustomTemplateTemplate, bool AddToQuickLaunch)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.DMFCustomAddDocLibWithQuickLaunch(Site, DocLibName, DocLibDescr, CustomTemplateTemplate, AddToQuickLaunch));

            return strReturn;
        }

        /// <summary>
        /// Ten arguments go through in declaration order. PropertyXml travels as a string here,
        /// whereas UploadFile and SetFileProperties send an XmlElement.
        /// </summary>
        public string Copy(string SourceWeb, string SourceDocLib, string SourceFullFilePath, string SourceFileUniqueId, string DestinationWeb, string DestinationDocLib, string DestinationLibTitle, string DestinationFile, bool OverWrite, string PropertyXml)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.Copy(SourceWeb, SourceDocLib, SourceFullFilePath, SourceFileUniqueId, DestinationWeb, DestinationDocLib, DestinationLibTitle, DestinationFile, OverWrite, PropertyXml));
            return strReturn;
        }

        /// <summary>
        /// Takes the import payload as a byte array. OverWrite and lite are forwarded as given, and
        /// the reply is returned as text.
        /// </summary>
        public string ImportWithVersions(Byte[] importFile, string DestinationWeb, string DestinationFolderURL, string DestinationFile, bool OverWrite, bool lite)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.ImportWithVersions(importFile, DestinationWeb, DestinationFolderURL, DestinationFile, OverWrite, lite));
            return strReturn;
        }

        /// <summary>
        /// Returns the exported bytes, or null if the lambda never assigns. The lite flag is
        /// forwarded as in ImportWithVersions.
        /// </summary>
        public Byte[] ExportWithVersions(string SourceWeb, string SourceFile, bool lite)
        {
            Byte[] abReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => abReturn = server.ExportWithVersions(SourceWeb, SourceFile, lite));
            return abReturn;
        }


        /// <summary>
        /// A Path-first call with no other argument. The reply is returned as a string.
        /// </summary>
        public string Version()
        {
            string bReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => bReturn = server.Version(this.Path));
            return bReturn;
        }

        /// <summary>
        /// Starts at -1, so -1 is what the caller sees if the lambda does not assign. Any other
        /// value is the int the service returned.
        /// </summary>
        public int EnsureUser(string WebUrl, string UserName)
        {
            int iReturn = -1;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => iReturn = server.EnsureUser(WebUrl, UserName));
            return iReturn;
        }

        /// <summary>
        /// A batch form: the users element is sent with Path, and an XmlElement comes back, or
        /// null.
        /// </summary>
        public XmlElement EnsureUsers(XmlElement users)
        {
            XmlElement xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.EnsureUsers(this.Path, users));
            return xmlReturn;
        }

        /// <summary>
        /// Uses the same -1 default as EnsureUser when the result is not assigned.
        /// </summary>
        public int GetUserGroupId(string url, string groupName)
        {
            int iReturn = -1;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => iReturn = server.GetUserGroupId(url, groupName));
            return iReturn;
        }

        /// <summary>
        /// Page is forwarded as given, with no check that it lies within the document's page range.
        /// </summary>
        public Byte[] GetDocumentPreviewPaged(string Site, string FolderName, string Leaf, int Page)
        {
            Byte[] abReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => abReturn = server.GetDocumentPreviewPaged(Site, FolderName, Leaf, Page));
            return abReturn;
        }

        /// <summary>
        /// Forwards site, folder and leaf and returns the preview bytes, or null.
        /// </summary>
        public Byte[] GetPDFPreview(string Site, string FolderName, string Leaf)
        {
            Byte[] abReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => abReturn = server.GetPDFPreview(Site, FolderName, Leaf));
            return abReturn;
        }

        /// <summary>
        /// Returns the bytes from the service for the given file url, or null if unassigned.
        /// </summary>
        public Byte[] GetEmailPreviewBytes(string webUrl, string fileUrl)
        {
            Byte[] abReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => abReturn = server.GetEmailPreviewBytes(webUrl, fileUrl));
            return abReturn;
        }

        /// <summary>
        /// C# forbids using an out parameter inside a lambda, so the page count is captured in
        /// pagesTemp and copied to pages after the channel call. If the lambda does not run, pages
        /// comes back as 0 and the bytes as null.
        /// </summary>
        public byte[] GetLiteDocumentPreviewXpsPaged(string siteUrl, string folderWebRelativeUrl, string fileName, out int pages)
        {
            byte[] abReturn = null;
            int pagesTemp = 0;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => abReturn = server.GetLiteDocumentPreviewXpsPaged(siteUrl, folderWebRelativeUrl, fileName, out pagesTemp));
            // This copy also satisfies the rule that an out parameter must be assigned before the
            // method returns.
            pages = pagesTemp;
            return abReturn;
        }

        /// <summary>
        /// Uses the same out-parameter workaround as the lite form, but also sends currentPage
        /// before the out argument.
        /// </summary>
        public byte[] GetNonLiteDocumentPreviewXpsPaged(string siteUrl, string folderWebRelativeUrl, string fileName, int currentPage, out int pages)
        {
            byte[] abReturn = null;
            int pagesTemp = 0;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => abReturn = server.GetNonLiteDocumentPreviewXpsPaged(siteUrl, folderWebRelativeUrl, fileName, currentPage, out pagesTemp));
            pages = pagesTemp;
            return abReturn;
        }

        /// <summary>
        /// Uses the same pagesTemp capture and copy as the two methods above, with currentPage
        /// forwarded unchanged.
        /// </summary>
        public byte[] GetDocumentPreviewXPSPaged(string siteUrl, string folderWebRelativeUrl, string fileName, int currentPage, out int pages)
        {
            byte[] abReturn = null;
            int pagesTemp = 0;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => abReturn = server.GetDocumentPreviewXPSPaged(siteUrl, folderWebRelativeUrl, fileName, currentPage, out pagesTemp));
            pages = pagesTemp;
            return abReturn;
        }

        /// <summary>
        /// index is passed as given. The attachment bytes, or null, come back.
        /// </summary>
        public byte[] GetEmailAttachment(string webUrl, string fileUrl, int index)
        {
            byte[] abReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => abReturn = server.GetEmailAttachment(webUrl, fileUrl, index));
            return abReturn;
        }

        /// <summary>
        /// A Path-only call that returns the favourites node, or null.
        /// </summary>
        public XmlNode GetFavourites()
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetFavourites(this.Path));

            return xmlReturn;
        }

        /// <summary>
        /// Forwards an arbitrary url; GetWebDetails below forwards a web url. Both return the node
        /// unchanged.
        /// </summary>
        public XmlNode GetWebDetailsFromUrl(string url)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetWebDetailsFromUrl(url));

            return xmlReturn;
        }

        /// <summary>
        /// Forwards webUrl alone; the node is returned as the service gave it.
        /// </summary>
        public XmlNode GetWebDetails(string webUrl)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetWebDetails(webUrl));

            return xmlReturn;
        }

        /// <summary>
        /// Defaults to false, so an unassigned result looks the same to the caller as a false reply
        /// from the service.
        /// </summary>
        public bool DeleteFileOrFolder(string webUrl, string url, bool isFolder)
        {
            bool bReturn = false;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => bReturn = server.DeleteFileOrFolder(webUrl, url, isFolder));
            return bReturn;
        }

        /// <summary>
        /// Uses the same false default as DeleteFileOrFolder, here for a single file url.
        /// </summary>
        public bool DeleteFile(string webUrl, string fileUrl)
        {
            bool bReturn = false;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => bReturn = server.DeleteFile(webUrl, fileUrl));
            return bReturn;
        }

        /// <summary>
        /// Uses the same false default, here for a folder url.
        /// </summary>
        public bool DeleteFolder(string webUrl, string folderUrl)
        {
            bool bReturn = false;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => bReturn = server.DeleteFolder(webUrl, folderUrl));
            return bReturn;
        }

        /// <summary>
        /// A batch delete: the files element is sent with Path, and the returned element, or null,
        /// is passed back.
        /// </summary>
        public XmlElement DeleteFilesAndFolders(XmlElement files)
        {
            XmlElement xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.DeleteFilesAndFolders(this.Path, files));

            return xmlReturn;
        }

        /// <summary>
        /// The optional weburl and listid default to empty strings, and those empty strings are
        /// forwarded rather than omitted.
        /// </summary>
        public byte[] GetListCompressedFromLocation(string listurl, string weburl = "", string listid = "")
        {
            byte[] xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetListCompressedFromLocation(listurl, weburl, listid));

            return xmlReturn;
        }

        /// <summary>
        /// useCache defaults to true and is forwarded as given.
        /// </summary>
        public XmlNode GetListDetailsFromURL(string listUrl, bool useCache = true)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetListDetailsFromURL(listUrl, useCache));

            return xmlReturn;
        }

        /// <summary>
        /// A Path-first lookup by file name.
        /// </summary>
        public XmlNode GetListDetailsFromFileName(string sFileName)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetListDetailsFromFileName(this.Path, sFileName));

            return xmlReturn;
        }

        /// <summary>
        /// Sends Path plus six identifiers in declaration order. All of them are strings, so a
        /// swapped pair would not be caught at compile time.
        /// </summary>
        public XmlNode GetFolders(string SiteID, string WebID, string DocumentLibraryID, string FolderURL, string FolderGUID, string FolderID)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetFolders(this.Path, SiteID, WebID, DocumentLibraryID, FolderURL, FolderGUID, FolderID));

            return xmlReturn;
        }

        /// <summary>
        /// The termids array is passed through as is; the result is an array or null.
        /// </summary>
        public String[] ValidateTerms(string termsetid, string[] termids)
        {
            String[] sReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => sReturn = server.ValidateTerms(Path, termsetid, termids));
            return sReturn;
        }

        /// <summary>
        /// Like CheckDuplicate below, but with a columnname inserted before the hash value.
        /// </summary>
        public XmlNode CheckDuplicateForColumn(string weburl, string libraryid, string columnname, string hashvalue)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.CheckDuplicateForColumn(weburl, libraryid, columnname, hashvalue));

            return xmlReturn;
        }

        /// <summary>
        /// Sends the web url, library id and hash value, and returns the node the service produces.
        /// </summary>
        public XmlNode CheckDuplicate(string weburl, string libraryid, string hashvalue)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.CheckDuplicate(weburl, libraryid, hashvalue));

            return xmlReturn;
        }
        /// <summary>
        /// Unlike the other calls, failures of the contract call are caught inside the lambda. Any
        /// exception leaves the result null, so the caller gets null rather than an exception from
        /// this operation.
        /// </summary>
        public XmlNode GetMetadataNavigationNodesFromURL(string sURL, string listId)
        {
            XmlNode xmlReturn = null;

            ServiceClient.LocalServiceProxy.RunOnChannel(server => 
            {
                try
                {
                    xmlReturn = server.GetMetadataNavigationNodesFromURL(sURL, listId);
                }
                catch
                {
                    // When the call throws, the assignment above does not complete, and this keeps
                    // xmlReturn explicitly at null.
                    xmlReturn = null;
                }
            });

            return xmlReturn;
        }

        /// <summary>
        /// This and several later calls go through ServiceClient.WebService rather than
        /// LocalServiceProxy, and return typed objects such as HoldItem lists, ComplianceItem or
        /// FolderMetadataInfo instead of XML.
        /// </summary>
        public List<HoldItem> GetAvailableHolds(string siteURL)
        {
            List<HoldItem> xmlReturn = null;
            ServiceClient.WebService.RunOnChannel(proxy => xmlReturn = proxy.GetAvailableHolds(siteURL));

            return xmlReturn;
        }

        /// <summary>
        /// Uses the same WebService channel and return type as GetAvailableHolds. The single string
        /// is forwarded unchanged.
        /// </summary>
        public List<HoldItem> GetHoldsForFile(string siteURL)
        {
            List<HoldItem> xmlReturn = null;
            ServiceClient.WebService.RunOnChannel(proxy => xmlReturn = proxy.GetHoldsForFile(siteURL));

            return xmlReturn;
        }

        /// <summary>
        /// Returns the typed compliance object from WebService, or null if unassigned.
        /// </summary>
        public ComplianceItem GetComplianceData(System.String sFileURL)
        {
            ComplianceItem dmfReturn = null;
            ServiceClient.WebService.RunOnChannel(proxy => dmfReturn = proxy.GetComplianceData(sFileURL));

            return dmfReturn;
        }

        /// <summary>
        /// Sends the source web and the array of paths; the reply is returned as text.
        /// </summary>
        public string RestoreFiles(string SourceWeb, string[] filePaths)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.RestoreFiles(SourceWeb, filePaths));
            return strReturn;
        }

        /// <summary>
        /// Like Copy, but without a source unique id and with isOnSameLibrary before PropertyXml.
        /// The argument order must match the contract exactly, because adjacent strings would swap
        /// silently.
        /// </summary>
        public String Move(string SourceWeb, string SourceDocLib, string SourceFileFullPath, string DestinationWeb, string DestinationDocLib, string DestinationLibTitle, string DestinationFile, bool OverWrite, bool isOnSameLibrary , string PropertyXml)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.Move(SourceWeb, SourceDocLib, SourceFileFullPath, DestinationWeb, DestinationDocLib, DestinationLibTitle, DestinationFile, OverWrite, isOnSameLibrary, PropertyXml));
            return strReturn;
        }

        /// <summary>
        /// Forwards the web and file urls; the reply text is returned, or the empty string if
        /// unassigned.
        /// </summary>
        public String UnDeclareRecord(string webUrl, string fileUrl)
        {
            string sResults = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => sResults = server.UnDeclareRecord(webUrl, fileUrl));

            return sResults;
        }

        /// <summary>
        /// Takes the same two arguments as UnDeclareRecord and returns the reply in the same way.
        /// </summary>
        public String DeclareRecord(string webUrl, string fileUrl)
        {
            string sResults = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => sResults = server.DeclareRecord(webUrl, fileUrl));

            return sResults;
        }

        /// <summary>
        /// A Path-first call with the file name as the only extra argument.
        /// </summary>
        public string AddExemption(string fileName)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.AddExemption(Path, fileName));
            return strReturn;
        }

        /// <summary>
        /// The counterpart of AddExemption, with the same argument list.
        /// </summary>
        public string RemoveExemption(string fileName)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.RemoveExemption(Path, fileName));
            return strReturn;
        }

        /// <summary>
        /// Sends Path, the file name, the comment, holdID and holdListURL. TakeFileOffHold below
        /// takes the identical list.
        /// </summary>
        public string PutFileOnHold(string fileName, string holdComment, int holdID, string holdListURL)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.PutFileOnHold(Path, fileName, holdComment, holdID, holdListURL));
            return strReturn;
        }

        /// <summary>
        /// Mirrors PutFileOnHold, forwarding the same five values in the same order.
        /// </summary>
        public string TakeFileOffHold(string fileName, string holdComment, int holdID, string holdListURL)
        {
            string strReturn = string.Empty;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => strReturn = server.TakeFileOffHold(Path, fileName, holdComment, holdID, holdListURL));
            return strReturn;
        }

        /// <summary>
        /// Uses the -1 default when the lambda does not assign.
        /// </summary>
        public int getLocalId(string weburl)
        {
            int iReturn = -1;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => iReturn = server.getLocalId(weburl));
            return iReturn;
        }

        /// <summary>
        /// Goes through WebService, and here listId is sent as a Guid rather than converted to a
        /// string.
        /// </summary>
        public FolderMetadataInfo GetFolderDetails(string webUrl, string folderUrl, Guid listId, bool loadFieldDefaults)
        {
            FolderMetadataInfo folderInfo = null;
            ServiceClient.WebService.RunOnChannel(proxy =>
            {
                folderInfo = proxy.GetFolderDetails(webUrl, folderUrl, listId, loadFieldDefaults);
            });
            return folderInfo;
        }

        /// <summary>
        /// Returns the audit DataTable from the service, or null.
        /// </summary>
        public DataTable GetAuditInfoForSPFile(string itemUrl)
        {
            DataTable xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetAuditInfoForSPFile(itemUrl));

            return xmlReturn;
        }

        /// <summary>
        /// Sends Path with the arg object over WebService and returns what the service gives back.
        /// This method does not change arg itself.
        /// </summary>
        public ValidateItemsArg ValidateItems(ValidateItemsArg arg)
        {
            ValidateItemsArg argReturn = null;
            ServiceClient.WebService.RunOnChannel(proxy => argReturn = proxy.ValidateItems(Path, arg));

            return argReturn;
        }

        /// <summary>
        /// url is passed for both of the first two contract arguments, and filename goes last.
        /// </summary>
        public Dictionary<string, string[]> ValidateLiteItems(string url, Dictionary<string, string[]> arg, string filename)
        {
            Dictionary<string, string[]> argReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => argReturn = server.ValidateLiteItems(url, url, arg, filename));

            return argReturn;
        }

        /// <summary>
        /// Uses the -1 default when no rating is assigned.
        /// </summary>
        public int getUserRating(string pathToFile, string weburl)
        {
            int iReturn = -1;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => iReturn = server.getUserRating(pathToFile, weburl));
            return iReturn;
        }

        /// <summary>
        /// Goes through WebService and returns a typed field list, or null.
        /// </summary>
        public List<BusinessDataEntityField> GetBusinessDataEntityInstance(string webUrl, string systemInstance, string entityName, string entityIdentity)
        {
            List<BusinessDataEntityField> xmlReturn = null;
            ServiceClient.WebService.RunOnChannel(proxy => xmlReturn = proxy.GetBusinessDataEntityInstance(webUrl, systemInstance, entityName, entityIdentity));

            return xmlReturn;
        }

        /// <summary>
        /// Uses the same unwrapping and cast rules as SetFileProperties, with Path prepended but no
        /// checkIn flag.
        /// </summary>
        public XmlNode SetItemProperties(System.String ListName, XmlNode xmlPropertyUpdates, System.String webID, System.String itemID)
        {
            XmlNode xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server =>
            {
                if (xmlPropertyUpdates is XmlDocument xdoc)
                    xmlReturn = server.SetItemProperties(Path, ListName, xdoc.DocumentElement, webID, itemID);
                else
                    xmlReturn = server.SetItemProperties(Path, ListName, (XmlElement)xmlPropertyUpdates, webID, itemID);
            });
            return xmlReturn;
        }

        /// <summary>
        /// Forwards the file url and returns the version element, or null.
        /// </summary>
        public XmlElement GetVersionData(System.String fileUrl)
        {
            XmlElement xmlReturn = null;
            ServiceClient.LocalServiceProxy.RunOnChannel(server => xmlReturn = server.GetVersionData(fileUrl));

            return xmlReturn;
        }

        /// <summary>
        /// This async call has no result: the returned task completes when the RunOnChannelAsync
        /// task does, and any exception surfaces through that await.
        /// </summary>
        public async System.Threading.Tasks.Task RefreshLicencesAsync()
        {
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => await proxy.RefreshLicencesAsync());
        }

        /// <summary>
        /// Forwards url on the async channel and returns no value.
        /// </summary>
        public async System.Threading.Tasks.Task LogServerInfoAsync(string url)
        {
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => await proxy.LogServerInfoAsync(url));
        }

        /// <summary>
        /// Takes no arguments and awaits completion only.
        /// </summary>
        public async System.Threading.Tasks.Task RefreshConfigurationDataAsync()
        {
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => await proxy.RefreshConfigurationDataAsync());
        }

        /// <summary>
        /// Defaults to false and follows the same read-after-await rule as GetWebUrlFromUrl.
        /// </summary>
        public async System.Threading.Tasks.Task<bool> IsCentralConfigurationLocationValidAsync(string path)
        {
            bool result = false;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.IsCentralConfigurationLocationValidAsync(path));
            return result;
        }

        /// <summary>
        /// serverPath defaults to an empty string and is forwarded as is. This instance's Path is
        /// not used here.
        /// </summary>
        public async System.Threading.Tasks.Task<string>  GetDefaultSyncFavoriteLocationAsync(string serverPath = "")
        {
            string result = string.Empty;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.GetDefaultSyncFavoriteLocationAsync(serverPath));
            return result;
        }

        /// <summary>
        /// Takes no arguments and returns false unless the awaited lambda assigns.
        /// </summary>
        public async System.Threading.Tasks.Task<bool> LocalFavoritesExistAsync()
        {
            bool result = false;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.LocalFavoritesExistAsync());
            return result;
        }

        /// <summary>
        /// Forwards remoteSyncLocation alone, with the same false default.
        /// </summary>
        public async System.Threading.Tasks.Task<bool> RemoteFavoritesExistAsync(string remoteSyncLocation)
        {
            bool result = false;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.RemoteFavoritesExistAsync(remoteSyncLocation));
            return result;
        }

        /// <summary>
        /// Checks both sides with one remote location argument and returns false by default.
        /// </summary>
        public async System.Threading.Tasks.Task<bool> LocalAndRemoteFavoritesExistAsync(string remoteSyncLocation)
        {
            bool result = false;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.LocalAndRemoteFavoritesExistAsync(remoteSyncLocation));
            return result;
        }

        /// <summary>
        /// purgeLocalFavorites and remoteSyncLocation are forwarded in order, and the bool reply is
        /// returned.
        /// </summary>
        public async System.Threading.Tasks.Task<bool> ResetLocalFavoritesAsync(bool purgeLocalFavorites, string remoteSyncLocation)
        {
            bool result = false;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.ResetLocalFavoritesAsync(purgeLocalFavorites, remoteSyncLocation));
            return result;
        }

        /// <summary>
        /// Forwards the remote location for the merge and returns the awaited bool.
        /// </summary>
        public async System.Threading.Tasks.Task<bool> MergeLocalAndRemoteFavoritesAsync(string remoteSyncLocation)
        {
            bool result = false;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.MergeLocalAndRemoteFavoritesAsync(remoteSyncLocation));
            return result;
        }

        /// <summary>
        /// isRemoteSyncEnabled is passed before the location, and false is the default result.
        /// </summary>
        public async System.Threading.Tasks.Task<bool> RestoreOrMigrateFavoritesAsync(bool isRemoteSyncEnabled, string remoteSyncLocation)
        {
            bool result = false;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.RestoreOrMigrateFavoritesAsync(isRemoteSyncEnabled, remoteSyncLocation));
            return result;
        }

        /// <summary>
        /// Returns false unless the service reports otherwise through the awaited lambda.
        /// </summary>
        public async System.Threading.Tasks.Task<bool> IsFavoriteSyncLocationValidAsync(string remoteSyncLocation)
        {
            bool result = false;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.IsFavoriteSyncLocationValidAsync(remoteSyncLocation));
            return result;
        }


        /// <summary>
        /// Static, so it can be called without an instance; it uses neither Path nor Server.
        /// </summary>
        public static async System.Threading.Tasks.Task<string> CreateOneDriveOpenLinkAsync(string fileUrl)
        {
            string result = string.Empty;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.CreateOneDriveOpenLinkAsync(fileUrl));
            return result;
        }
    }
}
