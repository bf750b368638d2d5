/*
 * Declares the request-reply WCF contract for the DMF service. Every member is an operation
 * contract with no custom Name, so each method name and parameter name becomes part of the wire
 * format that generated clients bind to. Operations take strings, ints, bools, byte arrays, string
 * arrays, string dictionaries and XmlElement fragments. They return nothing, strings, bools, ints,
 * XmlElement, DataSet, DataTable, byte arrays or string dictionaries, so structured data travels
 * as XML or ADO.NET data rather than as typed data contracts. No operation is one-way and no
 * callback contract is declared, so each call waits for its reply or fault.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Collections.Generic;
    using System.ServiceModel;
    using System.Xml;

    /// <summary>
    /// The contract namespace qualifies every message element and the generated WSDL, so changing
    /// it breaks clients built against the current value.
    /// </summary>
    [ServiceContract(Namespace = "http://rallavik.com.au/localservices")]
    public interface IDMFService
    {
        /// <summary>
        /// Has the same name as the Task&lt;string&gt; operation on IDMFServiceAsync; this version
        /// blocks the caller until the string reply arrives.
        /// </summary>
        [OperationContract]
        string GetWebUrlFromUrl(string url);

        /// <summary>
        /// Returns nothing, so success only means the service answered; a failing service shows up
        /// on the client as a communication exception or fault.
        /// </summary>
        [OperationContract]
        void CheckReady();

        [OperationContract]
        string AddExemption(string url, string fileName);

        /// <summary>
        /// XmlElement results are untyped XML, so the contract fixes no schema and callers must
        /// parse the element themselves.
        /// </summary>
        [OperationContract]
        XmlElement AdvancedGetBDCFinders(string url, string sLOBInstanceName, string sEntity);

        /// <summary>
        /// A DataSet travels with its own schema, so the client gets typed tables without a
        /// separate data contract.
        /// </summary>
        [OperationContract]
        DataSet AdvancedQueryBDC(string url, string sLOBInstanceName, string sEntity, string sQueryString, string sFieldName, string sFinderName);

        [OperationContract]
        XmlElement CheckDuplicate(string weburl, string libraryid, string hashvalue);

        /// <summary>
        /// Differs from CheckDuplicate only by the columnname argument; the hash is supplied by the
        /// caller as a string.
        /// </summary>
        [OperationContract]
        XmlElement CheckDuplicateForColumn(string weburl, string libraryid, string columnname, string hashvalue);

        /// <summary>
        /// WCF rejects overloaded operation names unless each carries an explicit Name, which is
        /// why every check-in and check-out variant has its own method name.
        /// </summary>
        [OperationContract]
        string CheckInWithWebUrl(string URL, string uniqueId, string Comment, string webUrl);

        /// <summary>
        /// checkInType is a plain int, so the contract does not restrict which values a caller may
        /// send.
        /// </summary>
        [OperationContract]
        string CheckInWithTypeAndWebUrl(string URL, string uniqueId, string Comment, int checkInType, string webUrl);

        [OperationContract]
        string CheckInWithType(string URL, string uniqueId, string Comment, int checkInType);

        [OperationContract]
        string CheckOut(string URL, string uniqueId);

        [OperationContract]
        string CheckOutWithWebUrl(string URL, string uniqueId, string weburl);

        [OperationContract]
        string GetUrlFromDocId(string weburl, string documentid);

        /// <summary>
        /// Parameters are matched by name in the message, so renaming any of these ten breaks
        /// generated clients even when C# callers still compile; PropertyXml is a string here, not
        /// an XmlElement as in SetFileProperties.
        /// </summary>
        [OperationContract]
        string Copy(string SourceWeb, string SourceDocLib, string SourceFullFilePath, string SourceFileUniqueId, string DestinationWeb, string DestinationDocLib, string DestinationLibTitle, string DestinationFile, bool OverWrite, string PropertyXml);

        [OperationContract]
        string UnDeclareRecord(string webUrl, string fileUrl);

        [OperationContract]
        string DeclareRecord(string webUrl, string fileUrl);

        /// <summary>
        /// Chooses file or folder through isFolder, whereas DeleteFile and DeleteFolder fix the
        /// kind by name; all three report only a bool.
        /// </summary>
        [OperationContract]
        bool DeleteFileOrFolder(string webUrl, string url, bool isFolder);

        [OperationContract]
        bool DeleteFile(string webUrl, string fileUrl);

        [OperationContract]
        bool DeleteFolder(string webUrl, string folderUrl);

        /// <summary>
        /// Batch form: the files to delete go in as one XML element and the result comes back as
        /// XML.
        /// </summary>
        [OperationContract]
        XmlElement DeleteFilesAndFolders(string url, XmlElement files);

        [OperationContract]
        string DMFCustomAddDocLibWithQuickLaunch(string Site, string DocLibName, string DocLibDescr, string CustomTemplateTemplate, bool AddToQuickLaunch);

        [OperationContract]
        int EnsureUser(string WebUrl, string UserName);

        [OperationContract]
        XmlElement EnsureUsers(string url, XmlElement users);

        [OperationContract]
        int GetUserGroupId(string url, string groupName);

        /// <summary>
        /// Returns the whole export as one byte array, the same type ImportWithVersions accepts as
        /// importFile; both take a lite flag.
        /// </summary>
        [OperationContract]
        byte[] ExportWithVersions(string SourceWeb, string SourceFile, bool lite);

        [OperationContract]
        XmlElement FindUsersAndGroups(string webUrl, string filter);

        [OperationContract]
        XmlElement FindUsersByGroupId(string webUrl, int groupId, string filter, int principalType);

        [OperationContract]
        XmlElement GetContentTypesByUrl(string Site, string ListUrl, string listid, string itemId);

        [OperationContract]
        string GetCustomSearchPage(string url);

        [OperationContract]
        string GetDocumentInfo(string Site, string FolderName, string Leaf);

        [OperationContract]
        string GetDocumentInfoFromFileName(string FileName);

        [OperationContract]
        byte[] GetDocumentPreviewPaged(string Site, string FolderName, string Leaf, int Page);

        [OperationContract]
        byte[] GetEmailAttachment(string webUrl, string fileUrl, int index);

        [OperationContract]
        string GetEmailFromExchange(string url, string UserName);

        [OperationContract]
        byte[] GetEmailPreviewBytes(string webUrl, string fileUrl);

        /// <summary>
        /// pages is an out parameter, which WCF returns as an extra element of the reply, so one
        /// call yields both the bytes and the page count; unlike the non-lite variant it takes no
        /// page number.
        /// </summary>
        [OperationContract]
        byte[] GetLiteDocumentPreviewXpsPaged(string siteUrl, string folderWebRelativeUrl, string fileName, out int pages);

        [OperationContract]
        byte[] GetNonLiteDocumentPreviewXpsPaged(string siteUrl, string folderWebRelativeUrl, string fileName, int currentPage, out int pages);

        [OperationContract]
        byte[] GetDocumentPreviewXPSPaged(string Site, string FolderName, string Leaf, int currentpage, out int pages);

        [OperationContract]
        XmlElement GetFarmLicence(string url, string productCode);

        [OperationContract]
        XmlElement GetFavourites(string url);

        /// <summary>
        /// File contents travel as one buffered byte array, so the binding's message size and array
        /// length quotas cap how large a returned file can be.
        /// </summary>
        [OperationContract]
        byte[] GetFile(string Site, string FolderName, string Leaf, string uniqueId);

        [OperationContract]
        byte[] GetFileFromFilePath(string webUrl, string filePath);

        [OperationContract]
        XmlElement GetFolders(string url, string SiteID, string WebID, string DocumentLibraryID, string FolderURL, string FolderGUID, string FolderID);

        [OperationContract]
        byte[] GetImagePreview(string Site, string FolderName, string FileLeaf);

        [OperationContract]
        byte[] GetListCompressedFromLocation(string listurl, string weburl, string listid);

        [OperationContract]
        XmlElement GetListDetailsFromFileName(string url, string sFileName);

        [OperationContract]
        XmlElement GetListDetailsFromURL(string listUrl, bool useCache);

        [OperationContract]
        XmlElement GetListItem(string url, string sWebID, string sDocumentLibraryName, string sUniqueID);

        [OperationContract]
        XmlElement GetListItemByID(string url, string sWebID, string listId, string sDocumentLibraryName, string sID);

        /// <summary>
        /// This batch form takes the same sFileNames dictionary as GetListItemsFromPath but returns
        /// one string dictionary per result instead of XML; both collection types serialize as
        /// plain collections.
        /// </summary>
        [OperationContract]
        List<Dictionary<string, string>> GetLiteListItemsValuesFromPath(string url, Dictionary<string, string> sFileNames, string listId);

        [OperationContract]
        Dictionary<string, string> GetLiteListItemValuesFromPath(string url, string sFileName, string listId);

        [OperationContract]
        XmlElement GetListItemsFromPath(string url, Dictionary<string, string> sFileNames, string listId);

        [OperationContract]
        XmlElement GetListNameFromURL(string Url);

        /// <summary>
        /// The lower-case name is used as the wire operation name exactly as written, as with
        /// getUserRating, so clients must match its casing.
        /// </summary>
        [OperationContract]
        int getLocalId(string url);

        [OperationContract]
        XmlElement GetMetadataNavigationNodesFromURL(string listUrl, string listId);

        [OperationContract]
        byte[] GetPDFPreview(string Site, string FolderName, string Leaf);

        /// <summary>
        /// Paging, ordering and sort direction all arrive as strings, including sortAscending, so
        /// the contract does no type checking of them; RestoreRecycleBinItems and
        /// DeleteRecycleBinItems take the same five listing arguments after their ids.
        /// </summary>
        [OperationContract]
        string GetRecycleBinItems(string url, string pageSize, string pagingInfo, string orderBy, string sortAscending, string view);

        [OperationContract]
        string RestoreFiles(string url, string[] filePaths);

        [OperationContract]
        string RestoreRecycleBinItems(string url, string[] ids, string pageSize, string pagingInfo, string orderBy, string sortAscending, string view);

        [OperationContract]
        string DeleteRecycleBinItems(string url, string[] ids, string pageSize, string pagingInfo, string orderBy, string sortAscending, string view);

        [OperationContract]
        XmlElement GetServerConfig(string url);

        [OperationContract]
        string GetSiteCollectionsCount(string ServerURL);

        [OperationContract]
        int getUserRating(string pathToFile, string weburl);

        [OperationContract]
        XmlElement GetValidDocLibTemplates(string Site);

        [OperationContract]
        XmlElement GetValidSites(string sThisServer);

        [OperationContract]
        XmlElement GetValidSitesWithFormsAuth(string sThisServer, string sUser, string sPassword);

        [OperationContract]
        byte[] GetVersionFromFilePath(string filePath, string version);

        [OperationContract]
        XmlElement GetWebDetailsFromUrl(string url);

        [OperationContract]
        XmlElement GetWebDetails(string webUrl);

        [OperationContract]
        XmlElement GetFolderChangesForFolder(string SiteID, string WebID, string listid, string ServerURL, string LastChangeToken, string folderurl);

        [OperationContract]
        string ImportWithVersions(byte[] importFile, string DestinationWeb, string DestinationFolderURL, string DestinationFile, bool OverWrite, bool lite);

        [OperationContract]
        string Move(string SourceWeb, string SourceDocLib, string SourceFileFullPath, string DestinationWeb, string DestinationDocLib, string DestinationLibTitle, string DestinationFile, bool OverWrite, bool isOnSameLibrary, string PropertyXml);

        [OperationContract]
        string PutFileOnHold(string url, string fileName, string holdComment, int holdID, string holdListURL);

        [OperationContract]
        string RemoveExemption(string url, string fileName);

        [OperationContract]
        string GetAlternateURLList(string siteURL);

        [OperationContract]
        XmlElement searchSP2(string siteURL, string sql, bool trimDuplicates, bool enableStemming);

        [OperationContract]
        string SetEDLSForFile(string filepath);

        /// <summary>
        /// Same as SetItemProperties apart from the trailing checkIn flag; both take property
        /// updates as one XML element.
        /// </summary>
        [OperationContract]
        XmlElement SetFileProperties(string url, string ListName, XmlElement xmlPropertyUpdates, string webID, string itemID, bool checkIn);

        [OperationContract]
        string TakeFileOffHold(string url, string fileName, string holdComment, int holdID, string holdListURL);

        /// <summary>
        /// The whole file arrives in one message as a byte array next to a Compression flag, so
        /// message size quotas also limit uploads.
        /// </summary>
        [OperationContract]
        XmlElement UploadFile(byte[] FileData, string ListName, XmlElement xmlPropertyUpdates, string FolderURL, string sFileURL, bool Compression);

        /// <summary>
        /// Takes and returns the same dictionary-of-string-arrays type as arg.
        /// </summary>
        [OperationContract]
        Dictionary<string, string[]> ValidateLiteItems(string weburl, string url, Dictionary<string, string[]> arg, string filename);

        [OperationContract]
        string[] ValidateTerms(string url, string termsetid, string[] termids);

        [OperationContract]
        string Version(string url);

        /// <summary>
        ///     Gets the data from the Sharepoint AuditData
        ///     table, for the item at the specified itemUrl.
        /// </summary>
        /// <param name="itemUrl">The url for the item to get the audit information from.</param>
        [OperationContract]
        DataTable GetAuditInfoForSPFile(string itemUrl);

        [OperationContract]
        XmlElement SetItemProperties(string url, string ListName, XmlElement xmlPropertyUpdates, string webID, string itemID);

        [OperationContract]
        XmlElement GetVersionData(string fileurl);
    }
}
