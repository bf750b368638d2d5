/*
 * Client-side proxy operations for a SOAP message service, where each remote operation has a
 * blocking method, two asynchronous overloads and a private completion handler. A blocking call
 * packs its arguments into an object array in parameter order, sends it through the inherited
 * Invoke under the operation's name, and casts the first returned element to the declared return
 * type. An asynchronous call creates its SendOrPostCallback once, keeps it in a field and reuses
 * it for every later call. When the call ends, that callback wraps the result in typed event args
 * and raises the matching Completed event, but only if a handler is attached.
 */
#pragma warning disable 1591

namespace RallaVik.SharePoint.WebServices.DMF.DMF {
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.ComponentModel;
    using System.Xml.Serialization;
    using System.Xml;
    using RallaVik.SharePoint.WebServices.Core;
    
    
    public partial class MessageServiceMOSS : mvSoapHttpClientProtocol {
        /// <summary>
        /// Completion events, one per asynchronous operation. A caller must subscribe before
        /// calling the matching Async method, because the completion handlers test the event for
        /// null and drop the outcome, including any Error, when nobody is listening. Events that
        /// differ only in letter case, such as getFolderDetailsCompleted and
        /// GetFolderDetailsCompleted, are separate members, so a handler must be attached to the
        /// exact one that matches the operation called.
        /// </summary>
        public event searchSharePointWithRefinersAndSortingCompletedEventHandler searchSharePointWithRefinersAndSortingCompleted;
        public event searchSharePointWithRefinersAndSortingLocationCompletedEventHandler searchSharePointWithRefinersAndSortingLocationCompleted;
        public event GetAlternateURLListCompletedEventHandler GetAlternateURLListCompleted;
        public event searchSharePoint2PagedCompletedEventHandler searchSharePoint2PagedCompleted;
        public event searchSharePoint2CompletedEventHandler searchSharePoint2Completed;
        public event getFolderDetailsCompletedEventHandler getFolderDetailsCompleted;
        public event GetFolderDetailsCompletedEventHandler GetFolderDetailsCompleted;
        public event GetFoldersFilteredCompletedEventHandler GetFoldersFilteredCompleted;
        public event GetFoldersWithUserIDCompletedEventHandler GetFoldersWithUserIDCompleted;
        public event AddFolderCompletedEventHandler AddFolderCompleted;
        public event GetCachedListsCompletedEventHandler GetCachedListsCompleted;
        public event GetValidSitesCompletedEventHandler GetValidSitesCompleted;
        public event GetValidSitesWithFormsAuthCompletedEventHandler GetValidSitesWithFormsAuthCompleted;
        public event AdvancedUpdateBDCIDPropertyCompletedEventHandler AdvancedUpdateBDCIDPropertyCompleted;
        public event GetPersonalSitesCompletedEventHandler GetPersonalSitesCompleted;
        public event WebQueryCompletedEventHandler WebQueryCompleted;
        public event searchSharePointCompletedEventHandler searchSharePointCompleted;
        public event searchSharePointSQLCompletedEventHandler searchSharePointSQLCompleted;
        public event searchSharePointLocationsCompletedEventHandler searchSharePointLocationsCompleted;
        public event searchSharePointPagedCompletedEventHandler searchSharePointPagedCompleted;
        public event searchSharePointKeywordCompletedEventHandler searchSharePointKeywordCompleted;
        public event GetSiteCollectionsCompressedCompletedEventHandler GetSiteCollectionsCompressedCompleted;
        public event GetSiteCollectionsCompletedEventHandler GetSiteCollectionsCompleted;
        public event GetSiteCollectionsWithUserIDCompletedEventHandler GetSiteCollectionsWithUserIDCompleted;
        public event GetSiteCollectionsFilteredWithUserIDCompletedEventHandler GetSiteCollectionsFilteredWithUserIDCompleted;
        public event GetSiteCollectionFavoritesCompletedEventHandler GetSiteCollectionFavoritesCompleted;
        public event GetSiteCollectionsFilteredCompressedCompletedEventHandler GetSiteCollectionsFilteredCompressedCompleted;
        public event GetSiteCollectionsFilteredCompletedEventHandler GetSiteCollectionsFilteredCompleted;
        public event GetColleaguesCompletedEventHandler GetColleaguesCompleted;
        public event QueryBDCCompletedEventHandler QueryBDCCompleted;
        public event UpdateBDCIDPropertyCompletedEventHandler UpdateBDCIDPropertyCompleted;
        public event GetChildrenOfCurrentWebFromSiteMapCompletedEventHandler GetChildrenOfCurrentWebFromSiteMapCompleted;
        public event QueryBDCMultipleFiltersCompletedEventHandler QueryBDCMultipleFiltersCompleted;
        public event GetSearchMaskByNameCompletedEventHandler GetSearchMaskByNameCompleted;
        public event GetSearchMasksCompletedEventHandler GetSearchMasksCompleted;
        public event GetSavedSearchesCompletedEventHandler GetSavedSearchesCompleted;
        public event GetDocumentPreviewPagedCompletedEventHandler GetDocumentPreviewPagedCompleted;
        public event GetDocumentPreviewXPSPagedCompletedEventHandler GetDocumentPreviewXPSPagedCompleted;
        public event GetDocumentPreviewXPSCompletedEventHandler GetDocumentPreviewXPSCompleted;
        public event GetDocumentPreviewCompletedEventHandler GetDocumentPreviewCompleted;
        public event GetPDFPageCompletedEventHandler GetPDFPageCompleted;
        public event GetPDFPreviewCompletedEventHandler GetPDFPreviewCompleted;
        public event GetListDetailsFromURLCompletedEventHandler GetListDetailsFromURLCompleted;
        public event GetEmailPreviewCompletedEventHandler GetEmailPreviewCompleted;
        public event GetEmailPreviewMHTMLCompletedEventHandler GetEmailPreviewMHTMLCompleted;
        public event GetEmailPreviewMHTMLWithHeaderCompletedEventHandler GetEmailPreviewMHTMLWithHeaderCompleted;
        public event GetEmailPreviewXPSCompletedEventHandler GetEmailPreviewXPSCompleted;
        public event GetEmailHeaderDetailsCompletedEventHandler GetEmailHeaderDetailsCompleted;
        public event GetEmailAttachmentCompletedEventHandler GetEmailAttachmentCompleted;
        public event GetFavouritesCompletedEventHandler GetFavouritesCompleted;
        public event GetMachineNameCompletedEventHandler GetMachineNameCompleted;
        public event GetFarmServersCompletedEventHandler GetFarmServersCompleted;
        public event SaveFavouritesCompletedEventHandler SaveFavouritesCompleted;
        public event GetItemsMetaDataCompletedEventHandler GetItemsMetaDataCompleted;
        public event CheckPtrCompletedEventHandler CheckPtrCompleted;
        public event GetDMFLogsCompletedEventHandler GetDMFLogsCompleted;
        public event getLocaleIdCompletedEventHandler getLocaleIdCompleted;
        public event GetAuditInfoForSPFileCompletedEventHandler GetAuditInfoForSPFileCompleted;
        public event GetAuditInfoAnyTypeCompletedEventHandler GetAuditInfoAnyTypeCompleted;
        public event GetAuditInfoCompletedEventHandler GetAuditInfoCompleted;
        public event DeleteFolderCompletedEventHandler DeleteFolderCompleted;
        public event RenameFolderCompletedEventHandler RenameFolderCompleted;
        public event ValidateItemsCompletedEventHandler ValidateItemsCompleted;
        public event GetItemsByPathOrIdCompletedEventHandler GetItemsByPathOrIdCompleted;
        public event GetSiteCollectionsCacheCompletedEventHandler GetSiteCollectionsCacheCompleted;
        public event ClearSiteCollectionsCacheCompletedEventHandler ClearSiteCollectionsCacheCompleted;
        public event GetWebDetailsFromIdCompletedEventHandler GetWebDetailsFromIdCompleted;
        public event GetSiteCollectionDetailsCompletedEventHandler GetSiteCollectionDetailsCompleted;
        public event GetWebDetailsFromURLCompletedEventHandler GetWebDetailsFromURLCompleted;
        public event GetListCompressedFromLocationCompletedEventHandler GetListCompressedFromLocationCompleted;
        public event GetListCompressedCompletedEventHandler GetListCompressedCompleted;
        public event GetListCompletedEventHandler GetListCompleted;
        public event GetChildrenOfCurrentWebCompressedCompletedEventHandler GetChildrenOfCurrentWebCompressedCompleted;
        public event CheckWebChangesCompletedEventHandler CheckWebChangesCompleted;
        public event GetListChangesCompletedEventHandler GetListChangesCompleted;
        public event GetChildrenOfCurrentWebCompletedEventHandler GetChildrenOfCurrentWebCompleted;
        public event GetFolderCompletedEventHandler GetFolderCompleted;
        public event GetFoldersCompletedEventHandler GetFoldersCompleted;
        public event GetFoldersTestCompletedEventHandler GetFoldersTestCompleted;
        public event ClearWebCacheCompletedEventHandler ClearWebCacheCompleted;
        public event FillWebCacheCompletedEventHandler FillWebCacheCompleted;
        public event AddSiteCollectionToCacheCompletedEventHandler AddSiteCollectionToCacheCompleted;
        public event GetChildrenOfCurrentWebFilteredCompletedEventHandler GetChildrenOfCurrentWebFilteredCompleted;
        public event HasWebChangedCompletedEventHandler HasWebChangedCompleted;
        public event GetFolderChangesForChildrenCompletedEventHandler GetFolderChangesForChildrenCompleted;
        public event GetFolderChangesForFolderCompletedEventHandler GetFolderChangesForFolderCompleted;
        public event GetChangesForSiteCompletedEventHandler GetChangesForSiteCompleted;
        public event GetChangesForSiteCollectionCompletedEventHandler GetChangesForSiteCollectionCompleted;
        public event GetWebChangesCompletedEventHandler GetWebChangesCompleted;
        public event CreateFolderCompletedEventHandler CreateFolderCompleted;
        public event CreateInnerFolderCompletedEventHandler CreateInnerFolderCompleted;
        public event GetChildrenOfCurrentWebWithUserIDCompletedEventHandler GetChildrenOfCurrentWebWithUserIDCompleted;
        public event ImportFileCompletedEventHandler ImportFileCompleted;
        public event MoveFileWithVersionsCompletedEventHandler MoveFileWithVersionsCompleted;
        public event GetEmailFromExchangeCompletedEventHandler GetEmailFromExchangeCompleted;
        public event GetEmailFromExchangeWithDomainCompletedEventHandler GetEmailFromExchangeWithDomainCompleted;
        public event GetSiteCollectionsCountCompletedEventHandler GetSiteCollectionsCountCompleted;
        public event GetUserForContextCompletedEventHandler GetUserForContextCompleted;
        public event GetCustomSearchPageCompletedEventHandler GetCustomSearchPageCompleted;
        public event UploadFileCompressedCompletedEventHandler UploadFileCompressedCompleted;
        public event GetVersionsCompletedEventHandler GetVersionsCompleted;
        public event GetBulkVersionsCompletedEventHandler GetBulkVersionsCompleted;
        public event GetVersionDataCompletedEventHandler GetVersionDataCompleted;
        public event GetServerConfigCompletedEventHandler GetServerConfigCompleted;
        public event GetFieldDetailsCompletedEventHandler GetFieldDetailsCompleted;
        public event GetFolderItemDetailsCompletedEventHandler GetFolderItemDetailsCompleted;
        public event UserHasGroupViewRightsForPeopleFieldCompletedEventHandler UserHasGroupViewRightsForPeopleFieldCompleted;
        public event FindUsersByGroupNameCompletedEventHandler FindUsersByGroupNameCompleted;
        public event FindUsersByGroupIDCompletedEventHandler FindUsersByGroupIDCompleted;
        public event FindUsersByGroupID2CompletedEventHandler FindUsersByGroupID2Completed;
        public event FindUsersAndGroupsCompletedEventHandler FindUsersAndGroupsCompleted;
        public event IsFarmLicensedCompletedEventHandler IsFarmLicensedCompleted;
        public event GetFarmLicenceCompletedEventHandler GetFarmLicenceCompleted;
        public event CheckLicencesForFarmCompletedEventHandler CheckLicencesForFarmCompleted;
        public event DMFCheckAuthenticationCompletedEventHandler DMFCheckAuthenticationCompleted;
        public event GetValidSitesStructuredCompletedEventHandler GetValidSitesStructuredCompleted;
        public event GetValidSitesGUIDCompletedEventHandler GetValidSitesGUIDCompleted;
        public event GetValidSitesGUIDFromCurrentSiteCompletedEventHandler GetValidSitesGUIDFromCurrentSiteCompleted;
        public event AdvancedGetDocLibsNFoldersInTreeCompletedEventHandler AdvancedGetDocLibsNFoldersInTreeCompleted;
        public event AdvancedGetDocLibsNFoldersCompletedEventHandler AdvancedGetDocLibsNFoldersCompleted;
        public event GetDocumentLibrariesAndFoldersCompletedEventHandler GetDocumentLibrariesAndFoldersCompleted;
        public event GetFilesInFolderCompletedEventHandler GetFilesInFolderCompleted;
        public event ContentTypeFieldsCompletedEventHandler ContentTypeFieldsCompleted;
        public event GetContentTypesForFolderCompletedEventHandler GetContentTypesForFolderCompleted;
        public event GetContentTypesCompletedEventHandler GetContentTypesCompleted;
        public event GetContentTypesByUrlCompletedEventHandler GetContentTypesByUrlCompleted;
        public event GetViewsCompletedEventHandler GetViewsCompleted;
        public event GetRecycleBinItemsCompletedEventHandler GetRecycleBinItemsCompleted;
        public event RestoreFilesCompletedEventHandler RestoreFilesCompleted;
        public event RestoreRecycleBinItemsCompletedEventHandler RestoreRecycleBinItemsCompleted;
        public event DeleteRecycleBinItemsCompletedEventHandler DeleteRecycleBinItemsCompleted;
        public event GetItemsWithSchemaCompletedEventHandler GetItemsWithSchemaCompleted;
        public event GetFilesCompletedEventHandler GetFilesCompleted;
        public event GetFilesInFolderWithViewCompletedEventHandler GetFilesInFolderWithViewCompleted;
        public event GetListNameFromURLCompletedEventHandler GetListNameFromURLCompleted;
        public event GetListViewsCompletedEventHandler GetListViewsCompleted;
        public event GetDocumentInfosFromFileNamesCompletedEventHandler GetDocumentInfosFromFileNamesCompleted;
        public event GetDocumentInfoFromFileNameCompletedEventHandler GetDocumentInfoFromFileNameCompleted;
        public event GetVersionFromFileNameCompletedEventHandler GetVersionFromFileNameCompleted;
        public event GetFileFromFileNameCompletedEventHandler GetFileFromFileNameCompleted;
        public event DeleteFilesAndFoldersCompletedEventHandler DeleteFilesAndFoldersCompleted;
        public event DeleteFileCompletedEventHandler DeleteFileCompleted;
        public event GetListDetailsFromFileNameCompletedEventHandler GetListDetailsFromFileNameCompleted;
        public event GetListItemFromIDWithSchemaCompletedEventHandler GetListItemFromIDWithSchemaCompleted;
        public event CheckDuplicateForColumnCompletedEventHandler CheckDuplicateForColumnCompleted;
        public event CheckDuplicateCompletedEventHandler CheckDuplicateCompleted;
        public event GetDocumentInfoCompletedEventHandler GetDocumentInfoCompleted;
        public event GetFileCompletedEventHandler GetFileCompleted;
        public event CheckOutCompletedEventHandler CheckOutCompleted;
        public event CheckIn2CompletedEventHandler CheckIn2Completed;
        public event CheckInCompletedEventHandler CheckInCompleted;
        public event DiscardCheckOutCompletedEventHandler DiscardCheckOutCompleted;
        public event SetEDLSForFileCompletedEventHandler SetEDLSForFileCompleted;
        public event CopyCompletedEventHandler CopyCompleted;
        public event ImportWithVersionsCompletedEventHandler ImportWithVersionsCompleted;
        public event ExportForMoveCompletedEventHandler ExportForMoveCompleted;
        public event ExportWithVersionsCompletedEventHandler ExportWithVersionsCompleted;
        public event ExportMultipleWithVersionsCompletedEventHandler ExportMultipleWithVersionsCompleted;
        public event ExportLocalWithVersionsCompletedEventHandler ExportLocalWithVersionsCompleted;
        public event MoveMultipleFilesCompletedEventHandler MoveMultipleFilesCompleted;
        public event MoveCompletedEventHandler MoveCompleted;
        public event GetValidSitesGUIDFromChangeLogCompletedEventHandler GetValidSitesGUIDFromChangeLogCompleted;
        public event VersionCompletedEventHandler VersionCompleted;
        public event GetWebAppPropertyCompletedEventHandler GetWebAppPropertyCompleted;
        public event ClearTreeCacheCompletedEventHandler ClearTreeCacheCompleted;
        public event EnsureUsersCompletedEventHandler EnsureUsersCompleted;
        public event EnsureUserCompletedEventHandler EnsureUserCompleted;
        public event IsMOSSCompletedEventHandler IsMOSSCompleted;

