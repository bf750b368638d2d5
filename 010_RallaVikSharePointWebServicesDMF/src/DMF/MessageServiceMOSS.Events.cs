#pragma warning disable 1591

namespace RallaVik.SharePoint.WebServices.DMF.DMF {
    using System.ComponentModel;

    // Handlers of the completed events of MessageServiceMOSS. Operations without an event-args class
    // of their own report through AsyncCompletedEventArgs.
    public delegate void searchWithSortCompletedEventHandler(object sender, searchWithSortCompletedEventArgs e);
    public delegate void GetListViewsFromURLCompletedEventHandler(object sender, GetListViewsFromURLCompletedEventArgs e);
    public delegate void searchWithSortLocationCompletedEventHandler(object sender, searchWithSortLocationCompletedEventArgs e);
    public delegate void GetValidDocLibTemplatesCompletedEventHandler(object sender, GetValidDocLibTemplatesCompletedEventArgs e);
    public delegate void DMFCustomAddDocLibCompletedEventHandler(object sender, DMFCustomAddDocLibCompletedEventArgs e);
    public delegate void DMFCustomAddDocLibWithQuickLaunchCompletedEventHandler(object sender, DMFCustomAddDocLibWithQuickLaunchCompletedEventArgs e);
    public delegate void GetSearchManagedPropertiesCompletedEventHandler(object sender, GetSearchManagedPropertiesCompletedEventArgs e);
    public delegate void SiteTreeQueryWithUniqueLibsCompletedEventHandler(object sender, SiteTreeQueryWithUniqueLibsCompletedEventArgs e);
    public delegate void GetCultureIDCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListItemCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetChangesForWebCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListItemsFromFileNamesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListItemFromFileNameCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListItemByIDCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListItemsByIDCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetItemsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetItemsWithGroupBySupportCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetItemsWithGroupByMetadataSupportCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetItemsAndGroupByDetailsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetItemsTaxSupportCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetItemsByChangeIdsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetItemsByGroupByNameCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetItemsByGroupByAndMetadataFilterCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CreateWithLocationCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CreateTermCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetTermsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetTermPathCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetTermByAnchorIdCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetTermCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetTermSetForIDsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetTermSetsForListCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetTermSetCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetTermSetDetailsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetChildTermsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetChildTermsFromLocationCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetParentTermsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void ValidateTermsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetTermSuggestionsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetWebCultureIDCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetMetaDataNavigationNodesFromURLCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetMetaDataNavigationNodesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetItemsWithMetadataFilterCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetItemsMetadataFilterTaxSupportCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetAllContentTypesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetUserDataCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetMultiComplianceDataCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetComplianceDataCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void AddExemptionCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void RemoveExemptionCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void PutFileOnHoldCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void DeclareFileAsRecordCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void UndeclareFileAsRecordCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void TakeFileOffHoldCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetAvailableHoldsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetHoldsForFileCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetBusinessDataEntityInstanceCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void AdvancedQueryBDCCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void AdvancedGetBDCFindersCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetBDCFindersCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetTaxonomyFieldDetailsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CheckOutWithDocIdCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListItemFromFileNameWithSchemaCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetUrlFromDocIdCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void AddTrackingTagCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void DeleteTrackingTagCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CreateEmailTagCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void DeleteEmailTagCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSuggestedTrackingLocationsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSuggestedLocationsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetBulkSuggestedTrackingLocationsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void ValidatePEFLicenceCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetPEFFarmLicenceCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CheckPEFLicencesForFarmCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void UploadFileCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void getUserRatingCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void SetFilePropertiesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void SetItemPropertiesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void UploadFile2CompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void SiteTreeQueryCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void SiteTreeQueryPagedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void SiteTreeQueryWithUniqueLibsPagedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetEmailPreviewMHTMLAdjustForTimeZoneCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void searchSharePointWithRefinersCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void searchSharePointWithRefinersAndSortingCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void searchSharePointWithRefinersAndSortingLocationCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetAlternateURLListCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void searchSharePoint2PagedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void searchSharePoint2CompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void getFolderDetailsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetFolderDetailsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetFoldersFilteredCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetFoldersWithUserIDCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void AddFolderCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetCachedListsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetValidSitesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetValidSitesWithFormsAuthCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void AdvancedUpdateBDCIDPropertyCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetPersonalSitesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void WebQueryCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void searchSharePointCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void searchSharePointSQLCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void searchSharePointLocationsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void searchSharePointPagedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void searchSharePointKeywordCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSiteCollectionsCompressedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSiteCollectionsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSiteCollectionsWithUserIDCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSiteCollectionsFilteredWithUserIDCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSiteCollectionFavoritesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSiteCollectionsFilteredCompressedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSiteCollectionsFilteredCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetColleaguesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void QueryBDCCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void UpdateBDCIDPropertyCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetChildrenOfCurrentWebFromSiteMapCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void QueryBDCMultipleFiltersCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSearchMaskByNameCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSearchMasksCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSavedSearchesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetDocumentPreviewPagedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetDocumentPreviewXPSPagedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetDocumentPreviewXPSCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetDocumentPreviewCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetPDFPageCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetPDFPreviewCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListDetailsFromURLCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetEmailPreviewCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetEmailPreviewMHTMLCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetEmailPreviewMHTMLWithHeaderCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetEmailPreviewXPSCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetEmailHeaderDetailsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetEmailAttachmentCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetFavouritesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetMachineNameCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetFarmServersCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void SaveFavouritesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetItemsMetaDataCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CheckPtrCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetDMFLogsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void getLocaleIdCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetAuditInfoForSPFileCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetAuditInfoAnyTypeCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetAuditInfoCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void DeleteFolderCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void RenameFolderCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void ValidateItemsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetItemsByPathOrIdCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSiteCollectionsCacheCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void ClearSiteCollectionsCacheCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetWebDetailsFromIdCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSiteCollectionDetailsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetWebDetailsFromURLCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListCompressedFromLocationCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListCompressedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetChildrenOfCurrentWebCompressedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CheckWebChangesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListChangesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetChildrenOfCurrentWebCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetFolderCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetFoldersCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetFoldersTestCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void ClearWebCacheCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void FillWebCacheCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void AddSiteCollectionToCacheCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetChildrenOfCurrentWebFilteredCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void HasWebChangedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetFolderChangesForChildrenCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetFolderChangesForFolderCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetChangesForSiteCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetChangesForSiteCollectionCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetWebChangesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CreateFolderCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CreateInnerFolderCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetChildrenOfCurrentWebWithUserIDCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void ImportFileCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void MoveFileWithVersionsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetEmailFromExchangeCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetEmailFromExchangeWithDomainCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetSiteCollectionsCountCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetUserForContextCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetCustomSearchPageCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void UploadFileCompressedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetVersionsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetBulkVersionsCompletedEventHandler(object sender, GetBulkVersionsCompletedEventArgs e);
    public delegate void GetVersionDataCompletedEventHandler(object sender, GetVersionDataCompletedEventArgs e);
    public delegate void GetServerConfigCompletedEventHandler(object sender, GetServerConfigCompletedEventArgs e);
    public delegate void GetFieldDetailsCompletedEventHandler(object sender, GetFieldDetailsCompletedEventArgs e);
    public delegate void GetFolderItemDetailsCompletedEventHandler(object sender, GetFolderItemDetailsCompletedEventArgs e);
    public delegate void UserHasGroupViewRightsForPeopleFieldCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void FindUsersByGroupNameCompletedEventHandler(object sender, FindUsersByGroupNameCompletedEventArgs e);
    public delegate void FindUsersByGroupIDCompletedEventHandler(object sender, FindUsersByGroupIDCompletedEventArgs e);
    public delegate void FindUsersByGroupID2CompletedEventHandler(object sender, FindUsersByGroupID2CompletedEventArgs e);
    public delegate void FindUsersAndGroupsCompletedEventHandler(object sender, FindUsersAndGroupsCompletedEventArgs e);
    public delegate void IsFarmLicensedCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetFarmLicenceCompletedEventHandler(object sender, GetFarmLicenceCompletedEventArgs e);
    public delegate void CheckLicencesForFarmCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void DMFCheckAuthenticationCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetValidSitesStructuredCompletedEventHandler(object sender, GetValidSitesStructuredCompletedEventArgs e);
    public delegate void GetValidSitesGUIDCompletedEventHandler(object sender, GetValidSitesGUIDCompletedEventArgs e);
    public delegate void GetValidSitesGUIDFromCurrentSiteCompletedEventHandler(object sender, GetValidSitesGUIDFromCurrentSiteCompletedEventArgs e);
    public delegate void AdvancedGetDocLibsNFoldersInTreeCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void AdvancedGetDocLibsNFoldersCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetDocumentLibrariesAndFoldersCompletedEventHandler(object sender, GetDocumentLibrariesAndFoldersCompletedEventArgs e);
    public delegate void GetFilesInFolderCompletedEventHandler(object sender, GetFilesInFolderCompletedEventArgs e);
    public delegate void ContentTypeFieldsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetContentTypesForFolderCompletedEventHandler(object sender, GetContentTypesForFolderCompletedEventArgs e);
    public delegate void GetContentTypesCompletedEventHandler(object sender, GetContentTypesCompletedEventArgs e);
    public delegate void GetContentTypesByUrlCompletedEventHandler(object sender, GetContentTypesByUrlCompletedEventArgs e);
    public delegate void GetViewsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetRecycleBinItemsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void RestoreFilesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void RestoreRecycleBinItemsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void DeleteRecycleBinItemsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetItemsWithSchemaCompletedEventHandler(object sender, GetItemsWithSchemaCompletedEventArgs e);
    public delegate void GetFilesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetFilesInFolderWithViewCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListNameFromURLCompletedEventHandler(object sender, GetListNameFromURLCompletedEventArgs e);
    public delegate void GetListViewsCompletedEventHandler(object sender, GetListViewsCompletedEventArgs e);
    public delegate void GetDocumentInfosFromFileNamesCompletedEventHandler(object sender, GetDocumentInfosFromFileNamesCompletedEventArgs e);
    public delegate void GetDocumentInfoFromFileNameCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetVersionFromFileNameCompletedEventHandler(object sender, GetVersionFromFileNameCompletedEventArgs e);
    public delegate void GetFileFromFileNameCompletedEventHandler(object sender, GetFileFromFileNameCompletedEventArgs e);
    public delegate void DeleteFilesAndFoldersCompletedEventHandler(object sender, DeleteFilesAndFoldersCompletedEventArgs e);
    public delegate void DeleteFileCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListDetailsFromFileNameCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetListItemFromIDWithSchemaCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CheckDuplicateForColumnCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CheckDuplicateCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetDocumentInfoCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetFileCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CheckOutCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CheckIn2CompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CheckInCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void DiscardCheckOutCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void SetEDLSForFileCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void CopyCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void ImportWithVersionsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void ExportForMoveCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void ExportWithVersionsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void ExportMultipleWithVersionsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void ExportLocalWithVersionsCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void MoveMultipleFilesCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void MoveCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetValidSitesGUIDFromChangeLogCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void VersionCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetWebAppPropertyCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void ClearTreeCacheCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void EnsureUsersCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void EnsureUserCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void IsMOSSCompletedEventHandler(object sender, AsyncCompletedEventArgs e);

