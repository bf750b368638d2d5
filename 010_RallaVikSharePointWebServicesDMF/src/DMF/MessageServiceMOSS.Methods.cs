#pragma warning disable 1591

namespace RallaVik.SharePoint.WebServices.DMF.DMF {
    using System.Web.Services.Protocols;
    using System.Xml;

    // The synchronous web methods that DMFService calls: document style, literal, wrapped parameters.
    public partial class MessageServiceMOSS {
        private const string Ns = "http://www.rallavik.com.au/DMF/MessageServer";

        [SoapDocumentMethod(Ns + "/AddExemption", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string AddExemption(string fileName) => (string)this.Invoke("AddExemption", new object[] { fileName })[0];
        [SoapDocumentMethod(Ns + "/AddFolder", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public int AddFolder(string parentFolderUrl, string newFolderName, string contentTypeId) => (int)this.Invoke("AddFolder", new object[] { parentFolderUrl, newFolderName, contentTypeId })[0];
        [SoapDocumentMethod(Ns + "/AddTrackingTag", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string AddTrackingTag(string trackingTagXML) => (string)this.Invoke("AddTrackingTag", new object[] { trackingTagXML })[0];
        [SoapDocumentMethod(Ns + "/AdvancedGetBDCFinders", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode AdvancedGetBDCFinders(string sLOBInstanceName, string sEntity) => (XmlNode)this.Invoke("AdvancedGetBDCFinders", new object[] { sLOBInstanceName, sEntity })[0];
        [SoapDocumentMethod(Ns + "/AdvancedGetDocLibsNFolders", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode AdvancedGetDocLibsNFolders(string sSite) => (XmlNode)this.Invoke("AdvancedGetDocLibsNFolders", new object[] { sSite })[0];
        [SoapDocumentMethod(Ns + "/AdvancedGetDocLibsNFoldersInTree", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode AdvancedGetDocLibsNFoldersInTree(string sSite) => (XmlNode)this.Invoke("AdvancedGetDocLibsNFoldersInTree", new object[] { sSite })[0];
        [SoapDocumentMethod(Ns + "/AdvancedQueryBDC", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public System.Data.DataSet AdvancedQueryBDC(string sLOBInstanceName, string sEntity, string sQueryString, string sFieldName, string sFinderName) => (System.Data.DataSet)this.Invoke("AdvancedQueryBDC", new object[] { sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName })[0];
        [SoapDocumentMethod(Ns + "/AdvancedUpdateBDCIDProperty", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string AdvancedUpdateBDCIDProperty(string sThisServer, string sSiteURL, string sDocumentLibraryName, int sItemID, string sFieldName, string sID) => (string)this.Invoke("AdvancedUpdateBDCIDProperty", new object[] { sThisServer, sSiteURL, sDocumentLibraryName, sItemID, sFieldName, sID })[0];
        [SoapDocumentMethod(Ns + "/CheckDuplicate", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode CheckDuplicate(string weburl, string libraryid, string hashvalue) => (XmlNode)this.Invoke("CheckDuplicate", new object[] { weburl, libraryid, hashvalue })[0];
        [SoapDocumentMethod(Ns + "/CheckDuplicateForColumn", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode CheckDuplicateForColumn(string weburl, string libraryid, string columnname, string hashvalue) => (XmlNode)this.Invoke("CheckDuplicateForColumn", new object[] { weburl, libraryid, columnname, hashvalue })[0];
        [SoapDocumentMethod(Ns + "/CheckIn", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string CheckIn(string URL, string Comment) => (string)this.Invoke("CheckIn", new object[] { URL, Comment })[0];
        [SoapDocumentMethod(Ns + "/CheckIn2", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string CheckIn2(string URL, string Comment, int checkInType) => (string)this.Invoke("CheckIn2", new object[] { URL, Comment, checkInType })[0];
        [SoapDocumentMethod(Ns + "/CheckLicencesForFarm", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode CheckLicencesForFarm() => (XmlNode)this.Invoke("CheckLicencesForFarm", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/CheckOut", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string CheckOut(string URL) => (string)this.Invoke("CheckOut", new object[] { URL })[0];
        [SoapDocumentMethod(Ns + "/CheckOutWithDocId", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string CheckOutWithDocId(string documentid) => (string)this.Invoke("CheckOutWithDocId", new object[] { documentid })[0];
        [SoapDocumentMethod(Ns + "/CheckPtr", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string CheckPtr() => (string)this.Invoke("CheckPtr", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/ClearSiteCollectionsCache", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string ClearSiteCollectionsCache(string sServerURL) => (string)this.Invoke("ClearSiteCollectionsCache", new object[] { sServerURL })[0];
        [SoapDocumentMethod(Ns + "/ClearTreeCache", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string ClearTreeCache() => (string)this.Invoke("ClearTreeCache", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/ClearWebCache", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public void ClearWebCache(string sSiteID, string sWebID, string sServerURL) => this.Invoke("ClearWebCache", new object[] { sSiteID, sWebID, sServerURL });
        [SoapDocumentMethod(Ns + "/ContentTypeFields", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode ContentTypeFields(string sSite, string sListsName, string sContentType) => (XmlNode)this.Invoke("ContentTypeFields", new object[] { sSite, sListsName, sContentType })[0];
        [SoapDocumentMethod(Ns + "/Copy", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string Copy(string sSourceWeb, string sSourceDocLib, string sSourceFile, string sDestinationWeb, string sDestinationDocLib, string sDestinationFile, bool blnOverWrite) => (string)this.Invoke("Copy", new object[] { sSourceWeb, sSourceDocLib, sSourceFile, sDestinationWeb, sDestinationDocLib, sDestinationFile, blnOverWrite })[0];
        [SoapDocumentMethod(Ns + "/CreateEmailTag", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string CreateEmailTag(string itemsXml) => (string)this.Invoke("CreateEmailTag", new object[] { itemsXml })[0];
        [SoapDocumentMethod(Ns + "/CreateFolder", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public bool CreateFolder(string sSiteID, string sWebID, string sDocumentLibraryID, string sFolderName) => (bool)this.Invoke("CreateFolder", new object[] { sSiteID, sWebID, sDocumentLibraryID, sFolderName })[0];
        [SoapDocumentMethod(Ns + "/CreateInnerFolder", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public bool CreateInnerFolder(string sSiteID, string sWebID, string sDocumentLibraryID, string sFolderGuid, string sFolderName) => (bool)this.Invoke("CreateInnerFolder", new object[] { sSiteID, sWebID, sDocumentLibraryID, sFolderGuid, sFolderName })[0];
        [SoapDocumentMethod(Ns + "/CreateTerm", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public System.Guid CreateTerm(string sSiteID, string sWebID, string sTermSetID, string termValue, int LCID, string parentTermID) => (System.Guid)this.Invoke("CreateTerm", new object[] { sSiteID, sWebID, sTermSetID, termValue, LCID, parentTermID })[0];
        [SoapDocumentMethod(Ns + "/CreateWithLocation", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public System.Guid CreateWithLocation(string sWebURL, string sTermSetID, string termValue, int LCID, string parentTermID) => (System.Guid)this.Invoke("CreateWithLocation", new object[] { sWebURL, sTermSetID, termValue, LCID, parentTermID })[0];
        [SoapDocumentMethod(Ns + "/DeclareFileAsRecord", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string DeclareFileAsRecord(string fileName) => (string)this.Invoke("DeclareFileAsRecord", new object[] { fileName })[0];
        [SoapDocumentMethod(Ns + "/DeleteEmailTag", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string DeleteEmailTag(string itemsXml) => (string)this.Invoke("DeleteEmailTag", new object[] { itemsXml })[0];
        [SoapDocumentMethod(Ns + "/DeleteFile", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string DeleteFile(string fileName) => (string)this.Invoke("DeleteFile", new object[] { fileName })[0];
        [SoapDocumentMethod(Ns + "/DeleteFilesAndFolders", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode DeleteFilesAndFolders(XmlNode files) => (XmlNode)this.Invoke("DeleteFilesAndFolders", new object[] { files })[0];
        [SoapDocumentMethod(Ns + "/DeleteFolder", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode DeleteFolder(string folderUrl) => (XmlNode)this.Invoke("DeleteFolder", new object[] { folderUrl })[0];
        [SoapDocumentMethod(Ns + "/DeleteRecycleBinItems", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string DeleteRecycleBinItems(string url, string[] itemIds, string pageSize, string pagingInfo, string orderBy, string sortAscending, string view) => (string)this.Invoke("DeleteRecycleBinItems", new object[] { url, itemIds, pageSize, pagingInfo, orderBy, sortAscending, view })[0];
        [SoapDocumentMethod(Ns + "/DeleteTrackingTag", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public bool DeleteTrackingTag(string tagId) => (bool)this.Invoke("DeleteTrackingTag", new object[] { tagId })[0];
        [SoapDocumentMethod(Ns + "/DiscardCheckOut", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string DiscardCheckOut(string URL, string Comment) => (string)this.Invoke("DiscardCheckOut", new object[] { URL, Comment })[0];
        [SoapDocumentMethod(Ns + "/DMFCheckAuthentication", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string DMFCheckAuthentication() => (string)this.Invoke("DMFCheckAuthentication", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/EnsureUser", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public int EnsureUser(string sWebURL, string sUserName) => (int)this.Invoke("EnsureUser", new object[] { sWebURL, sUserName })[0];
        [SoapDocumentMethod(Ns + "/EnsureUsers", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode EnsureUsers(XmlNode users) => (XmlNode)this.Invoke("EnsureUsers", new object[] { users })[0];
        [SoapDocumentMethod(Ns + "/ExportLocalWithVersions", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public void ExportLocalWithVersions(string sSourceWeb, string sSourceFile, string sLocalPath, string sLocalFileName, string sCompress) => this.Invoke("ExportLocalWithVersions", new object[] { sSourceWeb, sSourceFile, sLocalPath, sLocalFileName, sCompress });
        [SoapDocumentMethod(Ns + "/ExportMultipleWithVersions", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] ExportMultipleWithVersions(string sSourceWeb, string[] sSourceFileURLs) => (byte[])this.Invoke("ExportMultipleWithVersions", new object[] { sSourceWeb, sSourceFileURLs })[0];
        [SoapDocumentMethod(Ns + "/ExportWithVersions", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] ExportWithVersions(string sSourceWeb, string sSourceFile) => (byte[])this.Invoke("ExportWithVersions", new object[] { sSourceWeb, sSourceFile })[0];
        [SoapDocumentMethod(Ns + "/FillWebCache", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public void FillWebCache(string sSiteID, string sWebID, string sServerURL) => this.Invoke("FillWebCache", new object[] { sSiteID, sWebID, sServerURL });
        [SoapDocumentMethod(Ns + "/FindUsersAndGroups", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode FindUsersAndGroups(string sWebURL, string sFilter) => (XmlNode)this.Invoke("FindUsersAndGroups", new object[] { sWebURL, sFilter })[0];
        [SoapDocumentMethod(Ns + "/FindUsersByGroupID2", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode FindUsersByGroupID2(string WebUrl, string sGroupID, string Filter, int SpPrincipalType) => (XmlNode)this.Invoke("FindUsersByGroupID2", new object[] { WebUrl, sGroupID, Filter, SpPrincipalType })[0];
        [SoapDocumentMethod(Ns + "/FindUsersByGroupName", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode FindUsersByGroupName(string sWebURL, string sGroup, string sFilter) => (XmlNode)this.Invoke("FindUsersByGroupName", new object[] { sWebURL, sGroup, sFilter })[0];
        [SoapDocumentMethod(Ns + "/GetAllContentTypes", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetAllContentTypes(string Site, string ListsName, bool showHidden) => (XmlNode)this.Invoke("GetAllContentTypes", new object[] { Site, ListsName, showHidden })[0];
        [SoapDocumentMethod(Ns + "/GetAlternateURLList", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetAlternateURLList(string siteURL) => (string)this.Invoke("GetAlternateURLList", new object[] { siteURL })[0];
        [SoapDocumentMethod(Ns + "/GetAuditInfoForSPFile", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public System.Data.DataTable GetAuditInfoForSPFile(string itemUrl) => (System.Data.DataTable)this.Invoke("GetAuditInfoForSPFile", new object[] { itemUrl })[0];
        [SoapDocumentMethod(Ns + "/GetAvailableHolds", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public HoldItem[] GetAvailableHolds(string siteURL) => (HoldItem[])this.Invoke("GetAvailableHolds", new object[] { siteURL })[0];
        [SoapDocumentMethod(Ns + "/GetBDCFinders", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetBDCFinders(string sLOBInstanceName, string sEntity) => (XmlNode)this.Invoke("GetBDCFinders", new object[] { sLOBInstanceName, sEntity })[0];
        [SoapDocumentMethod(Ns + "/GetBulkSuggestedTrackingLocations", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetBulkSuggestedTrackingLocations(string[] items) => (string)this.Invoke("GetBulkSuggestedTrackingLocations", new object[] { items })[0];
        [SoapDocumentMethod(Ns + "/GetBulkVersions", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetBulkVersions(string[] sFileUrls) => (XmlNode)this.Invoke("GetBulkVersions", new object[] { sFileUrls })[0];
        [SoapDocumentMethod(Ns + "/GetBusinessDataEntityInstance", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public BusinessDataEntityField[] GetBusinessDataEntityInstance(string systemInstance, string entityName, string entityIdentity) => (BusinessDataEntityField[])this.Invoke("GetBusinessDataEntityInstance", new object[] { systemInstance, entityName, entityIdentity })[0];
        [SoapDocumentMethod(Ns + "/GetCachedLists", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetCachedLists(string sSite) => (string)this.Invoke("GetCachedLists", new object[] { sSite })[0];
        [SoapDocumentMethod(Ns + "/GetChangesForSite", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetChangesForSite(string siteid, string webid, string serverpath, string token) => (XmlNode)this.Invoke("GetChangesForSite", new object[] { siteid, webid, serverpath, token })[0];
        [SoapDocumentMethod(Ns + "/GetChangesForSiteCollection", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetChangesForSiteCollection(string siteid, string webid, string serverpath, string token, string rootwebtoken, string productCode) => (XmlNode)this.Invoke("GetChangesForSiteCollection", new object[] { siteid, webid, serverpath, token, rootwebtoken, productCode })[0];
        [SoapDocumentMethod(Ns + "/GetChildrenOfCurrentWeb", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetChildrenOfCurrentWeb(string sSiteID, string sWebID, string sServerURL) => (XmlNode)this.Invoke("GetChildrenOfCurrentWeb", new object[] { sSiteID, sWebID, sServerURL })[0];
        [SoapDocumentMethod(Ns + "/GetChildrenOfCurrentWebCompressed", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetChildrenOfCurrentWebCompressed(string sSiteID, string sWebID, string sServerURL) => (byte[])this.Invoke("GetChildrenOfCurrentWebCompressed", new object[] { sSiteID, sWebID, sServerURL })[0];
        [SoapDocumentMethod(Ns + "/GetChildrenOfCurrentWebFiltered", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetChildrenOfCurrentWebFiltered(string sSiteID, string sWebID, string sServerURL, string sFilterText, string sURLFilter, string contentClassFiltersCsv) => (XmlNode)this.Invoke("GetChildrenOfCurrentWebFiltered", new object[] { sSiteID, sWebID, sServerURL, sFilterText, sURLFilter, contentClassFiltersCsv })[0];
        [SoapDocumentMethod(Ns + "/GetChildrenOfCurrentWebFromSiteMap", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetChildrenOfCurrentWebFromSiteMap(string sSiteID, string sWebID, string sServerURL) => (XmlNode)this.Invoke("GetChildrenOfCurrentWebFromSiteMap", new object[] { sSiteID, sWebID, sServerURL })[0];
        [SoapDocumentMethod(Ns + "/GetChildrenOfCurrentWebWithUserID", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetChildrenOfCurrentWebWithUserID(string sSiteID, string sWebID, string sServerURL, string sUserID) => (XmlNode)this.Invoke("GetChildrenOfCurrentWebWithUserID", new object[] { sSiteID, sWebID, sServerURL, sUserID })[0];
        [SoapDocumentMethod(Ns + "/GetColleagues", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetColleagues(string sThisServer) => (XmlNode)this.Invoke("GetColleagues", new object[] { sThisServer })[0];
        [SoapDocumentMethod(Ns + "/GetComplianceData", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public ComplianceItem GetComplianceData(string sFileURL) => (ComplianceItem)this.Invoke("GetComplianceData", new object[] { sFileURL })[0];
        [SoapDocumentMethod(Ns + "/GetContentTypes", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetContentTypes(string sSite, string sListsName) => (XmlNode)this.Invoke("GetContentTypes", new object[] { sSite, sListsName })[0];
        [SoapDocumentMethod(Ns + "/GetContentTypesByUrl", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetContentTypesByUrl(string sSite, string sListsUrl) => (XmlNode)this.Invoke("GetContentTypesByUrl", new object[] { sSite, sListsUrl })[0];
        [SoapDocumentMethod(Ns + "/GetContentTypesForFolder", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetContentTypesForFolder(string sSite, string sListsName, string sFolderGUID) => (XmlNode)this.Invoke("GetContentTypesForFolder", new object[] { sSite, sListsName, sFolderGUID })[0];
        [SoapDocumentMethod(Ns + "/GetCultureID", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public int GetCultureID() => (int)this.Invoke("GetCultureID", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/GetCustomSearchPage", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetCustomSearchPage() => (string)this.Invoke("GetCustomSearchPage", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/GetDMFLogs", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetDMFLogs() => (byte[])this.Invoke("GetDMFLogs", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/GetDocumentInfo", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetDocumentInfo(string Site, string FolderName, string Leaf) => (string)this.Invoke("GetDocumentInfo", new object[] { Site, FolderName, Leaf })[0];
        [SoapDocumentMethod(Ns + "/GetDocumentInfoFromFileName", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetDocumentInfoFromFileName(string FileName) => (string)this.Invoke("GetDocumentInfoFromFileName", new object[] { FileName })[0];
        [SoapDocumentMethod(Ns + "/GetDocumentInfosFromFileNames", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetDocumentInfosFromFileNames(string[] FileNames) => (XmlNode)this.Invoke("GetDocumentInfosFromFileNames", new object[] { FileNames })[0];
        [SoapDocumentMethod(Ns + "/GetDocumentLibrariesAndFolders", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetDocumentLibrariesAndFolders(string sSite) => (XmlNode)this.Invoke("GetDocumentLibrariesAndFolders", new object[] { sSite })[0];
        [SoapDocumentMethod(Ns + "/GetDocumentPreview", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetDocumentPreview(string sSite, string sFolderName, string sFileLeaf) => (byte[])this.Invoke("GetDocumentPreview", new object[] { sSite, sFolderName, sFileLeaf })[0];
        [SoapDocumentMethod(Ns + "/GetDocumentPreviewPaged", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetDocumentPreviewPaged(string sSite, string sFolderName, string sFileLeaf, int nPage) => (byte[])this.Invoke("GetDocumentPreviewPaged", new object[] { sSite, sFolderName, sFileLeaf, nPage })[0];
        [SoapDocumentMethod(Ns + "/GetDocumentPreviewXPSPaged", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetDocumentPreviewXPSPaged(string Site, string FolderName, string Leaf, int currentpage, out int pages) { object[] results = this.Invoke("GetDocumentPreviewXPSPaged", new object[] { Site, FolderName, Leaf, currentpage }); pages = (int)results[1]; return (byte[])results[0]; }
        [SoapDocumentMethod(Ns + "/GetEmailAttachment", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetEmailAttachment(string sFileUrl, string AttachmentName, string AttachmentIndex) => (byte[])this.Invoke("GetEmailAttachment", new object[] { sFileUrl, AttachmentName, AttachmentIndex })[0];
        [SoapDocumentMethod(Ns + "/GetEmailFromExchange", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetEmailFromExchange(string sUserName) => (string)this.Invoke("GetEmailFromExchange", new object[] { sUserName })[0];
        [SoapDocumentMethod(Ns + "/GetEmailFromExchangeWithDomain", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetEmailFromExchangeWithDomain(string sUserName, string sLDAPPath) => (string)this.Invoke("GetEmailFromExchangeWithDomain", new object[] { sUserName, sLDAPPath })[0];
        [SoapDocumentMethod(Ns + "/GetEmailHeaderDetails", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetEmailHeaderDetails(string sSite, string sFolderName, string sFileLeaf) => (XmlNode)this.Invoke("GetEmailHeaderDetails", new object[] { sSite, sFolderName, sFileLeaf })[0];
        [SoapDocumentMethod(Ns + "/GetEmailPreview", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetEmailPreview(string sSite, string sFolderName, string sFileLeaf) => (byte[])this.Invoke("GetEmailPreview", new object[] { sSite, sFolderName, sFileLeaf })[0];
        [SoapDocumentMethod(Ns + "/GetEmailPreviewMHTML", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetEmailPreviewMHTML(string Site, string FolderName, string Leaf) => (byte[])this.Invoke("GetEmailPreviewMHTML", new object[] { Site, FolderName, Leaf })[0];
        [SoapDocumentMethod(Ns + "/GetEmailPreviewMHTMLAdjustForTimeZone", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetEmailPreviewMHTMLAdjustForTimeZone(string Site, string FolderName, string Leaf, string tzXML) => (byte[])this.Invoke("GetEmailPreviewMHTMLAdjustForTimeZone", new object[] { Site, FolderName, Leaf, tzXML })[0];
        [SoapDocumentMethod(Ns + "/GetEmailPreviewMHTMLWithHeader", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetEmailPreviewMHTMLWithHeader(string Site, string FolderName, string Leaf) => (byte[])this.Invoke("GetEmailPreviewMHTMLWithHeader", new object[] { Site, FolderName, Leaf })[0];
        [SoapDocumentMethod(Ns + "/GetEmailPreviewXPS", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetEmailPreviewXPS(string Site, string FolderName, string Leaf) => (byte[])this.Invoke("GetEmailPreviewXPS", new object[] { Site, FolderName, Leaf })[0];
        [SoapDocumentMethod(Ns + "/GetFarmLicence", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetFarmLicence(string productCode) => (XmlNode)this.Invoke("GetFarmLicence", new object[] { productCode })[0];
        [SoapDocumentMethod(Ns + "/GetFarmServers", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetFarmServers(string sServiceName) => (XmlNode)this.Invoke("GetFarmServers", new object[] { sServiceName })[0];
        [SoapDocumentMethod(Ns + "/GetFavourites", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetFavourites() => (XmlNode)this.Invoke("GetFavourites", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/GetFieldDetails", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetFieldDetails(string Site, string ListID, string FieldID) => (XmlNode)this.Invoke("GetFieldDetails", new object[] { Site, ListID, FieldID })[0];
        [SoapDocumentMethod(Ns + "/GetFile", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetFile(string Site, string FolderName, string Leaf) => (byte[])this.Invoke("GetFile", new object[] { Site, FolderName, Leaf })[0];
        [SoapDocumentMethod(Ns + "/GetFileFromFileName", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetFileFromFileName(string filePath) => (byte[])this.Invoke("GetFileFromFileName", new object[] { filePath })[0];
        [SoapDocumentMethod(Ns + "/GetFiles", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetFiles(string Url, string Extension, long StartRow, uint ReturnRows, string OrderBy, string AscDesc, string FilterColumn, string FilterValue, string sViewName, string sPagingInfo) => (string)this.Invoke("GetFiles", new object[] { Url, Extension, StartRow, ReturnRows, OrderBy, AscDesc, FilterColumn, FilterValue, sViewName, sPagingInfo })[0];
        [SoapDocumentMethod(Ns + "/GetFilesInFolder", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetFilesInFolder(string sSite, string sFolderName, string sExtension) => (XmlNode)this.Invoke("GetFilesInFolder", new object[] { sSite, sFolderName, sExtension })[0];
        [SoapDocumentMethod(Ns + "/GetFilesInFolderWithView", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetFilesInFolderWithView(string Site, string DocLib, string Extension, long StartRow, uint ReturnRows, string OrderBy, string AscDesc, string FilterColumn, string FilterValue, string sViewName, string FolderName, string sPagingInfo, string sList) => (string)this.Invoke("GetFilesInFolderWithView", new object[] { Site, DocLib, Extension, StartRow, ReturnRows, OrderBy, AscDesc, FilterColumn, FilterValue, sViewName, FolderName, sPagingInfo, sList })[0];
        [SoapDocumentMethod(Ns + "/GetFolder", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetFolder(string siteId, string webId, string libraryId, string folderId) => (XmlNode)this.Invoke("GetFolder", new object[] { siteId, webId, libraryId, folderId })[0];
        [SoapDocumentMethod(Ns + "/GetFolderChangesForChildren", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetFolderChangesForChildren(string SiteID, string WebID, string listid, string ServerURL, string LastChangeToken, string folderurl, bool checkChildren) => (XmlNode)this.Invoke("GetFolderChangesForChildren", new object[] { SiteID, WebID, listid, ServerURL, LastChangeToken, folderurl, checkChildren })[0];
        [SoapDocumentMethod(Ns + "/GetFolderChangesForFolder", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetFolderChangesForFolder(string SiteID, string WebID, string listid, string ServerURL, string LastChangeToken, string folderurl) => (XmlNode)this.Invoke("GetFolderChangesForFolder", new object[] { SiteID, WebID, listid, ServerURL, LastChangeToken, folderurl })[0];
        [SoapDocumentMethod(Ns + "/getFolderDetails", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode getFolderDetails(string folderUrl) => (XmlNode)this.Invoke("getFolderDetails", new object[] { folderUrl })[0];
        [SoapDocumentMethod(Ns + "/GetFolderDetails", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public FolderMetadataInfo GetFolderDetails(string folderUrl) => (FolderMetadataInfo)this.Invoke("GetFolderDetails", new object[] { folderUrl })[0];
        [SoapDocumentMethod(Ns + "/GetFolderItemDetails", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetFolderItemDetails(string folderUrl) => (XmlNode)this.Invoke("GetFolderItemDetails", new object[] { folderUrl })[0];
        [SoapDocumentMethod(Ns + "/GetFolders", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetFolders(string sSiteID, string sWebID, string sDocumentLibraryID, string sFolderURL, string sFolderGuid, string sFolderID) => (XmlNode)this.Invoke("GetFolders", new object[] { sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID })[0];
        [SoapDocumentMethod(Ns + "/GetFoldersFiltered", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetFoldersFiltered(string sSiteID, string sWebID, string sDocumentLibraryID, string sFolderURL, string sFolderGuid, string sFolderID, string sFilter, string sURLFilter) => (XmlNode)this.Invoke("GetFoldersFiltered", new object[] { sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID, sFilter, sURLFilter })[0];
        [SoapDocumentMethod(Ns + "/GetFoldersTest", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetFoldersTest(string sSiteID, string sWebID, string sDocumentLibraryID, string sFolderURL, string sFolderGuid, string sFolderID) => (XmlNode)this.Invoke("GetFoldersTest", new object[] { sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID })[0];
        [SoapDocumentMethod(Ns + "/GetFoldersWithUserID", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetFoldersWithUserID(string sSiteID, string sWebID, string sDocumentLibraryID, string sFolderURL, string sFolderGuid, string sFolderID, string sUserID) => (XmlNode)this.Invoke("GetFoldersWithUserID", new object[] { sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID, sUserID })[0];
        [SoapDocumentMethod(Ns + "/GetHoldsForFile", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public HoldItem[] GetHoldsForFile(string siteURL) => (HoldItem[])this.Invoke("GetHoldsForFile", new object[] { siteURL })[0];
        [SoapDocumentMethod(Ns + "/GetItems", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetItems(string url, string fileTypes, string pageSize, string pagingInfo, string orderBy, string sortAscending, string filterColumn, string filterValue, string viewName, string showSubFolders) => (string)this.Invoke("GetItems", new object[] { url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders })[0];
        [SoapDocumentMethod(Ns + "/GetItemsAndGroupByDetails", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetItemsAndGroupByDetails(string url, string fileTypes, string pageSize, string pagingInfo, string orderBy, string sortAscending, string filterColumn, string filterValue, string viewName, string showSubFolders, bool getListItemAsStringNestedRecurrent, bool getItem, bool getProperties, bool calEvents, string groupByNamesXml, int groupByCurrentPage, bool movePrevious, string keyFilters, string filterTermId, string termSetId) => (string)this.Invoke("GetItemsAndGroupByDetails", new object[] { url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, getListItemAsStringNestedRecurrent, getItem, getProperties, calEvents, groupByNamesXml, groupByCurrentPage, movePrevious, keyFilters, filterTermId, termSetId })[0];
        [SoapDocumentMethod(Ns + "/GetItemsByChangeIds", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetItemsByChangeIds(string url, string fileTypes, string pageSize, string pagingInfo, string orderBy, string sortAscending, string filterColumn, string filterValue, string viewName, string showSubFolders, string[] changeIds) => (string)this.Invoke("GetItemsByChangeIds", new object[] { url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, changeIds })[0];
        [SoapDocumentMethod(Ns + "/GetItemsByGroupByAndMetadataFilter", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetItemsByGroupByAndMetadataFilter(string url, string fileTypes, string pageSize, string pagingInfo, string orderBy, string sortAscending, string filterColumn, string filterValue, string viewName, string showSubFolders, string[] groupByNames, int groupByCurrentPage, bool movePrevious, string filterTermId, string termSetId) => (string)this.Invoke("GetItemsByGroupByAndMetadataFilter", new object[] { url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, groupByNames, groupByCurrentPage, movePrevious, filterTermId, termSetId })[0];
        [SoapDocumentMethod(Ns + "/GetItemsByGroupByName", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetItemsByGroupByName(string url, string fileTypes, string pageSize, string pagingInfo, string orderBy, string sortAscending, string filterColumn, string filterValue, string viewName, string showSubFolders, string[] groupByNames, int groupByCurrentPage, bool movePrevious) => (string)this.Invoke("GetItemsByGroupByName", new object[] { url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, groupByNames, groupByCurrentPage, movePrevious })[0];
        [SoapDocumentMethod(Ns + "/GetItemsByPathOrId", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlElement GetItemsByPathOrId(XmlNode files) => (XmlElement)this.Invoke("GetItemsByPathOrId", new object[] { files })[0];
        [SoapDocumentMethod(Ns + "/GetItemsMetaData", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetItemsMetaData(string sWebURL, string sDocLib, string sItemID) => (string)this.Invoke("GetItemsMetaData", new object[] { sWebURL, sDocLib, sItemID })[0];
        [SoapDocumentMethod(Ns + "/GetItemsMetadataFilterTaxSupport", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetItemsMetadataFilterTaxSupport(string url, string fileTypes, string pageSize, string pagingInfo, string orderBy, string sortAscending, string filterTerm, string termSetID, bool blnIncludeDescendents, string viewName, string showSubFolders, string sFieldName, string filterColumn, string filterValue, string keyFilters, string contentType, string contentTypeValue) => (string)this.Invoke("GetItemsMetadataFilterTaxSupport", new object[] { url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterTerm, termSetID, blnIncludeDescendents, viewName, showSubFolders, sFieldName, filterColumn, filterValue, keyFilters, contentType, contentTypeValue })[0];
        [SoapDocumentMethod(Ns + "/GetItemsWithGroupByMetadataSupport", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetItemsWithGroupByMetadataSupport(string url, string fileTypes, string pageSize, string pagingInfo, string orderBy, string sortAscending, string filterColumn, string filterValue, string viewName, string showSubFolders, bool getListItemAsStringNestedRecurrent, bool getItem, bool getProperties, bool calEvents, string idFilters, int returnCount, bool blnIncludeSchema, string keyFilters, string filterTermId, string termSetId) => (string)this.Invoke("GetItemsWithGroupByMetadataSupport", new object[] { url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, getListItemAsStringNestedRecurrent, getItem, getProperties, calEvents, idFilters, returnCount, blnIncludeSchema, keyFilters, filterTermId, termSetId })[0];
        [SoapDocumentMethod(Ns + "/GetItemsWithGroupBySupport", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetItemsWithGroupBySupport(string url, string fileTypes, string pageSize, string pagingInfo, string orderBy, string sortAscending, string filterColumn, string filterValue, string viewName, string showSubFolders, bool getListItemAsStringNestedRecurrent, bool getItem, bool getProperties, bool calEvents, string idFilters, int returnCount, bool blnIncludeSchema, string keyFilters) => (string)this.Invoke("GetItemsWithGroupBySupport", new object[] { url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, getListItemAsStringNestedRecurrent, getItem, getProperties, calEvents, idFilters, returnCount, blnIncludeSchema, keyFilters })[0];
        [SoapDocumentMethod(Ns + "/GetItemsWithMetadataFilter", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetItemsWithMetadataFilter(string url, string fileTypes, string pageSize, string pagingInfo, string orderBy, string sortAscending, string filterTerm, string termSetID, bool blnIncludeDescendents, string viewName, string showSubFolders, string sFieldName, string filterColumn, string filterValue, string keyFilters, string contentType, string contentTypeValue) => (string)this.Invoke("GetItemsWithMetadataFilter", new object[] { url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterTerm, termSetID, blnIncludeDescendents, viewName, showSubFolders, sFieldName, filterColumn, filterValue, keyFilters, contentType, contentTypeValue })[0];
        [SoapDocumentMethod(Ns + "/GetList", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetList(string sListName) => (string)this.Invoke("GetList", new object[] { sListName })[0];
        [SoapDocumentMethod(Ns + "/GetListChanges", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string[] GetListChanges(string listurl, string token) => (string[])this.Invoke("GetListChanges", new object[] { listurl, token })[0];
        [SoapDocumentMethod(Ns + "/GetListCompressed", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetListCompressed(string sListName) => (byte[])this.Invoke("GetListCompressed", new object[] { sListName })[0];
        [SoapDocumentMethod(Ns + "/GetListCompressedFromLocation", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetListCompressedFromLocation(string listurl) => (byte[])this.Invoke("GetListCompressedFromLocation", new object[] { listurl })[0];
        [SoapDocumentMethod(Ns + "/GetListDetailsFromFileName", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetListDetailsFromFileName(string sFileName) => (XmlNode)this.Invoke("GetListDetailsFromFileName", new object[] { sFileName })[0];
        [SoapDocumentMethod(Ns + "/GetListDetailsFromURL", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetListDetailsFromURL(string url) => (XmlNode)this.Invoke("GetListDetailsFromURL", new object[] { url })[0];
        [SoapDocumentMethod(Ns + "/GetListItem", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetListItem(string sWebID, string sDocumentLibraryName, string sUniqueID) => (XmlNode)this.Invoke("GetListItem", new object[] { sWebID, sDocumentLibraryName, sUniqueID })[0];
        [SoapDocumentMethod(Ns + "/GetListItemByID", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetListItemByID(string sWebID, string sDocumentLibraryName, string sID) => (XmlNode)this.Invoke("GetListItemByID", new object[] { sWebID, sDocumentLibraryName, sID })[0];
        [SoapDocumentMethod(Ns + "/GetListItemFromFileName", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetListItemFromFileName(string filename) => (XmlNode)this.Invoke("GetListItemFromFileName", new object[] { filename })[0];
        [SoapDocumentMethod(Ns + "/GetListItemFromFileNameWithSchema", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetListItemFromFileNameWithSchema(string sFileName) => (XmlNode)this.Invoke("GetListItemFromFileNameWithSchema", new object[] { sFileName })[0];
        [SoapDocumentMethod(Ns + "/GetListItemFromIDWithSchema", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetListItemFromIDWithSchema(string librarypath, string id) => (XmlNode)this.Invoke("GetListItemFromIDWithSchema", new object[] { librarypath, id })[0];
        [SoapDocumentMethod(Ns + "/GetListItemsFromFileNames", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetListItemsFromFileNames(string[] sFileNames) => (XmlNode)this.Invoke("GetListItemsFromFileNames", new object[] { sFileNames })[0];
        [SoapDocumentMethod(Ns + "/GetListNameFromURL", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetListNameFromURL(string Url) => (XmlNode)this.Invoke("GetListNameFromURL", new object[] { Url })[0];
        [SoapDocumentMethod(Ns + "/GetListViews", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetListViews(string Url, string LibraryName) => (XmlNode)this.Invoke("GetListViews", new object[] { Url, LibraryName })[0];
        [SoapDocumentMethod(Ns + "/getLocaleId", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public int getLocaleId() => (int)this.Invoke("getLocaleId", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/GetMachineName", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetMachineName() => (string)this.Invoke("GetMachineName", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/GetMetaDataNavigationNodes", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetMetaDataNavigationNodes(string sSiteID, string sWebID, string sListID) => (XmlNode)this.Invoke("GetMetaDataNavigationNodes", new object[] { sSiteID, sWebID, sListID })[0];
        [SoapDocumentMethod(Ns + "/GetMetaDataNavigationNodesFromURL", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetMetaDataNavigationNodesFromURL(string sURL) => (XmlNode)this.Invoke("GetMetaDataNavigationNodesFromURL", new object[] { sURL })[0];
        [SoapDocumentMethod(Ns + "/GetPDFPage", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetPDFPage(string sSite, string sFolderName, string sFileLeaf, int iPage) => (byte[])this.Invoke("GetPDFPage", new object[] { sSite, sFolderName, sFileLeaf, iPage })[0];
        [SoapDocumentMethod(Ns + "/GetPDFPreview", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetPDFPreview(string sSite, string sFolderName, string sFileLeaf) => (byte[])this.Invoke("GetPDFPreview", new object[] { sSite, sFolderName, sFileLeaf })[0];
        [SoapDocumentMethod(Ns + "/GetPersonalSites", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetPersonalSites() => (string)this.Invoke("GetPersonalSites", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/GetRecycleBinItems", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetRecycleBinItems(string url, string pageSize, string pagingInfo, string orderBy, string sortAscending, string view) => (string)this.Invoke("GetRecycleBinItems", new object[] { url, pageSize, pagingInfo, orderBy, sortAscending, view })[0];
        [SoapDocumentMethod(Ns + "/GetSavedSearches", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetSavedSearches() => (XmlNode)this.Invoke("GetSavedSearches", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/GetSearchMaskByName", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetSearchMaskByName(string maskName) => (XmlNode)this.Invoke("GetSearchMaskByName", new object[] { maskName })[0];
        [SoapDocumentMethod(Ns + "/GetSearchMasks", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetSearchMasks() => (XmlNode)this.Invoke("GetSearchMasks", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/GetServerConfig", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetServerConfig(string productCode) => (XmlNode)this.Invoke("GetServerConfig", new object[] { productCode })[0];
        [SoapDocumentMethod(Ns + "/GetSiteCollectionDetails", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetSiteCollectionDetails(System.Guid siteId) => (XmlNode)this.Invoke("GetSiteCollectionDetails", new object[] { siteId })[0];
        [SoapDocumentMethod(Ns + "/GetSiteCollectionFavorites", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetSiteCollectionFavorites(string sServerURL, string sFilter) => (XmlNode)this.Invoke("GetSiteCollectionFavorites", new object[] { sServerURL, sFilter })[0];
        [SoapDocumentMethod(Ns + "/GetSiteCollections", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetSiteCollections(string sServerURL) => (XmlNode)this.Invoke("GetSiteCollections", new object[] { sServerURL })[0];
        [SoapDocumentMethod(Ns + "/GetSiteCollectionsCache", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetSiteCollectionsCache(string sServerURL) => (XmlNode)this.Invoke("GetSiteCollectionsCache", new object[] { sServerURL })[0];
        [SoapDocumentMethod(Ns + "/GetSiteCollectionsCount", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetSiteCollectionsCount(string sServerURL) => (string)this.Invoke("GetSiteCollectionsCount", new object[] { sServerURL })[0];
        [SoapDocumentMethod(Ns + "/GetSiteCollectionsFiltered", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetSiteCollectionsFiltered(string sServerURL, string sFilter, string sURLFilter) => (XmlNode)this.Invoke("GetSiteCollectionsFiltered", new object[] { sServerURL, sFilter, sURLFilter })[0];
        [SoapDocumentMethod(Ns + "/GetSiteCollectionsFilteredCompressed", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetSiteCollectionsFilteredCompressed(string sServerURL, string sFilter, string sURLFilter) => (byte[])this.Invoke("GetSiteCollectionsFilteredCompressed", new object[] { sServerURL, sFilter, sURLFilter })[0];
        [SoapDocumentMethod(Ns + "/GetSiteCollectionsWithUserID", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetSiteCollectionsWithUserID(string sServerURL, string sUserID) => (XmlNode)this.Invoke("GetSiteCollectionsWithUserID", new object[] { sServerURL, sUserID })[0];
        [SoapDocumentMethod(Ns + "/GetSuggestedLocations", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetSuggestedLocations(string itemsXml) => (string)this.Invoke("GetSuggestedLocations", new object[] { itemsXml })[0];
        [SoapDocumentMethod(Ns + "/GetTerm", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetTerm(string sSiteID, string sWebID, string sServerURL, string sTermSetID, string sTermGUID) => (XmlNode)this.Invoke("GetTerm", new object[] { sSiteID, sWebID, sServerURL, sTermSetID, sTermGUID })[0];
        [SoapDocumentMethod(Ns + "/GetTermByAnchorId", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetTermByAnchorId(string sWebUrl, string sTermSetID, string sAnchorId) => (XmlNode)this.Invoke("GetTermByAnchorId", new object[] { sWebUrl, sTermSetID, sAnchorId })[0];
        [SoapDocumentMethod(Ns + "/GetTerms", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetTerms(string sSiteID, string sWebID, string sServerURL, string sTermSetID, string sListID, string sFilter, string sFieldName) => (XmlNode)this.Invoke("GetTerms", new object[] { sSiteID, sWebID, sServerURL, sTermSetID, sListID, sFilter, sFieldName })[0];
        [SoapDocumentMethod(Ns + "/GetTermSet", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetTermSet(string sWebURL, string sListName, string sFieldName) => (XmlNode)this.Invoke("GetTermSet", new object[] { sWebURL, sListName, sFieldName })[0];
        [SoapDocumentMethod(Ns + "/GetTermSetDetails", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetTermSetDetails(string sWebURL, string sListName, string sFieldName) => (XmlNode)this.Invoke("GetTermSetDetails", new object[] { sWebURL, sListName, sFieldName })[0];
        [SoapDocumentMethod(Ns + "/GetTermSetForIDs", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetTermSetForIDs(string sSiteID, string sWebID, string sListID, string sFieldName) => (XmlNode)this.Invoke("GetTermSetForIDs", new object[] { sSiteID, sWebID, sListID, sFieldName })[0];
        [SoapDocumentMethod(Ns + "/GetTermSetsForList", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetTermSetsForList(string weburl, string listname) => (XmlNode)this.Invoke("GetTermSetsForList", new object[] { weburl, listname })[0];
        [SoapDocumentMethod(Ns + "/GetUrlFromDocId", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetUrlFromDocId(string documentid) => (string)this.Invoke("GetUrlFromDocId", new object[] { documentid })[0];
        [SoapDocumentMethod(Ns + "/GetUserForContext", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetUserForContext() => (string)this.Invoke("GetUserForContext", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/getUserRating", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public int getUserRating(string pathToFile) => (int)this.Invoke("getUserRating", new object[] { pathToFile })[0];
        [SoapDocumentMethod(Ns + "/GetValidSites", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetValidSites(string sThisServer) => (XmlNode)this.Invoke("GetValidSites", new object[] { sThisServer })[0];
        [SoapDocumentMethod(Ns + "/GetValidSitesGUID", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetValidSitesGUID(string sSiteID, string sServerURL) => (XmlNode)this.Invoke("GetValidSitesGUID", new object[] { sSiteID, sServerURL })[0];
        [SoapDocumentMethod(Ns + "/GetValidSitesGUIDFromChangeLog", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetValidSitesGUIDFromChangeLog(string sSiteID, string sServerURL, string sLastChangeToken) => (XmlNode)this.Invoke("GetValidSitesGUIDFromChangeLog", new object[] { sSiteID, sServerURL, sLastChangeToken })[0];
        [SoapDocumentMethod(Ns + "/GetValidSitesGUIDFromCurrentSite", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetValidSitesGUIDFromCurrentSite(string sSiteID, string sServerURL) => (XmlNode)this.Invoke("GetValidSitesGUIDFromCurrentSite", new object[] { sSiteID, sServerURL })[0];
        [SoapDocumentMethod(Ns + "/GetValidSitesStructured", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetValidSitesStructured(string sThisServer) => (XmlNode)this.Invoke("GetValidSitesStructured", new object[] { sThisServer })[0];
        [SoapDocumentMethod(Ns + "/GetValidSitesWithFormsAuth", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetValidSitesWithFormsAuth(string sThisServer, string sUser, string sPassword) => (XmlNode)this.Invoke("GetValidSitesWithFormsAuth", new object[] { sThisServer, sUser, sPassword })[0];
        [SoapDocumentMethod(Ns + "/GetVersionData", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetVersionData(string pathToFile) => (XmlNode)this.Invoke("GetVersionData", new object[] { pathToFile })[0];
        [SoapDocumentMethod(Ns + "/GetVersionFromFileName", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public byte[] GetVersionFromFileName(string filePath, string version) => (byte[])this.Invoke("GetVersionFromFileName", new object[] { filePath, version })[0];
        [SoapDocumentMethod(Ns + "/GetVersions", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string[] GetVersions(string pathToFile) => (string[])this.Invoke("GetVersions", new object[] { pathToFile })[0];
        [SoapDocumentMethod(Ns + "/GetViews", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetViews(string Site, string ListsName) => (XmlNode)this.Invoke("GetViews", new object[] { Site, ListsName })[0];
        [SoapDocumentMethod(Ns + "/GetWebAppProperty", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string GetWebAppProperty(string siteUrl, string propertykey) => (string)this.Invoke("GetWebAppProperty", new object[] { siteUrl, propertykey })[0];
        [SoapDocumentMethod(Ns + "/GetWebChanges", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetWebChanges(string sSiteID, string sWebID, string sServerURL, string sLastChangeToken) => (XmlNode)this.Invoke("GetWebChanges", new object[] { sSiteID, sWebID, sServerURL, sLastChangeToken })[0];
        [SoapDocumentMethod(Ns + "/GetWebCultureID", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public int GetWebCultureID(string webUrl) => (int)this.Invoke("GetWebCultureID", new object[] { webUrl })[0];
        [SoapDocumentMethod(Ns + "/GetWebDetailsFromId", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetWebDetailsFromId(string webId) => (XmlNode)this.Invoke("GetWebDetailsFromId", new object[] { webId })[0];
        [SoapDocumentMethod(Ns + "/GetWebDetailsFromURL", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode GetWebDetailsFromURL(string sWebUrl) => (XmlNode)this.Invoke("GetWebDetailsFromURL", new object[] { sWebUrl })[0];
        [SoapDocumentMethod(Ns + "/ImportFile", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public bool ImportFile(string sWebURL, string sListName, string sPath, string sFileName) => (bool)this.Invoke("ImportFile", new object[] { sWebURL, sListName, sPath, sFileName })[0];
        [SoapDocumentMethod(Ns + "/ImportWithVersions", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string ImportWithVersions(byte[] importFile, string sDestinationWeb, string sDestinationFolderURL, string sDestinationFile, bool blnOverWrite) => (string)this.Invoke("ImportWithVersions", new object[] { importFile, sDestinationWeb, sDestinationFolderURL, sDestinationFile, blnOverWrite })[0];
        [SoapDocumentMethod(Ns + "/IsFarmLicensed", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public bool IsFarmLicensed(string sFarmID, string sContext, out XmlNode xmlReason) { object[] results = this.Invoke("IsFarmLicensed", new object[] { sFarmID, sContext }); xmlReason = (XmlNode)results[1]; return (bool)results[0]; }
        [SoapDocumentMethod(Ns + "/IsMOSS", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public bool IsMOSS() => (bool)this.Invoke("IsMOSS", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/Move", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string Move(string sSourceWeb, string sSourceDocLib, string sSourceFile, string sDestinationWeb, string sDestinationDocLib, string sDestinationFile, bool blnOverWrite) => (string)this.Invoke("Move", new object[] { sSourceWeb, sSourceDocLib, sSourceFile, sDestinationWeb, sDestinationDocLib, sDestinationFile, blnOverWrite })[0];
        [SoapDocumentMethod(Ns + "/MoveFileWithVersions", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public bool MoveFileWithVersions(string sSourceWebURL, string sDestinationWebURL, string srcDocLib, string destDocLib, string sFileURL) => (bool)this.Invoke("MoveFileWithVersions", new object[] { sSourceWebURL, sDestinationWebURL, srcDocLib, destDocLib, sFileURL })[0];
        [SoapDocumentMethod(Ns + "/MoveMultipleFiles", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string MoveMultipleFiles(string sSourceWeb, string sSourceDocLib, string sSourceFiles, string sDestinationWeb, string sDestinationDocLib, string sDestinationFiles, bool blnOverWrite) => (string)this.Invoke("MoveMultipleFiles", new object[] { sSourceWeb, sSourceDocLib, sSourceFiles, sDestinationWeb, sDestinationDocLib, sDestinationFiles, blnOverWrite })[0];
        [SoapDocumentMethod(Ns + "/PutFileOnHold", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string PutFileOnHold(string fileName, string holdComment, int holdID, string holdListURL) => (string)this.Invoke("PutFileOnHold", new object[] { fileName, holdComment, holdID, holdListURL })[0];
        [SoapDocumentMethod(Ns + "/QueryBDC", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public System.Data.DataSet QueryBDC(string sLOBInstanceName, string sEntity, string sQueryString, string sFieldName, string sFinderName) => (System.Data.DataSet)this.Invoke("QueryBDC", new object[] { sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName })[0];
        [SoapDocumentMethod(Ns + "/QueryBDCMultipleFilters", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public System.Data.DataSet QueryBDCMultipleFilters(string sLOBInstanceName, string sEntity, string sFinderFiltersWithValues) => (System.Data.DataSet)this.Invoke("QueryBDCMultipleFilters", new object[] { sLOBInstanceName, sEntity, sFinderFiltersWithValues })[0];
        [SoapDocumentMethod(Ns + "/RemoveExemption", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string RemoveExemption(string fileName) => (string)this.Invoke("RemoveExemption", new object[] { fileName })[0];
        [SoapDocumentMethod(Ns + "/RenameFolder", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode RenameFolder(string folderUrl, string name) => (XmlNode)this.Invoke("RenameFolder", new object[] { folderUrl, name })[0];
        [SoapDocumentMethod(Ns + "/RestoreFiles", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string RestoreFiles(string url, string[] filePaths) => (string)this.Invoke("RestoreFiles", new object[] { url, filePaths })[0];
        [SoapDocumentMethod(Ns + "/RestoreRecycleBinItems", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string RestoreRecycleBinItems(string url, string[] itemIds, string pageSize, string pagingInfo, string orderBy, string sortAscending, string view) => (string)this.Invoke("RestoreRecycleBinItems", new object[] { url, itemIds, pageSize, pagingInfo, orderBy, sortAscending, view })[0];
        [SoapDocumentMethod(Ns + "/SaveFavourites", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode SaveFavourites(XmlNode xmlFavorites) => (XmlNode)this.Invoke("SaveFavourites", new object[] { xmlFavorites })[0];
        [SoapDocumentMethod(Ns + "/searchSharePoint", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode searchSharePoint(string siteURL, string sql) => (XmlNode)this.Invoke("searchSharePoint", new object[] { siteURL, sql })[0];
        [SoapDocumentMethod(Ns + "/searchSharePoint2", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode searchSharePoint2(string siteURL, string sql, string trimDuplicates, string enableStemming) => (XmlNode)this.Invoke("searchSharePoint2", new object[] { siteURL, sql, trimDuplicates, enableStemming })[0];
        [SoapDocumentMethod(Ns + "/searchSharePoint2Paged", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode searchSharePoint2Paged(string siteURL, string sql, string trimDuplicates, string enableStemming, int start, int count) => (XmlNode)this.Invoke("searchSharePoint2Paged", new object[] { siteURL, sql, trimDuplicates, enableStemming, start, count })[0];
        [SoapDocumentMethod(Ns + "/searchSharePointKeyword", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode searchSharePointKeyword(string siteURL, string sKeywords, int nStart, int nMaxResults) => (XmlNode)this.Invoke("searchSharePointKeyword", new object[] { siteURL, sKeywords, nStart, nMaxResults })[0];
        [SoapDocumentMethod(Ns + "/searchSharePointLocations", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode searchSharePointLocations(string siteURL, string sKeywords, string sLocations) => (XmlNode)this.Invoke("searchSharePointLocations", new object[] { siteURL, sKeywords, sLocations })[0];
        [SoapDocumentMethod(Ns + "/searchSharePointPaged", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode searchSharePointPaged(string siteURL, string sql, int nStart, int nMaxResults) => (XmlNode)this.Invoke("searchSharePointPaged", new object[] { siteURL, sql, nStart, nMaxResults })[0];
        [SoapDocumentMethod(Ns + "/searchSharePointSQL", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode searchSharePointSQL(string siteURL, string sql, int nRowCount) => (XmlNode)this.Invoke("searchSharePointSQL", new object[] { siteURL, sql, nRowCount })[0];
        [SoapDocumentMethod(Ns + "/searchSharePointWithRefiners", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode searchSharePointWithRefiners(string siteURL, string sql, string trimDuplicates, string enableStemming, int start, int count, string refiners, string refinertoken) => (XmlNode)this.Invoke("searchSharePointWithRefiners", new object[] { siteURL, sql, trimDuplicates, enableStemming, start, count, refiners, refinertoken })[0];
        [SoapDocumentMethod(Ns + "/searchSharePointWithRefinersAndSorting", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode searchSharePointWithRefinersAndSorting(string siteURL, string sql, string trimDuplicates, string enableStemming, int start, int count, string refiners, string refinertoken, string sort) => (XmlNode)this.Invoke("searchSharePointWithRefinersAndSorting", new object[] { siteURL, sql, trimDuplicates, enableStemming, start, count, refiners, refinertoken, sort })[0];
        [SoapDocumentMethod(Ns + "/searchSharePointWithRefinersAndSortingLocation", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode searchSharePointWithRefinersAndSortingLocation(string siteURL, string sql, string trimDuplicates, string enableStemming, int start, int count, string refiners, string refinertoken, string sort, string location) => (XmlNode)this.Invoke("searchSharePointWithRefinersAndSortingLocation", new object[] { siteURL, sql, trimDuplicates, enableStemming, start, count, refiners, refinertoken, sort, location })[0];
        [SoapDocumentMethod(Ns + "/SetEDLSForFile", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string SetEDLSForFile(string filepath) => (string)this.Invoke("SetEDLSForFile", new object[] { filepath })[0];
        [SoapDocumentMethod(Ns + "/SetFileProperties", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode SetFileProperties(string ListName, XmlNode xmlPropertyUpdates, string webID, string itemID, bool checkIn) => (XmlNode)this.Invoke("SetFileProperties", new object[] { ListName, xmlPropertyUpdates, webID, itemID, checkIn })[0];
        [SoapDocumentMethod(Ns + "/SetItemProperties", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode SetItemProperties(string ListName, XmlNode xmlPropertyUpdates, string webID, string itemID) => (XmlNode)this.Invoke("SetItemProperties", new object[] { ListName, xmlPropertyUpdates, webID, itemID })[0];
        [SoapDocumentMethod(Ns + "/SiteTreeQuery", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode SiteTreeQuery(string sThisServer, string sQuery, string sIncludeDocLibs) => (XmlNode)this.Invoke("SiteTreeQuery", new object[] { sThisServer, sQuery, sIncludeDocLibs })[0];
        [SoapDocumentMethod(Ns + "/SiteTreeQueryPaged", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode SiteTreeQueryPaged(string sThisServer, string sQuery, string sIncludeDocLibs, int startrow) => (XmlNode)this.Invoke("SiteTreeQueryPaged", new object[] { sThisServer, sQuery, sIncludeDocLibs, startrow })[0];
        [SoapDocumentMethod(Ns + "/SiteTreeQueryWithUniqueLibsPaged", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode SiteTreeQueryWithUniqueLibsPaged(string sThisServer, string sQuery, string sIncludeDocLibs, int startrow) => (XmlNode)this.Invoke("SiteTreeQueryWithUniqueLibsPaged", new object[] { sThisServer, sQuery, sIncludeDocLibs, startrow })[0];
        [SoapDocumentMethod(Ns + "/TakeFileOffHold", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string TakeFileOffHold(string fileName, string holdComment, int holdID, string holdListURL) => (string)this.Invoke("TakeFileOffHold", new object[] { fileName, holdComment, holdID, holdListURL })[0];
        [SoapDocumentMethod(Ns + "/UndeclareFileAsRecord", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string UndeclareFileAsRecord(string fileName) => (string)this.Invoke("UndeclareFileAsRecord", new object[] { fileName })[0];
        [SoapDocumentMethod(Ns + "/UpdateBDCIDProperty", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string UpdateBDCIDProperty(string sSiteURL, string sDocumentLibraryName, int sItemID, string sFieldName, string sID) => (string)this.Invoke("UpdateBDCIDProperty", new object[] { sSiteURL, sDocumentLibraryName, sItemID, sFieldName, sID })[0];
        [SoapDocumentMethod(Ns + "/UploadFile", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode UploadFile(byte[] FileData, string sListName, XmlNode xmlPropertyUpdates, string sFolderURL, string sFileURL, bool blnCompression) => (XmlNode)this.Invoke("UploadFile", new object[] { FileData, sListName, xmlPropertyUpdates, sFolderURL, sFileURL, blnCompression })[0];
        [SoapDocumentMethod(Ns + "/UploadFileCompressed", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode UploadFileCompressed(byte[] CompressedFileData, string sListName, XmlNode xmlPropertyUpdates, string sFolderGuid, string sFileURL) => (XmlNode)this.Invoke("UploadFileCompressed", new object[] { CompressedFileData, sListName, xmlPropertyUpdates, sFolderGuid, sFileURL })[0];
        [SoapDocumentMethod(Ns + "/UserHasGroupViewRightsForPeopleField", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public bool UserHasGroupViewRightsForPeopleField(string sWebURL, string sListName, string sFieldGUID) => (bool)this.Invoke("UserHasGroupViewRightsForPeopleField", new object[] { sWebURL, sListName, sFieldGUID })[0];
        [SoapDocumentMethod(Ns + "/ValidateItems", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public ValidateItemsArg ValidateItems(ValidateItemsArg arg) => (ValidateItemsArg)this.Invoke("ValidateItems", new object[] { arg })[0];
        [SoapDocumentMethod(Ns + "/ValidateTerms", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string[] ValidateTerms(string termsetid, string[] termids) => (string[])this.Invoke("ValidateTerms", new object[] { termsetid, termids })[0];
        [SoapDocumentMethod(Ns + "/Version", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public string Version() => (string)this.Invoke("Version", new object[] {})[0];
        [SoapDocumentMethod(Ns + "/WebQuery", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public XmlNode WebQuery(string sSiteID, string sWebID, string sQuery) => (XmlNode)this.Invoke("WebQuery", new object[] { sSiteID, sWebID, sQuery })[0];

        private void OnSiteTreeQueryWithUniqueLibsOperationCompleted(object arg) {
            if ((this.SiteTreeQueryWithUniqueLibsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.SiteTreeQueryWithUniqueLibsCompleted(this, new SiteTreeQueryWithUniqueLibsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        private bool IsLocalFileSystemWebService(string url) {
            if (((url == null) || (url == string.Empty))) {
                return false;
            }
            System.Uri wsUri = new System.Uri(url);
            return ((wsUri.Port >= 1024) && (string.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) == 0));
        }
    }
}

#pragma warning restore 1591