        /// <summary>
        /// Blocking search call that holds the calling thread until the reply arrives. The
        /// attribute binds it to the searchWithSort action URI with literal, wrapped encoding, so
        /// each parameter is sent as a child element of a request element named after the
        /// operation. Faults and transport errors come out of Invoke as exceptions, not as a return
        /// value.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/searchWithSort", RequestNamespace="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace="http://www.rallavik.com.au/DMF/MessageServer", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Xml.XmlNode searchWithSort(string siteURL, string sql, string trimDuplicates, string enableStemming, int startRow, int nRowCount, string sort) {
            // The array must follow the parameter list exactly, because values are matched to
            // message parts by position. For example, searchWithSort("a", "q", "true", "false",
            // 10, 25, "s") builds seven elements, with the boxed int 10 at index 4 and 25 at index
            // 5. trimDuplicates and enableStemming are sent as strings, so the service receives
            // whatever text is passed, not a bool.
            object[] results = this.Invoke("searchWithSort", new object[] {
                        siteURL,
                        sql,
                        trimDuplicates,
                        enableStemming,
                        startRow,
                        nRowCount,
                        sort});
            // The reply has one return part, so results[0] is the result. It is cast, not
            // converted: a null part gives null, and any type other than XmlNode throws
            // InvalidCastException.
            return ((System.Xml.XmlNode)(results[0]));
        }