    public partial class searchWithSortCompletedEventArgs : AsyncCompletedEventArgs {
        private object[] results;
        internal searchWithSortCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { this.results = results; }
        public System.Xml.XmlNode Result { get { this.RaiseExceptionIfNecessary(); return ((System.Xml.XmlNode)(this.results[0])); } }
    }

    public partial class GetListViewsFromURLCompletedEventArgs : AsyncCompletedEventArgs {
        private object[] results;
        internal GetListViewsFromURLCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { this.results = results; }
        public System.Xml.XmlNode Result { get { this.RaiseExceptionIfNecessary(); return ((System.Xml.XmlNode)(this.results[0])); } }
    }

    public partial class searchWithSortLocationCompletedEventArgs : AsyncCompletedEventArgs {
        private object[] results;
        internal searchWithSortLocationCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { this.results = results; }
        public System.Xml.XmlNode Result { get { this.RaiseExceptionIfNecessary(); return ((System.Xml.XmlNode)(this.results[0])); } }
    }

    public partial class GetValidDocLibTemplatesCompletedEventArgs : AsyncCompletedEventArgs {
        private object[] results;
        internal GetValidDocLibTemplatesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { this.results = results; }
        public System.Xml.XmlNode Result { get { this.RaiseExceptionIfNecessary(); return ((System.Xml.XmlNode)(this.results[0])); } }
    }

