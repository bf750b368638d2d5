/*
 * Declares a WCF service contract, with no callback contract, that a service class must implement
 * and that callers reach through a channel or a proxy generated from its metadata. Each method
 * marked as an operation becomes one request and one reply, except a single one-way operation. Out
 * parameters come back in the same reply as the return value, and the argument objects the service
 * receives are deserialized copies, so changes it makes to them never reach the caller. Some
 * lookups declare typed faults that a client can catch by detail type. Four members carry no
 * operation attribute: an implementation must still define them, but they are not part of what
 * goes over the wire.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.ServiceModel;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.ServiceTypes.DataContracts;
using RallaVik.DMF.Types;

namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    #region Local WCF

    /// <summary>
    /// WCF calls the static GetKnownTypes method on KnownTypes to learn which concrete types may
    /// travel in this contract. Many parameters and returns are declared as interfaces or base
    /// types (ImvSPList, IDMFItemsCollection, miveRenArtifact), and the data contract serializer can
    /// only handle a runtime type that is on that list. A new concrete type passed through one of
    /// these must be added there, or the call fails when the message is serialized. The contract
    /// namespace is part of every message, so changing it cuts off clients built against the
    /// current one.
    /// </summary>
    [ServiceKnownType("GetKnownTypes", typeof(KnownTypes))]
    [ServiceContract(Namespace = "http://vendor.example/localservices")]
    public interface ILocalDMFServiceNoCallBack
    {
        #region Metadata navigation

        /// <summary>
        /// The term-set and term types returned by these calls are the same types the next two
        /// calls take as parents. A caller can therefore walk from a list to its term sets and down
        /// through the terms by feeding each reply back in. Only members that belong to the data
        /// contract survive each round trip.
        /// </summary>
        [OperationContract]
        MetadataNavigationFields GetMetadataNavigationFields(ImvSPList list);

        [OperationContract]
        List<miveRenTermSet> GetNavigationTermSets(ImvSPList list);

        [OperationContract]
        List<miveRenTerm> GetNavigationTermsFromTS(miveRenTermSet parentTermSet);

        [OperationContract]
        List<miveRenTerm> GetNavigationTerms(miveRenTerm parentTerm, miveRenTermSet parentTermSet);

        #endregion

        /// <summary>
        /// Declaring WebTimeOutFault lets the service throw FaultException&lt;WebTimeOutFault&gt;
        /// and have the client catch it by that type. Operations without this attribute cannot hand
        /// that detail back as a typed fault the client can catch.
        /// </summary>
        [OperationContract]
        [FaultContract(typeof(WebTimeOutFault))]
        List<miveRenFolder> GetSubFolders(string webUrl, Guid listId, string folderUrl, bool showAll);

        [OperationContract]
        [FaultContract(typeof(WebTimeOutFault))]
        List<miveRenFolder> GetSubFoldersFiltered(string webUrl, Guid listId, string folderUrl, string filter);

        [OperationContract]
        [FaultContract(typeof(WebTimeOutFault))]
        List<miveRenFolder> GetListFolders(ImvSPList list, bool showall);

        [OperationContract]
        [FaultContract(typeof(WebTimeOutFault))]
        List<miveRenFolder> GetListFoldersFiltered(ImvSPList list, string filter, string urlfilter);

        [OperationContract]
        IList<miveRenSite> GetSites(string webAppUrl);

        [OperationContract]
        IList<miveRenSite> GetSitesFiltered(string webAppUrl, string filter, string urlFilter);

        /// <summary>
        /// totalSites is an out parameter, so the service writes it and it travels back in the
        /// reply next to the list. Any value the caller holds before the call is not sent. This is
        /// the only site query here that returns both a page and a count in one round trip.
        /// </summary>
        [OperationContract]
        [FaultContract(typeof(WebTimeOutFault))]
        IList<miveRenSite> GetSitesUsingSearch(string serverUrl, bool showAll, string filter, out int totalSites);

        /// <summary>
        /// The count operations answer with a plain int and no list. A caller that needs both
        /// results and a count from them makes two calls.
        /// </summary>
        [OperationContract]
        int GetSitesCountForHub(string serverUrl, Guid hubSiteId, string filter);

        [OperationContract]
        [FaultContract(typeof(WebTimeOutFault))]
        IList<miveRenSite> GetSitesForHub(string serverUrl, Guid hubSiteId, bool showAll, string filter);

        [OperationContract]
        [FaultContract(typeof(WebTimeOutFault))]
        int GetSiteCountUsingSearch(string serverUrl, string filter);

        [OperationContract]
        Guid GetSiteCollectionId(string url);

        [OperationContract]
        bool CheckPathExistsUsingSearch(string serverUrl, string path);

        [OperationContract]
        List<miveRenList> GetWebLists(miveRenWeb parentWeb);

        [OperationContract]
        List<miveRenList> GetSiteLists(miveRenSite site);

        /// <summary>
        /// The result is declared with the base artifact type, so one list can hold instances of
        /// different derived types. Callers must check each element's runtime type before casting.
        /// </summary>
        [OperationContract]
        [FaultContract(typeof(WebTimeOutFault))]
        List<miveRenArtifact> GetSiteChildren(miveRenSite site, bool ignoreNodesToTrigger, bool getWebs, bool getLists);

        [OperationContract]
        miveRenSite GetSite(string siteUrl);

        [OperationContract]
        [FaultContract(typeof(WebTimeOutFault))]
        List<miveRenArtifact> GetSiteChildrenFiltered(miveRenSite site, string filter, string urlFilter, List<string> contentClassFilters);

        [OperationContract]
        [FaultContract(typeof(WebTimeOutFault))]
        List<miveRenArtifact> GetWebChildren(miveRenWeb parentWeb, bool ignoreNodesToTrigger, bool getWebs, bool getLists);

        [OperationContract]
        int GetWebChildCount(string webUrl);

        [OperationContract]
        List<miveRenArtifact> GetWebChildrenFiltered(miveRenWeb parentWeb, string filter, string urlFilter, List<string> contentClassFilters);

        /// <summary>
        /// This is the only operation that declares InvalidServerFault. isLiteServer is a nullable
        /// bool, so the request can carry true, false or no value, and an implementation must treat
        /// null as a case of its own.
        /// </summary>
        [OperationContract]
        [FaultContract(typeof(InvalidServerFault))]
        RallaVikLicence GetRallaVikLicence(List<string> licenceCodes, string farmUrl, bool refresh, bool? isLiteServer);

        /// <summary>
        /// Takes the same licence type that GetRallaVikLicence returns, so a caller can pass that
        /// reply straight back. The service then works on a new deserialized object, not the one it
        /// built earlier.
        /// </summary>
        [OperationContract]
        void ShowLicenseExpiringOrExpiredBalloon(List<string> licenseCodes, RallaVikLicence license);

        /// <summary>
        /// The method is declared void, but farmId comes back through an out parameter carried in
        /// the reply. Changes the service makes to item are not seen by the caller, because only
        /// out and ref values travel back.
        /// </summary>
        [OperationContract]
        void SetCurrentFarmId(SPFileItem item, out Guid farmId);

        [OperationContract]
        HttpStatusCode GetRootSiteHttpStatusCode(string serverUrl);

        /// <summary>
        /// Although it returns nothing, this is request-reply. The caller waits until the service
        /// method finishes or the binding's timeout elapses, and an exception in the service
        /// reaches the caller as a fault.
        /// </summary>
        [OperationContract]
        void DownloadFileSync(string filePath, string localpath, Guid id);

        [OperationContract]
        void ClearListViewCache(string listurl);

        [OperationContract]
        miveRenFolder GetFolderByServerRelativeUrl(string webUrl, string folderServerRelativeUrl);

        [OperationContract]
        miveRenFolder GeFolderById(string webUrl, Guid listId, int listItemId);

        [OperationContract]
        void CacheLiteWebForUrl(string weburl, string fullurl);

        [OperationContract]
        void CacheLiteWebUrl(string url);

        [OperationContract]
        void CacheLiteContentTypes(string webUrl, string listId);

        [OperationContract]
        void CacheLiteTermSets(string webUrl, string listId);

        /// <summary>
        /// The whole file content is carried in one reply and held in memory as a byte array on
        /// both sides. It must fit within the binding's received-message size limit.
        /// </summary>
        [OperationContract]
        byte[] GetFile(FileListItem currentItem);

        [OperationContract]
        WPFExtensions.Models.RecentRootVM GetRecents();

        /// <summary>
        /// The default of false for forceRefresh is a C# compile-time feature that applies only to
        /// calls made through this interface type. It is not part of the WCF contract, so a proxy
        /// generated from metadata sees it as an ordinary required parameter.
        /// </summary>
        [OperationContract]
        WPFExtensions.Models.FavouriteRootVM GetFavorites(bool forceRefresh = false);

        [OperationContract]
        List<miveRenSite> GetFavoriteSites(string webAppUrl);

        [OperationContract]
        WPFExtensions.Models.SearchVM GetLastSearch();

        /// <summary>
        /// The dictionary is rebuilt on the caller's side with new Server instances as keys. A
        /// lookup with the caller's own Server objects succeeds only if Server compares by value.
        /// </summary>
        [OperationContract]
        Dictionary<Server, RallaVikLicence> GetPEFServerLicences(List<Server> servers);

        [OperationContract]
        void OnPublishFavouriteUpdates();

        [OperationContract]
        void OnPublishRecentFiles(List<FileListItem> recentfiles);

        #region Favourites

        [OperationContract]
        void UpdateFavorites(WPFExtensions.Models.FavouriteRootVM favData, bool forceSave);

        /// <summary>
        /// These task-returning operations still make exactly one request and one reply. The bool
        /// is available only when the reply arrives, and a fault from the service surfaces as an
        /// exception when the caller awaits the task.
        /// </summary>
        [OperationContract]
        Task<bool> AddFavoriteItemOrGroupAsync(WPFExtensions.Models.TreeItemVM parentNode, WPFExtensions.Models.TreeItemVM itemToAdd);

        [OperationContract]
        Task<bool> RemoveFavoriteItemOrGroupAsync(WPFExtensions.Models.TreeItemVM parentNode, WPFExtensions.Models.TreeItemVM itemToRemove);

        [OperationContract]
        Task<bool> RenameFavoriteItemOrGroupAsync(WPFExtensions.Models.TreeItemVM parentNode, WPFExtensions.Models.TreeItemVM itemToRename, string newName);

        #endregion

        #region Recents

        [OperationContract]
        void AddRecentSearch(WPFExtensions.Models.SearchVM rec);

        [OperationContract]
        void SaveLastSearch(WPFExtensions.Models.SearchVM rec);

        /// <summary>
        /// Takes a SiteSearchResult, the element type returned by the site-tree searches below, and
        /// returns a TreeItemVM. That is the same type the favourite add, remove and rename
        /// operations take, so a search hit can be turned into a node those calls accept.
        /// </summary>
        [OperationContract]
        WPFExtensions.Models.TreeItemVM CreateSearchSiteTreeFavouriteItemVM(WPFExtensions.Windows.Dialogs.SiteSearchResult SiteSearchResult, string site, Server currentServer);

        [OperationContract]
        void SaveRecentTree(WPFExtensions.Models.RecentRootVM recentRootVm);

        [OperationContract]
        void AddRecentFile(RecentFileItem recentFile);

        [OperationContract]
        void UpdateRecentFiles(List<FileListItem> recentFiles);

        [OperationContract]
        void RecentFileRenamed(SPFileItem actualItem);

        [OperationContract]
        void DeleteRecentFile(RecentFileItem recentFile);

        /// <summary>
        /// This is the only one-way operation in the contract. The call returns once the message is
        /// handed to the transport, so the caller gets no reply, no sign that the work ran and no
        /// fault if the service throws. A one-way operation must return void and may have no out
        /// parameters.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        void DeleteRecentFiles(List<FileListItem> recentFiles);

        [OperationContract]
        WPFExtensions.Models.RecentFilesVM GetRecentFilesFromCache();

        [OperationContract]
        double GetProfilingControlContentMaxHeight();

        [OperationContract]
        bool SyncMaximumRecentFilesCount();

        #endregion

        #region Search SharePoint tree

        [OperationContract]
        List<WPFExtensions.Search.SearchMask> GetSearchMasks(string servername, Server server);

        [OperationContract]
        WPFExtensions.Search.SearchMask GetSearchMaskByName(string servername, string maskName);

        [OperationContract]
        WPFExtensions.Models.ServersVM GetSharePointTree();

        [OperationContract]
        void SaveSharePointTree(WPFExtensions.Models.ServersVM tree, bool saveToMemoryCache, bool saveToFileCache);

        [OperationContract]
        void NotifyServiceReady();

        [OperationContract]
        void SetSearchSiteTreeConfig(string serverPath, string configdata);

        [OperationContract]
        string GetSearchSiteTreeConfig(string serverPath);

        /// <summary>
        /// The sites go in as one string, but GetExcludedSiteCollections returns a
        /// List&lt;string&gt;. Any splitting into separate entries happens inside the
        /// implementation, and a caller cannot pass a list in.
        /// </summary>
        [OperationContract]
        void SetExcludedSiteCollections(string serverPath, string sites);

        [OperationContract]
        List<string> GetExcludedSiteCollections(string serverPath);

        /// <summary>
        /// The servers are sent as one string plus a message, while the matching getter returns a
        /// string-to-string dictionary. The shape changes between write and read in the same way as
        /// the site-collection pair above.
        /// </summary>
        [OperationContract]
        void SetExcludedServers(string serverPath, string servers, string message);

        [OperationContract]
        Dictionary<string, string> GetExcludedServers(string serverPath);

        #endregion

        /// <summary>
        /// XElement and XmlElement values travel as raw XML inside the message body rather than as
        /// data contracts. Their element structure is whatever the implementation builds, and the
        /// contract does not check it.
        /// </summary>
        [OperationContract]
        XElement GetServerCultureInfo(string path);

        [OperationContract]
        XElement GetWebsCultureInfo(string weburl);

        /// <summary>
        /// The value crosses as an unsigned 64-bit number, so any meaning given to its bits lives
        /// in the code on each side, not in the contract.
        /// </summary>
        [OperationContract]
        ulong GetEffectiveBasePermissionsRaw(string webUrl);

        [OperationContract]
        Guid GetTenantId(string tenantUrl);

        #region Add-In configuration

        [OperationContract]
        string GetPEFServerUrl();

        [OperationContract]
        void UpdatePredictiveEmailFilingServer(string predictiveEmailFilingServer);

        #endregion

        [OperationContract]
        IList<ViewInfo> GetListViews(string webUrl, string listUrl, bool useCache);

        [OperationContract]
        miveRenLiteList GetLiteList(string webUrl, Guid listId, Guid siteId);

        [OperationContract]
        XmlElement GetLiteListItemFromFilePath(string url, string sFileName, SPFileItem fileItem, Server server);

        [OperationContract]
        XmlElement GetLiteListItemFromFolderPath(string url, string sFolderUrl, string folderName, string listId);

        /// <summary>
        /// IsEntryIdInCache below takes the same entryId, subject and sentTime values and answers
        /// with a string, not a bool. The data contract serializer writes a DateTime with its Kind,
        /// so a local time and a UTC time for the same instant produce different values on the
        /// wire.
        /// </summary>
        [OperationContract]
        void UpdateEntryIdToCache(string entryId, string subject, DateTime sentTime, string operation, string saveOnSendOperation);

        [OperationContract]
        byte[] DownloadData(string fileUrl);

        [OperationContract]
        string IsEntryIdInCache(string entryId, string subject, DateTime sentTime);

        /// <summary>
        /// existingItems is sent as a copy. Items the service adds to it are seen by the caller
        /// only through the returned collection, never in the caller's original object.
        /// </summary>
        [OperationContract]
        IDMFItemsCollection GetLiteListItemsByGroupByName(IDMFItemsCollection existingItems, WPFExtensions.SPListFilter filter, WPFExtensions.GroupByItem groupExpanderDetails,
            int groupByCurrentPage, bool movePrevious, bool useCache);

        [OperationContract]
        IDMFItemsCollection GetRecycleBinItems(WPFExtensions.RecycledItemFilter filter);

        [OperationContract]
        string RestoreFiles(string url, string[] filePaths);

        /// <summary>
        /// Page size, paging info, sort order and direction arrive as strings rather than numbers
        /// or bools, so the contract does no type checking on them. Both recycle-bin operations
        /// answer with a string, not a collection.
        /// </summary>
        [OperationContract]
        string RestoreRecycleBinItems(string url, string[] ids, string pageSize, string pagingInfo, string orderBy, string sortAscending, string view);

        [OperationContract]
        string DeleteRecycleBinItems(string url, string[] ids, string pageSize, string pagingInfo, string orderBy, string sortAscending, string view);

        [OperationContract]
        IDMFItemsCollection GetLiteListItems(WPFExtensions.SPListFilter filter, bool useCache);

        /// <summary>
        /// Every search overload here returns the item collection and also writes a string through
        /// an out parameter, so one reply carries both.
        /// </summary>
        [OperationContract]
        IDMFItemsCollection SearchWithSortLocation(WPFExtensions.SearchFilter filter, string siteURL, string sql, bool trimDuplicates, bool enableStemming, int start, int count, string sort, string location, out string result);

        [OperationContract]
        IDMFItemsCollection SearchSPRefinersAndSortingLocation(WPFExtensions.SearchFilter filter, string siteURL, string sql, bool trimDuplicates, bool enableStemming, int start, int count, string refiners, string refinertoken, string sort, string location, out string result);

        [OperationContract]
        IDMFItemsCollection SearchClientOnly(WPFExtensions.SearchFilter currentFilter, string siteURL, string sql, int start, int count, string refiners, string refinertoken, string sort, string location, out string result);

        /// <summary>
        /// Unlike the SQL-based overloads, this variant takes no query string or duplicate and
        /// stemming flags. It reports the row total, whether that total is exact, and refiner data
        /// through three out parameters in the same reply.
        /// </summary>
        [OperationContract]
        IDMFItemsCollection SearchUsingREST(WPFExtensions.SearchFilter currentFilter, string siteURL, int start, int count, string refiners, string refinertoken, string sort, string location,
            out int totalrows, out bool istotalrowsexact, out List<ClientOnlyRefiner> refinerdata);

        /// <summary>
        /// Takes the filter, paging, refiner and sort arguments of SearchUsingREST, without
        /// location, but returns only a string.
        /// </summary>
        [OperationContract]
        string CreateRestSearchUri(WPFExtensions.SearchFilter currentFilter, string webUrl, int start, int count, string refiners, string refinerToken, string sort);

        [OperationContract]
        IDMFItemsCollection SearchSharePoint2(WPFExtensions.SearchFilter currentFilter, string siteURL, string sql, bool trimDuplicates, bool enableStemming, out string result);

        [OperationContract]
        IDMFItemsCollection SearchSharePoint2paged(WPFExtensions.SearchFilter currentFilter, string siteURL, string sql, bool trimDuplicates, bool enableStemming, int start, int count, out string result);

        [OperationContract]
        IDMFItemsCollection SearchSharePointWithRefiners(WPFExtensions.SearchFilter currentFilter, string siteURL, string sql, bool trimDuplicates, bool enableStemming, int start, int count,
            string refiners, string refinertoken, out string result);

        /// <summary>
        /// If the service cannot be reached, the caller gets a communication exception instead of a
        /// false result.
        /// </summary>
        [OperationContract]
        bool CheckReady();

        /// <summary>The service answers: true whenever the call gets through.</summary>
        [OperationContract]
        bool IsServiceRunning();

        [OperationContract]
        void Delete(FileListItem itemtodelete);

        [OperationContract]
        void WriteInformation(string message);

        [OperationContract]
        void UpdateLiteItem(string webUrl, Guid listId, int itemId, string propertyXml, bool handleCheckoutCheckin);

        [OperationContract]
        SPFileItem CreateFromFileName(Guid listid, string filename, string weburl,
            string serverRelativeUrl, Server server);

        [OperationContract]
        SPFileItem CreateFileFromUrl(string url);

        [OperationContract]
        SPFileItem CreateFromFilePath(string Url, string uniqueId, string webUrl, Guid listid);

        [OperationContract]
        Guid GetUniqueIdFromPath(string path, string webUrl);

        [OperationContract]
        int GetListItemIdFromPath(string path, string webUrl);

        [OperationContract]
        XmlElement GetListItemsFromSearchResults(string url, List<SPSearchResultItem> items);

        [OperationContract]
        SPFileItem CreateFolderFromPath(string Url, Server server, string listId, string itemId);

        [OperationContract]
        ItemWithList CreateItemAndListFromFilePath(string Url, string weburl, string uniqueId, string listId, Server server, Rest.List listfielddata);

        [OperationContract]
        ulong GetSiteEffectiveBasePermissions(string siteUrl);

        [OperationContract]
        byte[] GetThumbnail(string weburl, string filepath);

        [OperationContract]
        string GetWebUrlFromUrl(string url);

        [OperationContract]
        string GetAlternateURLList(string siteURL);

        [OperationContract]
        bool WebExists(string url);

        [OperationContract]
        void UpdateQat(string state, Guid instanceId);

        [OperationContract]
        bool HasChanges(string sitepath, Guid siteid, Guid webid, string lastchangetoken);

        [OperationContract]
        bool SiteCollectionHasChanges(string sitepath, Guid siteid, Guid webid, string lastchangetoken, string rootwebtoken);

        [OperationContract]
        bool ListHasFolderChanges(string sitepath, Guid siteid, Guid webid, Guid listid, string lastchangetoken);

        /// <summary>
        /// Change tokens pass as opaque strings. This check returns a result object, while the
        /// three checks above return a plain bool.
        /// </summary>
        [OperationContract]
        WPFExtensions.TreeView.TreeItemChangeResult FolderHasFolderChanges(string sitepath, Guid siteid, Guid webid, Guid listid, string lastchangetoken, string folderurl, bool checkChildren);

        [OperationContract]
        int GetListChildCount(WPFExtensions.Models.ListVM currentlist);

        /// <summary>
        /// startrow and the out totalrows let a caller request successive pages. SearchSiteTree
        /// below takes no start row and reports no total.
        /// </summary>
        [OperationContract]
        List<WPFExtensions.Windows.Dialogs.SiteSearchResult> SearchSiteTreePaged(string server, string querytext, bool includedoclibs, int startrow, out int totalrows);

        [OperationContract]
        List<WPFExtensions.Windows.Dialogs.SiteSearchResult> SearchSiteTree(string server, string querytext, bool includedoclibs);

        [OperationContract]
        List<WPFExtensions.Windows.Dialogs.SiteSearchResult> AdvancedSearchSiteTree(string server, string querytext, int startrow, out int totalrows);

        [OperationContract]
        int GetServerMajorVersion(string path);

        [OperationContract]
        List<SharePointArtifacts.TaxonomyTerm> GetExistingTerms(string listpath, string listid, int itemid, string fieldname);

        [OperationContract]
        void ExecuteCommand(WPFExtensions.Commands.RemoteCommand command);

        [OperationContract]
        string GetPEFLicenceDetails();

        [OperationContract]
        bool DoesValidCorporateEmailFilingLicenseExist();

        /// <summary>
        /// The nullable result gives three outcomes, so callers must handle null separately from
        /// false.
        /// </summary>
        [OperationContract]
        bool? HasFilingPermissions(string listOrFolderUrl, string listId, string itemId, bool isFolder);

        [OperationContract]
        WPFExtensions.TreeView.TreeViewMetadataNavigationSettings LiteListHasMetadataNavigation(ImvSPList list);
    

        [OperationContract]
        void ShowToastNotificationAboveSystemTray(string title, string message);

        [OperationContract]
        string AddEmailContentType(string webUrl);

        [OperationContract]
        string GetWopiFrameUrl(string webUrl, string serverRelativeFilePath);

        [OperationContract]
        bool FileExists(string webUrl, string url);
            
        [OperationContract]
        bool FileOrFolderExists(string webUrl, string url, bool isFolder);
            
        [OperationContract]
        bool IsPathValidLocation(string url, Server server);

        [OperationContract]
        string GetDocumentUrlFromDocId(string webUrl, string docId);

        [OperationContract]
        ulong UpdatePermissions(WPFExtensions.Models.TreeItemVM itemVM);

        /// <summary>
        /// This member, together with Subscribe, ThrowException and Unsubscribe below, has no
        /// OperationContract attribute, so WCF leaves all four out of the contract description.
        /// They do not appear in the metadata or a generated proxy, and a call to one of them
        /// through a channel built on this interface does not reach the service.
        /// </summary>
        void GetUpdates(IDMFItemsCollection filestocheck);

        [OperationContract]
        SPLiteUser GetCurrentUser(string webUrl);

        [OperationContract]
        SPLiteUser GetCurrentLiteUser(string webUrl);

        bool Subscribe();

        string ThrowException();

        bool Unsubscribe();
            
        [OperationContract]
        string GetLiteListDefaultViewName(string webUrl, string listid);

        /// <summary>
        /// Each folder check has a root-folder twin that takes only the web URL and list id,
        /// without a folder URL or item id.
        /// </summary>
        [OperationContract]
        bool FolderHasDocumentSetContentType(string weburl, string fullfolderurl, string listId, string itemId);
            
        [OperationContract]
        bool RootFolderHasDocumentSetContentType(string weburl, string listId);

        [OperationContract]
        bool FolderHasCustomFolderContentTypes(string weburl, string fullfolderurl, string listId, string itemId);

        [OperationContract]
        bool RootFolderHasCustomFolderContentTypes(string weburl, string listId);

        [OperationContract]
        bool HasFirstRunExperience();

        /// <summary>
        /// The extension is identified by its assembly-qualified type name. Renaming the type,
        /// moving its namespace or changing its assembly name changes the string callers must send.
        /// </summary>
        [OperationContract]
        bool IsExtensionLicensed(string assemblyQualifiedExtensionTypeName);

        #region Client side SharePoint

        [OperationContract]
        List<string> GetClientSideSiteCollectionsToIgnore(Server server);

        #endregion

        #region Rules

        [OperationContract]
        string GetCorporateRules(string corporateRulesFilePath);

        [OperationContract]
        void ClearCorporateRules(string corporateRulesFilePath);

        [OperationContract]
        string GetEmailFilingTagFromDocumentSetProperties(string documentSetUrl, string contentTypeName, string[] internalFieldNames, string separator);

        [OperationContract]
        bool RenameItem(string webUrl, Guid listId, int itemId, bool isFolder, string itemNewFullUrl);

        #endregion

        [OperationContract]
        List<string> GetAuthCookies(Uri uri);

        [OperationContract]
        string GetMatchedUrlFromRegexRule(Extensibility.Outlook.IMatchedRule matchedRule);

        [OperationContract]
        List<WPFExtensions.Models.TreeItemVM> GetItemsSharedWithMeFromAll365Servers(bool processOnlyFiles);

        /// <summary>
        /// The CopyMigrationInfo returned here is the same type GetSharePointOnlineCopyJobProgress
        /// takes, along with the source web URL. A caller keeps the create reply and passes it back
        /// when asking for progress.
        /// </summary>
        [OperationContract]
        Microsoft.SharePoint.Client.CopyMigrationInfo CreateSharePointOnlineCopyJob(string sourceWebUrl,
            List<string> sourceFileFullPaths, string destinationLibraryPath, bool isMoveMode,
            bool allowSchemaMismatch, bool allowSmallerVersionLimitOnDestination);

        [OperationContract]
        Microsoft.SharePoint.Client.CopyJobProgress GetSharePointOnlineCopyJobProgress(Microsoft.SharePoint.Client.CopyMigrationInfo copyMigrationInfo,
            string sourceWebUrl);

        /// <summary>
        /// Both conversions take a server and a web URL along with the value. A DateTime with Kind
        /// Local is written with its offset and turned into the receiving machine's local time when
        /// read, so each side should check Kind before comparing results.
        /// </summary>
        [OperationContract]
        DateTime LocalTimeToUtc(Server server, string webUrl, DateTime localDateTime);

        [OperationContract]
        DateTime UtcToLocalTime(Server server, string webUrl, DateTime utcDateTime);

        #region Jobs & Queues

        [OperationContract]
        bool IsFileTooLargeForPreview(string sitePath, string folderName, string fileName);

        [OperationContract]
        bool DoesFileExistInCentralConfiguration(string fileName);

        #endregion

        [OperationContract]
        string CreateSharingLink(string url, string itemId, string listId, SharingOptions sharingOptions, string peoplePickerInput);

        [OperationContract]
        SharingCapabilities GetSharingCapabilitiesForSite(string url, string itemId, string listId);

        [OperationContract]
        List<SharingLink> GetSharingLinks(string url, string itemId, string listId);

        [OperationContract]
        bool DeleteSharingLink(string url, string itemId, string listId, int linkKind, string shareId);

        #region Filters for Extended List View Rule

        [OperationContract]
        Task<List<WPFExtensions.FilterChoiceResult>> GetFilterChoicesAsync(SharePoint.Types.miveRenField field,
            IList<SharePoint.Types.miveRenField> fields, WPFExtensions.SPListFilter filter, ServiceTypes.Rest.ViewScope viewScope);

        #endregion

        [OperationContract]
        ServerBuildType GetServerBuildType(string url);

        #region REST

        [OperationContract]
        miveRenWeb GetLiteWeb(string webUrl);

        [OperationContract]
        miveRenLiteList GetLiteListByPath(string listPath);

        [OperationContract]
        miveRenFolder GetLiteFolderFromLiteList(miveRenLiteList list, string folderPath);

        [OperationContract]
        Rest.TaxonomyField GetTaxonomyField(string webUrl, Guid listId, Guid fieldId);

        [OperationContract]
        Rest.TaxonomySuggestionsResult GetTaxonomySuggestionsResult(string webUrl, string matchInfoJson);

        /// <summary>
        /// Returns plain int values, the same type as the lcid argument that the term-set and term
        /// calls below take.
        /// </summary>
        [OperationContract]
        IList<int> GetTaxonomyTermStoreStoreLanguages(string webUrl, Guid sspId);

        [OperationContract]
        Guid EnsureTaxonomyTerm(string label, string webUrl, Guid termSetId, Guid sspId, bool isKeyword);

        [OperationContract]
        IList<Rest.TaxonomyTerm> GetTermSetInfo(string webUrl, Guid termSetId, Guid sspId, int lcid);

        [OperationContract]
        Rest.TaxonomyTerm GetTermSetAnchorInfo(string webUrl, Guid termSetId, Guid sspId, Guid anchorId, int lcid);

        [OperationContract]
        IList<Rest.TaxonomyTerm> GetChildTermsInTermSet(string webUrl, Guid termSetId, Guid sspId, int lcid);

        [OperationContract]
        IList<Rest.TaxonomyTerm> GetTaxonomyChildTerms(string webUrl, Guid termSetId, Guid sspId, Guid currentTermId, bool isKeyword, int lcid);

        [OperationContract]
        Rest.TaxonomyTerm CreateTaxonomyItem(string webUrl, Guid sspId, Guid termSetId, Guid parentId, int parentType, string label, int lcid);

        [OperationContract]
        Guid GetListIdFromListItem(string webUrl, string fileOrFolderServerRelativePath, bool isFolder);

        #endregion

        [OperationContract]
        string GetLinkItemShortcutUrl(string webUrl, Guid listId, int itemId, bool isUrlLinkType);

        [OperationContract]
        int GetHubSitesCount(string webUrl, Guid parentHubSiteId, string filter, bool clearCache);

        [OperationContract]
        IList<Rest.HubSite> GetHubSites(string webUrl, Guid parentHubSiteId, string filter, bool showAll);

        [OperationContract]
        Rest.HubSite GetHubSiteById(string webUrl, Guid hubSiteId);

        [OperationContract]
        IList<Rest.HubSite> GetHubSitesByIds(string webUrl, IList<Guid> hubSiteIds);

        [OperationContract]
        Guid GetHubSiteId(string url);

        [OperationContract]
        int CreateNewFolder(string webUrl, string serverRelativeUrl);

        [OperationContract]
        int CreateNewFolderOrDocSet(string webUrl, string serverRelativeUrl, string contentTypeId, Guid listId);

        [OperationContract]
        bool FolderExists(string webUrl, string url);

        [OperationContract]
        IList<string> GetFileVersionLabels(string webUrl, string url);

        /// <summary>
        /// The reply is keyed by folder name, so a name repeated in folderNames can appear only
        /// once. The dictionary is rebuilt on the caller's side with the default comparer, so
        /// lookups there are case-sensitive whatever comparer the service used.
        /// </summary>
        [OperationContract]
        IDictionary<string, bool> FoldersAlreadyExist(string webUrl, string rootFolderUrl, IList<string> folderNames);

        [OperationContract]
        string GenerateRecentLocationName(string webUrl, string listUrl, string listTitle, string fullUrl);

        [OperationContract]
        Task ClearCachesAsync();

        [OperationContract]
        Task ClearSyncedFavoritesCacheAsync();

        [OperationContract]
        Task ClearServersAndStoreCacheAsync();

        [OperationContract]
        Task PersistCachesAsync();

        /// <summary>
        /// filter is a plain int. The null default for recentLocation, like any C# default, applies
        /// only to calls made through this interface type and not to generated proxies.
        /// </summary>
        [OperationContract]
        Task DeleteRecentFilesAndLocationsAsync(int filter, WPFExtensions.Models.TreeItemVM recentLocation = null);

        /// <summary>
        /// AddRecurringJob answers with a string, and RemoveRecurringJob takes a string job id.
        /// </summary>
        [OperationContract]
        string AddRecurringJob(RecurringJobInfo jobInfo);

        [OperationContract]
        void RemoveRecurringJob(string jobId);

        [OperationContract]
        bool DiscardCheckout(string webUrl, string fileUrl);

        // Operations the Outlook parts (016, 017, 024) call; their shapes are those the callers use.
        [OperationContract]
        void ApplyServerDetails();

        [OperationContract]
        XmlDocumentData CheckPefLicense();

        [OperationContract]
        string GetClientExactFileName();

        [OperationContract]
        string GetCorporateEmailFilingConfig();

        [OperationContract]
        string GetFilename(string fullUrl);

        [OperationContract]
        string GetNewEmailIdentifier();

        [OperationContract]
        XmlDocumentData GetPEFLicenseDetails();

        [OperationContract]
        string GetPredictedFilingRuleFilePath(string machineName);

        [OperationContract]
        XmlDocument GetShellCacheItem(string key);

        /// <summary>
        /// Like HasFilingPermissions, this returns a nullable bool, so null is a valid reply that
        /// callers must handle apart from false.
        /// </summary>
        [OperationContract]
        bool? GetUserHasFilingPermissions(string listUrl);

        [OperationContract]
        void ShowNotification(string message);
    }
    #endregion
}