        /// <summary>
        /// Forwards with a null user state. Without a state token, a Completed handler cannot tell
        /// two overlapping searchWithSort calls apart.
        /// </summary>
        public void searchWithSortAsync(string siteURL, string sql, string trimDuplicates, string enableStemming, int startRow, int nRowCount, string sort) {
            this.searchWithSortAsync(siteURL, sql, trimDuplicates, enableStemming, startRow, nRowCount, sort, null);
        }

        /// <summary>
        /// Starts the search without blocking. The callback delegate is built only on the first
        /// call and then reused, so repeated calls share one instance. userState is copied
        /// unchanged into the event args, and it is the only value that tells concurrent calls
        /// apart.
        /// </summary>
        public void searchWithSortAsync(string siteURL, string sql, string trimDuplicates, string enableStemming, int startRow, int nRowCount, string sort, object userState) {
            if ((this.searchWithSortOperationCompleted == null)) {
                this.searchWithSortOperationCompleted = new System.Threading.SendOrPostCallback(this.OnsearchWithSortOperationCompleted);
            }
            // Sends the same seven values in the same order as the blocking form. Both arrays must
            // be kept in step, because a mismatch would send a different request depending on
            // which form the caller picks.
            this.InvokeAsync("searchWithSort", new object[] {
                        siteURL,
                        sql,
                        trimDuplicates,
                        enableStemming,
                        startRow,
                        nRowCount,
                        sort}, this.searchWithSortOperationCompleted, userState);
        }

