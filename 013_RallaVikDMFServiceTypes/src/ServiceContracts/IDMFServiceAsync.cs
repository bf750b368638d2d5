namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using RallaVik.DMF.ServiceTypes.Identity;
    using RallaVik.DMF.ServiceTypes.Rest;

    using System;
    using System.Collections.Generic;
    using System.ServiceModel;
    using System.Threading.Tasks;

    [ServiceContract(Namespace = "http://rallavik.com.au/localservices")]
    public interface IDMFServiceAsync
    {
        #region Task based / Async methods

        /// <summary>
        /// For task-based operations WCF removes the Async suffix when it builds the operation
        /// name, so this operation is exposed as CreateUploadJob.
        /// </summary>
        [OperationContract]
        Task<UploadJobInfo> CreateUploadJobAsync(UploadJobCreationInfo creationinfo);

        [OperationContract]
        Task<UploadJobInfo> GetUploadJobAsync(Guid jobId);

        [OperationContract]
        Task CancelUploadJobAsync(Guid jobId);

        /// <summary>
        /// This contract also declares CheckReady and GetWebUrlFromUrl, like IDMFService; they do
        /// not clash because each contract has its own action names.
        /// </summary>
        [OperationContract]
        void CheckReady();

        [OperationContract]
        Task DownloadFile(string filePath, string localpath, Guid id);

        [OperationContract]
        Task DownloadFileVersion(string webUrl, string fileUrl, string localSavePath, string versionLabel, Guid callbackId);

        [OperationContract]
        Task<string> GetWebUrlFromUrl(string url);

        /// <summary>
        /// Subscribe and Unsubscribe are synchronous, unlike most operations here, so the caller is
        /// blocked until the service replies.
        /// </summary>
        [OperationContract]
        bool Subscribe();

        [OperationContract]
        bool Unsubscribe();

        [OperationContract]
        Task<bool> FolderHasDocumentSetContentType(string weburl, string fullfolderurl, string listId, string itemId);

        [OperationContract]
        Task<bool> FolderHasCustomFolderContentTypes(string weburl, string fullfolderurl, string listId, string itemId);

        [OperationContract]
        Task<bool> RootFolderHasDocumentSetContentType(string weburl, string listid);

        [OperationContract]
        Task<bool> RootFolderHasCustomFolderContentTypes(string weburl, string listid);

        [OperationContract]
        Task ClearLastSearch();

        [OperationContract]
        Task SignOutAsync(string path);

        /// <summary>
        /// A window handle is only meaningful on the same machine and desktop session. It is passed
        /// as a number across the service boundary so the sign-in prompt can use the client's
        /// window as its owner.
        /// </summary>
        [OperationContract]
        Task<AuthenticationResult> SwitchAccountAsync(string path, IntPtr parentWindow);

        [OperationContract]
        Task<AuthenticationResult> SignInAsync(string path);

        [OperationContract]
        Task<AuthenticationResult> SignInSilentAsync(string path);

        /// <summary>
        /// The scopes are passed straight through, so the token returned is limited to the scopes
        /// the caller lists.
        /// </summary>
        [OperationContract]
        Task<AuthenticationResult> AcquireTokenSilentAsync(string path, string[] scopes);

        [OperationContract]
        Task<string> DownloadFileFromCentralConfigurationLocationAsync(string relativeFilePath, string downloadLocation);

        [OperationContract]
        Task<bool> FileExistsAsync(string webUrl, string filePath);

        [OperationContract]
        Task RefreshLicencesAsync();

        [OperationContract]
        Task LogServerInfoAsync(string url);

        /// <summary>
        /// If the <paramref name="itemUrl" /> is hosted on a server which is connected to this computer via UNC path,
        /// asks Windows Explorer to open a paths directly, without launching DMF. Returns true if explorer accepts
        /// the path to navigate to, and false otherwise. If the item at the path is a file, the file will be opened
        /// by its respective program (e.g. Explorer, Word, Excel, etc.)
        /// </summary>
        /// <param name="itemUrl">The URL for the file or folder.</param>
        /// <returns>True if the path was accepted; otherwise false.</returns>
        [OperationContract]
        bool TryOpenWithUncPath(string itemUrl);

        /// <summary>
        /// Ensures that <paramref name="itemUrl" /> can be accessed
        /// via UNC path, and optionally updates the local cookie jar for this item.
        /// </summary>
        /// <param name="itemUrl">The URL for the file to check the cookies on.</param>
        [OperationContract]
        string EnsureUncPathAndCookies(string itemUrl);

        /// <summary>
        /// Ensures that the shell can access the <paramref name="itemUrl"/> via UNC path.
        /// </summary>
        /// <param name="itemUrl">URL to the library to set cookies for</param>
        [OperationContract]
        void SetAuthCookiesForShell(string itemUrl);
        #endregion Task based / Async methods

        #region AadUtilities

        [OperationContract]
        bool IsAadAuth(string path);

        [OperationContract]
        Task RefreshConfigurationDataAsync();

        [OperationContract]
        Task<bool> IsCentralConfigurationLocationValidAsync(string path);

        /// <summary>
        /// The list is identified only by Guid here, so the service has to find the list's web
        /// without a webUrl argument.
        /// </summary>
        [OperationContract]
        Task<bool> SaveViewAsync(string newViewName, string currentViewName, FilterInfo filterInfo, string[] columns, Guid listId);

        [OperationContract]
        Task<bool> DeleteViewAsync(string viewName, string webUrl, Guid listId);

        [OperationContract]
        Task<bool> RenameViewAsync(string newViewName, string currentViewName, string webUrl, Guid listId);

        [OperationContract]
        Task<List<ViewFieldInfo>> GetAvailableViewFieldsAsync(string webUrl, Guid listId);

        [OperationContract]
        Task<ContentTypeData> GetEmailContentTypeFromListAsync(string webUrl, Guid listId);

        [OperationContract]
        Task<bool> StandardizeEmailAsync(string webUrl, Guid listId, string filePath, ContentTypeData emailContentType);

        /// <summary>
        /// rowLimit bounds how many results come back; refinementFilters is passed through as text.
        /// </summary>
        [OperationContract]
        Task<List<SearchResult>> SearchTreeAsync(
            string webUrl, string queryText, string serverRelativeSearchUrl, int rowLimit, string refinementFilters);

        [OperationContract]
        Task<bool> CreateAlertAsync(string webUrl, AlertData alertData);

        [OperationContract]
        Task<List<ViewInfo>> GetFilteredViewsAsync(string webUrl, Guid listId);

        [OperationContract]
        Task<List<RetentionLabel>> GetAvailableRetentionLabelsAsync(string webUrl);

        [OperationContract]
        Task<string> GetSelectedRetentionLabelAsync(string webUrl, string fileOrFolderUrl, bool isFolder);

        [OperationContract]
        Task<string> SetRetentionLabelAsync(string webUrl, string fileOrFolderUrl, bool isFolder, RetentionLabelSetInfo setInfo);

        [OperationContract]
        Task<bool> IsLocationTeamsSharedLibraryRoot(string webUrl, string listUrl, Guid listId, string locationUrl);
        #endregion AadUtilities

        #region Restricted Access API
        /// <summary>
        /// Determines if the provided URL is a restricted URL and gathers information about
        /// the location.  Restricted access locations do not support any sort of web service
        /// access; the only supported capabilities are REST API calls and other client library
        /// (JSOM) access.  In addition, tenant scoped app permission grants and (likely)
        /// regular OAuth are also supported.
        /// </summary>
        /// <param name="url">The URL to test.</param>
        /// <returns>Restricted location information for the URL, or <c>null</c> if the URL is not restricted.</returns>
        [OperationContract]
        Task<RestrictedLocationInfo> GetRestrictedLocationInfo(string url);

        /// <summary>
        /// Gets all hub site IDs, using fallback mode when restricted site access mode is detected.
        /// </summary>
        /// <param name="webUrl">The URL of the site collection to gather hub IDs for</param>
        /// <param name="clearCache">True to clear the cache and re-acquire hub site IDs</param>
        /// <returns>List of hub site IDs for the site collection</returns>
        [OperationContract]
        Task<IList<HubSiteIdInfo>> GetAllHubSiteIdsAsync(string webUrl, bool clearCache);

        /// <summary>
        /// Gets all hub site IDs that are a child of the provided hub site, using fallback mode when restricted site access mode is detected.
        /// </summary>
        /// <param name="webUrl">The URL of the site collection to gather hub IDs for</param>
        /// <param name="parentHubSiteId">The parent hub site ID</param>
        /// <returns>List of all hub site IDs that are a child of the provided hub site</returns>
        [OperationContract]
        Task<IList<Guid>> GetAllChildHubSiteIdsAsync(string webUrl, Guid parentHubSiteId);
        #endregion

        #region Evaluation Licensing
        /// <summary>
        /// Evaluation licences are keyed by tenant and user ids. The product code narrows the
        /// lookup further in GetExistingEvaluationLicenseAsync.
        /// </summary>
        [OperationContract]
        Task<string> GetSpoLicenceAsync(Guid tenantId, string userLoginName);

        [OperationContract]
        Task<EvaluationLicense> GetExistingEvaluationLicenseAsync(
            Guid tenantId, Guid userId, string productCode);

        [OperationContract]
        Task<EvaluationLicense> RequestNewEvaluationLicenseAsync(EvaluationUser evaluationUser);

        [OperationContract]
        Task<bool> DoesValidEvaluationLicenseExistAsync();
        #endregion

        #region Local Favorites

        /// <summary>
        /// Gets the default path to use for the remote synch favorite location.
        /// </summary>
        /// <param name="serverPath">the path of the AAD configuration server, if it's available</param>
        /// <returns>the default remote configuration location</returns>
        [OperationContract]
        Task<string> GetDefaultSyncFavoriteLocationAsync(string serverPath = "");

        /// <summary>
        /// Checks if there are any local favorites in the local sync location.
        /// </summary>
        [OperationContract]
        Task<bool> LocalFavoritesExistAsync();

        /// <summary>
        /// Checks if there are any favorites in the remote sync location.
        /// </summary>
        [OperationContract]
        Task<bool> RemoteFavoritesExistAsync(string remoteSyncLocation);

        /// <summary>
        /// Checks if there are any favorites in the local or remote sync locations.
        /// </summary>
        [OperationContract]
        Task<bool> LocalAndRemoteFavoritesExistAsync(string remoteSyncLocation);

        /// <summary>
        /// Reset the local favorites by removing all of the favorites in the local sync
        /// location.  If a remote sync location is being used then after resetting the
        /// favorites a new list is created from the user's default view.
        /// </summary>
        /// <param name="purgeLocalFavorites">Whether to force removal of local favorites.  If set to true, the favorites will be removed even if another client has locked them (eg. because clean-up has already started on that client.)</param>
        [OperationContract]
        Task<bool> ResetLocalFavoritesAsync(bool purgeLocalFavorites, string remoteSyncLocation);

        /// <summary>
        /// Merges local and remote favorites into a single favorites list.
        /// </summary>
        [OperationContract]
        Task<bool> MergeLocalAndRemoteFavoritesAsync(string remoteSyncLocation);

        /// <summary>
        /// Restores favorites to their default (first run) state, or migrates favorites between local and remote
        /// files, based on current configuration information.
        /// </summary>
        [OperationContract]
        Task<bool> RestoreOrMigrateFavoritesAsync(bool isRemoteSyncEnabled, string remoteSyncLocation);

        /// <summary>
        /// Checks to see if the specified config file location is a valid sync location
        /// </summary>
        [OperationContract]
        Task<bool> IsFavoriteSyncLocationValidAsync(string remoteSyncLocation);
        #endregion

        #region Local Version History

        /// <summary>
        /// Gets the version information for a provided file.
        /// </summary>
        /// <param name="webUrl">The sites web url string.</param>
        /// <param name="fullFilePath">The full path to the file.</param>
        /// <returns>A list of FileVersionInformation objects containing the version details.</returns>
        [OperationContract]
        Task<IList<FileVersionInformation>> GetFileVersionsAsync(string webUrl, string fullFilePath);

        #endregion

        /// <summary>
        /// Create a Onedrive link for opening the given SharePoint file for editing.
        /// This uses the OneDrive API to get the 'web' url and add the 'doc2' action (to buypass preview page for OneDrive for Business).
        /// </summary>
        /// <param name="fileUrl">the url of the SharePoint file to be opened</param>
        /// <returns>the OneDrive link for editing the SharePoint file</returns>
        [OperationContract]
        Task<string> CreateOneDriveOpenLinkAsync(string fileUrl);
    }
}