    public partial class DMFCustomAddDocLibCompletedEventArgs : AsyncCompletedEventArgs {
        private object[] results;
        internal DMFCustomAddDocLibCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { this.results = results; }
        public string Result { get { this.RaiseExceptionIfNecessary(); return ((string)(this.results[0])); } }
    }

    public partial class DMFCustomAddDocLibWithQuickLaunchCompletedEventArgs : AsyncCompletedEventArgs {
        private object[] results;
        internal DMFCustomAddDocLibWithQuickLaunchCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { this.results = results; }
        public string Result { get { this.RaiseExceptionIfNecessary(); return ((string)(this.results[0])); } }
    }

    public partial class GetSearchManagedPropertiesCompletedEventArgs : AsyncCompletedEventArgs {
        private object[] results;
        internal GetSearchManagedPropertiesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { this.results = results; }
        public System.Xml.XmlNode Result { get { this.RaiseExceptionIfNecessary(); return ((System.Xml.XmlNode)(this.results[0])); } }
    }

    public partial class SiteTreeQueryWithUniqueLibsCompletedEventArgs : AsyncCompletedEventArgs {
        private object[] results;
        internal SiteTreeQueryWithUniqueLibsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { this.results = results; }
        public System.Xml.XmlNode Result { get { this.RaiseExceptionIfNecessary(); return ((System.Xml.XmlNode)(this.results[0])); } }
    }
}

#pragma warning restore 1591