        /// <summary>
        /// Runs when an asynchronous searchWithSort finishes. It copies Results, Error, Cancelled
        /// and UserState into typed args, so subscribers read the XmlNode without indexing an
        /// object array. With no subscriber, the outcome is silently lost, including any error.
        /// </summary>
        private void OnsearchWithSortOperationCompleted(object arg) {
            if ((this.searchWithSortCompleted != null)) {
                // The cast relies on this method being registered as the InvokeAsync callback,
                // which supplies InvokeCompletedEventArgs. If it were registered anywhere else
                // with another argument type, this line would throw.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.searchWithSortCompleted(this, new searchWithSortCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <summary>
        /// One-argument operation whose request element carries a single child, sURL. The reply is
        /// returned as a raw XmlNode, so the caller has to walk the XML itself.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetListViewsFromURL", RequestNamespace="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace="http://www.rallavik.com.au/DMF/MessageServer", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Xml.XmlNode GetListViewsFromURL(string sURL) {
            // A one-element array, because the operation has one parameter. Adding a parameter
            // later means changing the method signature, this array and the asynchronous array
            // together.
            object[] results = this.Invoke("GetListViewsFromURL", new object[] {
                        sURL});
            // A direct cast of the single return part: a null reply gives null, and a part of any
            // other type throws.
            return ((System.Xml.XmlNode)(results[0]));
        }

        /// <summary>
        /// Passes a null user state, so overlapping GetListViewsFromURL calls can't be told apart
        /// in the handler.
        /// </summary>
        public void GetListViewsFromURLAsync(string sURL) {
            this.GetListViewsFromURLAsync(sURL, null);
        }

        /// <summary>
        /// Creates the callback field once and reuses it. The call then runs in the background, and
        /// userState comes back through the event args.
        /// </summary>
        public void GetListViewsFromURLAsync(string sURL, object userState) {
            if ((this.GetListViewsFromURLOperationCompleted == null)) {
                this.GetListViewsFromURLOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetListViewsFromURLOperationCompleted);
            }
            // Must carry sURL in the same position as the blocking form so both send an identical
            // request.
            this.InvokeAsync("GetListViewsFromURL", new object[] {
                        sURL}, this.GetListViewsFromURLOperationCompleted, userState);
        }

        /// <summary>
        /// Raises GetListViewsFromURLCompleted with the reply, error, cancel flag and user state.
        /// Nothing happens if no handler is attached.
        /// </summary>
        private void OnGetListViewsFromURLOperationCompleted(object arg) {
            if ((this.GetListViewsFromURLCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetListViewsFromURLCompleted(this, new GetListViewsFromURLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <summary>
        /// Same shape as searchWithSort plus a trailing location string, sent under its own action
        /// URI. The two operations aren't interchangeable, because the service tells them apart by
        /// action and by element count.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/searchWithSortLocation", RequestNamespace="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace="http://www.rallavik.com.au/DMF/MessageServer", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Xml.XmlNode searchWithSortLocation(string siteURL, string sql, string trimDuplicates, string enableStemming, int startRow, int nRowCount, string sort, string location) {
            // Eight positional values. location is last at index 7, after sort at index 6. For
            // example, startRow 0 and nRowCount 50 occupy indexes 4 and 5 as boxed ints.
            object[] results = this.Invoke("searchWithSortLocation", new object[] {
                        siteURL,
                        sql,
                        trimDuplicates,
                        enableStemming,
                        startRow,
                        nRowCount,
                        sort,
                        location});
            // The single return part is cast to XmlNode, so a null reply gives null rather than an
            // empty node.
            return ((System.Xml.XmlNode)(results[0]));
        }

        /// <summary>
        /// Passes a null user state, so overlapping searchWithSortLocation calls can't be told
        /// apart in the handler.
        /// </summary>
        public void searchWithSortLocationAsync(string siteURL, string sql, string trimDuplicates, string enableStemming, int startRow, int nRowCount, string sort, string location) {
            this.searchWithSortLocationAsync(siteURL, sql, trimDuplicates, enableStemming, startRow, nRowCount, sort, location, null);
        }

        /// <summary>
        /// Sets up this operation's own callback field the first time and then reuses it. A
        /// different delegate from searchWithSort keeps the two operations' completions on separate
        /// events.
        /// </summary>
        public void searchWithSortLocationAsync(string siteURL, string sql, string trimDuplicates, string enableStemming, int startRow, int nRowCount, string sort, string location, object userState) {
            if ((this.searchWithSortLocationOperationCompleted == null)) {
                this.searchWithSortLocationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnsearchWithSortLocationOperationCompleted);
            }
            // Same eight values and order as the blocking version. location must stay after sort
            // here too.
            this.InvokeAsync("searchWithSortLocation", new object[] {
                        siteURL,
                        sql,
                        trimDuplicates,
                        enableStemming,
                        startRow,
                        nRowCount,
                        sort,
                        location}, this.searchWithSortLocationOperationCompleted, userState);
        }

        /// <summary>
        /// Turns the finished call into a searchWithSortLocationCompleted event with typed args. If
        /// no handler is attached, the result and any error are discarded.
        /// </summary>
        private void OnsearchWithSortLocationOperationCompleted(object arg) {
            if ((this.searchWithSortLocationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.searchWithSortLocationCompleted(this, new searchWithSortLocationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <summary>
        /// Sends one site string and returns the reply as a raw XmlNode under the
        /// GetValidDocLibTemplates action.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetValidDocLibTemplates", RequestNamespace="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace="http://www.rallavik.com.au/DMF/MessageServer", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Xml.XmlNode GetValidDocLibTemplates(string sSite) {
            // A one-element argument array holding sSite; its position must match the single
            // message part.
            object[] results = this.Invoke("GetValidDocLibTemplates", new object[] {
                        sSite});
            // Cast of the single return part. A part of a type other than XmlNode throws
            // InvalidCastException.
            return ((System.Xml.XmlNode)(results[0]));
        }

        /// <summary>
        /// Uses a null user state, so this form suits callers that have only one request in flight
        /// at a time.
        /// </summary>
        public void GetValidDocLibTemplatesAsync(string sSite) {
            this.GetValidDocLibTemplatesAsync(sSite, null);
        }

        /// <summary>
        /// Builds the callback on first use and reuses it, then starts the call. userState returns
        /// unchanged in the event args.
        /// </summary>
        public void GetValidDocLibTemplatesAsync(string sSite, object userState) {
            if ((this.GetValidDocLibTemplatesOperationCompleted == null)) {
                this.GetValidDocLibTemplatesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetValidDocLibTemplatesOperationCompleted);
            }
            // Carries sSite exactly as the blocking form does.
            this.InvokeAsync("GetValidDocLibTemplates", new object[] {
                        sSite}, this.GetValidDocLibTemplatesOperationCompleted, userState);
        }

        /// <summary>
        /// Wraps the completion data into GetValidDocLibTemplatesCompletedEventArgs and raises the
        /// event. It does nothing if no handler is attached.
        /// </summary>
        private void OnGetValidDocLibTemplatesOperationCompleted(object arg) {
            if ((this.GetValidDocLibTemplatesCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetValidDocLibTemplatesCompleted(this, new GetValidDocLibTemplatesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <summary>
        /// Four-string operation that returns a string, not XML. The reply is whatever text the
        /// service places in its single return part.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/DMFCustomAddDocLib", RequestNamespace="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace="http://www.rallavik.com.au/DMF/MessageServer", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string DMFCustomAddDocLib(string sSite, string sDocLibName, string sDocLibDescr, string sCustomTemplateTemplate) {
            // Order here is site, name, description, then template. Swapping any two strings still
            // serialises without error but sends different values to the service.
            object[] results = this.Invoke("DMFCustomAddDocLib", new object[] {
                        sSite,
                        sDocLibName,
                        sDocLibDescr,
                        sCustomTemplateTemplate});
            // Cast to string. A null return part gives null, so callers need to check for it
            // before using the value.
            return ((string)(results[0]));
        }

        /// <summary>
        /// Passes a null user state, so overlapping DMFCustomAddDocLib calls can't be told apart in
        /// the handler.
        /// </summary>
        public void DMFCustomAddDocLibAsync(string sSite, string sDocLibName, string sDocLibDescr, string sCustomTemplateTemplate) {
            this.DMFCustomAddDocLibAsync(sSite, sDocLibName, sDocLibDescr, sCustomTemplateTemplate, null);
        }

        /// <summary>
        /// The callback delegate is created only when its field is still null, so every later call
        /// reuses it.
        /// </summary>
        public void DMFCustomAddDocLibAsync(string sSite, string sDocLibName, string sDocLibDescr, string sCustomTemplateTemplate, object userState) {
            if ((this.DMFCustomAddDocLibOperationCompleted == null)) {
                this.DMFCustomAddDocLibOperationCompleted = new System.Threading.SendOrPostCallback(this.OnDMFCustomAddDocLibOperationCompleted);
            }
            // The same four strings in the same order as the blocking call. Both arrays have to
            // change together.
            this.InvokeAsync("DMFCustomAddDocLib", new object[] {
                        sSite,
                        sDocLibName,
                        sDocLibDescr,
                        sCustomTemplateTemplate}, this.DMFCustomAddDocLibOperationCompleted, userState);
        }

        /// <summary>
        /// Raises DMFCustomAddDocLibCompleted with the string result, the error, the cancel flag
        /// and the user state. Without a subscriber, the outcome is dropped.
        /// </summary>
        private void OnDMFCustomAddDocLibOperationCompleted(object arg) {
            if ((this.DMFCustomAddDocLibCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.DMFCustomAddDocLibCompleted(this, new DMFCustomAddDocLibCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <summary>
        /// Like DMFCustomAddDocLib with a fifth, bool argument. XmlSerializer writes that bool as
        /// an xsd:boolean element ("true" or "false") rather than as free text.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/DMFCustomAddDocLibWithQuickLaunch", RequestNamespace="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace="http://www.rallavik.com.au/DMF/MessageServer", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string DMFCustomAddDocLibWithQuickLaunch(string sSite, string sDocLibName, string sDocLibDescr, string sCustomTemplateTemplate, bool blnAddToQuickLaunch) {
            // Five elements, with the bool boxed at index 4. For example, passing true adds a
            // boxed true after the template string.
            object[] results = this.Invoke("DMFCustomAddDocLibWithQuickLaunch", new object[] {
                        sSite,
                        sDocLibName,
                        sDocLibDescr,
                        sCustomTemplateTemplate,
                        blnAddToQuickLaunch});
            // The single return part is cast to string, so a null reply gives null.
            return ((string)(results[0]));
        }

        /// <summary>
        /// Passes a null user state, so overlapping calls of this operation can't be told apart in
        /// the handler.
        /// </summary>
        public void DMFCustomAddDocLibWithQuickLaunchAsync(string sSite, string sDocLibName, string sDocLibDescr, string sCustomTemplateTemplate, bool blnAddToQuickLaunch) {
            this.DMFCustomAddDocLibWithQuickLaunchAsync(sSite, sDocLibName, sDocLibDescr, sCustomTemplateTemplate, blnAddToQuickLaunch, null);
        }

        /// <summary>
        /// Lazily creates and then reuses this operation's callback. userState flows back through
        /// the event args.
        /// </summary>
        public void DMFCustomAddDocLibWithQuickLaunchAsync(string sSite, string sDocLibName, string sDocLibDescr, string sCustomTemplateTemplate, bool blnAddToQuickLaunch, object userState) {
            if ((this.DMFCustomAddDocLibWithQuickLaunchOperationCompleted == null)) {
                this.DMFCustomAddDocLibWithQuickLaunchOperationCompleted = new System.Threading.SendOrPostCallback(this.OnDMFCustomAddDocLibWithQuickLaunchOperationCompleted);
            }
            // Mirrors the blocking array, keeping blnAddToQuickLaunch last.
            this.InvokeAsync("DMFCustomAddDocLibWithQuickLaunch", new object[] {
                        sSite,
                        sDocLibName,
                        sDocLibDescr,
                        sCustomTemplateTemplate,
                        blnAddToQuickLaunch}, this.DMFCustomAddDocLibWithQuickLaunchOperationCompleted, userState);
        }

        /// <summary>
        /// Delivers the finished call as DMFCustomAddDocLibWithQuickLaunchCompleted. It does
        /// nothing if no handler is attached.
        /// </summary>
        private void OnDMFCustomAddDocLibWithQuickLaunchOperationCompleted(object arg) {
            if ((this.DMFCustomAddDocLibWithQuickLaunchCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.DMFCustomAddDocLibWithQuickLaunchCompleted(this, new DMFCustomAddDocLibWithQuickLaunchCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <summary>
        /// Takes one site URL and returns the reply as an XmlNode. The caller parses the returned
        /// XML.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetSearchManagedProperties", RequestNamespace="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace="http://www.rallavik.com.au/DMF/MessageServer", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Xml.XmlNode GetSearchManagedProperties(string siteUrl) {
            // A one-element array holding siteUrl.
            object[] results = this.Invoke("GetSearchManagedProperties", new object[] {
                        siteUrl});
            // A direct cast of the first result. A part of a type other than XmlNode throws rather
            // than converting.
            return ((System.Xml.XmlNode)(results[0]));
        }

        /// <summary>
        /// Passes a null user state, so overlapping calls of this operation can't be told apart in
        /// the handler.
        /// </summary>
        public void GetSearchManagedPropertiesAsync(string siteUrl) {
            this.GetSearchManagedPropertiesAsync(siteUrl, null);
        }

        /// <summary>
        /// Builds the callback only once and reuses it. The call then runs without blocking the
        /// caller.
        /// </summary>
        public void GetSearchManagedPropertiesAsync(string siteUrl, object userState) {
            if ((this.GetSearchManagedPropertiesOperationCompleted == null)) {
                this.GetSearchManagedPropertiesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetSearchManagedPropertiesOperationCompleted);
            }
            // Passes siteUrl in the same position as the blocking form.
            this.InvokeAsync("GetSearchManagedProperties", new object[] {
                        siteUrl}, this.GetSearchManagedPropertiesOperationCompleted, userState);
        }

        /// <summary>
        /// Converts the finished call into GetSearchManagedPropertiesCompleted. The result is lost
        /// if no handler is attached.
        /// </summary>
        private void OnGetSearchManagedPropertiesOperationCompleted(object arg) {
            if ((this.GetSearchManagedPropertiesCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetSearchManagedPropertiesCompleted(this, new GetSearchManagedPropertiesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <summary>
        /// Three-string operation returning an XmlNode. sIncludeDocLibs is sent as text, not a
        /// bool, so the service receives whatever string is supplied.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/SiteTreeQueryWithUniqueLibs", RequestNamespace="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace="http://www.rallavik.com.au/DMF/MessageServer", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Xml.XmlNode SiteTreeQueryWithUniqueLibs(string sThisServer, string sQuery, string sIncludeDocLibs) {
            // Order is sThisServer, sQuery, sIncludeDocLibs, and it must match the parameter list
            // position for position.
            object[] results = this.Invoke("SiteTreeQueryWithUniqueLibs", new object[] {
                        sThisServer,
                        sQuery,
                        sIncludeDocLibs});
            // Cast of the single return part. A part of a type other than XmlNode throws
            // InvalidCastException.
            return ((System.Xml.XmlNode)(results[0]));
        }

        /// <summary>
        /// Passes a null user state, so overlapping calls of this operation can't be told apart in
        /// the handler.
        /// </summary>
        public void SiteTreeQueryWithUniqueLibsAsync(string sThisServer, string sQuery, string sIncludeDocLibs) {
            this.SiteTreeQueryWithUniqueLibsAsync(sThisServer, sQuery, sIncludeDocLibs, null);
        }

        /// <summary>
        /// Creates the callback on the first asynchronous call and reuses it on later ones. The
        /// request is then started with the caller's userState.
        /// </summary>
        public void SiteTreeQueryWithUniqueLibsAsync(string sThisServer, string sQuery, string sIncludeDocLibs, object userState) {
            if ((this.SiteTreeQueryWithUniqueLibsOperationCompleted == null)) {
                this.SiteTreeQueryWithUniqueLibsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSiteTreeQueryWithUniqueLibsOperationCompleted);
            }
            // The same three strings in the same order as the blocking call. The stored callback
            // is what runs once the reply arrives.
            this.InvokeAsync("SiteTreeQueryWithUniqueLibs", new object[] {
                        sThisServer,
                        sQuery,
                        sIncludeDocLibs}, this.SiteTreeQueryWithUniqueLibsOperationCompleted, userState);
        }
    }
}

#pragma warning restore 1591
