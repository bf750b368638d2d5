#pragma warning disable 1591

namespace RallaVik.SharePoint.WebServices.DMF.DMF {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="MessageServiceMOSSSoap", Namespace="http://www.rallavik.com.au/DMF/MessageServer")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(miveRenListItem))]
    public partial class MessageServiceMOSS : RallaVik.SharePoint.WebServices.Core.mvSoapHttpClientProtocol {
        
        private System.Threading.SendOrPostCallback searchWithSortOperationCompleted;

        private System.Threading.SendOrPostCallback GetListViewsFromURLOperationCompleted;

        private System.Threading.SendOrPostCallback searchWithSortLocationOperationCompleted;

        private System.Threading.SendOrPostCallback GetValidDocLibTemplatesOperationCompleted;

        private System.Threading.SendOrPostCallback DMFCustomAddDocLibOperationCompleted;

        private System.Threading.SendOrPostCallback DMFCustomAddDocLibWithQuickLaunchOperationCompleted;

        private System.Threading.SendOrPostCallback GetSearchManagedPropertiesOperationCompleted;

        private System.Threading.SendOrPostCallback SiteTreeQueryWithUniqueLibsOperationCompleted;

        private System.Threading.SendOrPostCallback GetCultureIDOperationCompleted;

        private System.Threading.SendOrPostCallback GetListItemOperationCompleted;

        private System.Threading.SendOrPostCallback GetChangesForWebOperationCompleted;

        private System.Threading.SendOrPostCallback GetListItemsFromFileNamesOperationCompleted;

        private System.Threading.SendOrPostCallback GetListItemFromFileNameOperationCompleted;

        private System.Threading.SendOrPostCallback GetListItemByIDOperationCompleted;

        private System.Threading.SendOrPostCallback GetListItemsByIDOperationCompleted;

        private System.Threading.SendOrPostCallback GetItemsOperationCompleted;

        private System.Threading.SendOrPostCallback GetItemsWithGroupBySupportOperationCompleted;

        private System.Threading.SendOrPostCallback GetItemsWithGroupByMetadataSupportOperationCompleted;

        private System.Threading.SendOrPostCallback GetItemsAndGroupByDetailsOperationCompleted;

        private System.Threading.SendOrPostCallback GetItemsTaxSupportOperationCompleted;

        private System.Threading.SendOrPostCallback GetItemsByChangeIdsOperationCompleted;

        private System.Threading.SendOrPostCallback GetItemsByGroupByNameOperationCompleted;

        private System.Threading.SendOrPostCallback GetItemsByGroupByAndMetadataFilterOperationCompleted;

        private System.Threading.SendOrPostCallback CreateWithLocationOperationCompleted;

        private System.Threading.SendOrPostCallback CreateTermOperationCompleted;

        private System.Threading.SendOrPostCallback GetTermsOperationCompleted;

        private System.Threading.SendOrPostCallback GetTermPathOperationCompleted;

        private System.Threading.SendOrPostCallback GetTermByAnchorIdOperationCompleted;

        private System.Threading.SendOrPostCallback GetTermOperationCompleted;

        private System.Threading.SendOrPostCallback GetTermSetForIDsOperationCompleted;

        private System.Threading.SendOrPostCallback GetTermSetsForListOperationCompleted;

        private System.Threading.SendOrPostCallback GetTermSetOperationCompleted;

        private System.Threading.SendOrPostCallback GetTermSetDetailsOperationCompleted;

        private System.Threading.SendOrPostCallback GetChildTermsOperationCompleted;

        private System.Threading.SendOrPostCallback GetChildTermsFromLocationOperationCompleted;

        private System.Threading.SendOrPostCallback GetParentTermsOperationCompleted;

        private System.Threading.SendOrPostCallback ValidateTermsOperationCompleted;

        private System.Threading.SendOrPostCallback GetTermSuggestionsOperationCompleted;

        private System.Threading.SendOrPostCallback GetWebCultureIDOperationCompleted;

        private System.Threading.SendOrPostCallback GetMetaDataNavigationNodesFromURLOperationCompleted;

        private System.Threading.SendOrPostCallback GetMetaDataNavigationNodesOperationCompleted;

        private System.Threading.SendOrPostCallback GetItemsWithMetadataFilterOperationCompleted;

        private System.Threading.SendOrPostCallback GetItemsMetadataFilterTaxSupportOperationCompleted;

        private System.Threading.SendOrPostCallback GetAllContentTypesOperationCompleted;

        private System.Threading.SendOrPostCallback GetUserDataOperationCompleted;

        private System.Threading.SendOrPostCallback GetMultiComplianceDataOperationCompleted;

        private System.Threading.SendOrPostCallback GetComplianceDataOperationCompleted;

        private System.Threading.SendOrPostCallback AddExemptionOperationCompleted;

        private System.Threading.SendOrPostCallback RemoveExemptionOperationCompleted;

        private System.Threading.SendOrPostCallback PutFileOnHoldOperationCompleted;

        private System.Threading.SendOrPostCallback DeclareFileAsRecordOperationCompleted;

        private System.Threading.SendOrPostCallback UndeclareFileAsRecordOperationCompleted;

        private System.Threading.SendOrPostCallback TakeFileOffHoldOperationCompleted;

        private System.Threading.SendOrPostCallback GetAvailableHoldsOperationCompleted;

        private System.Threading.SendOrPostCallback GetHoldsForFileOperationCompleted;

        private System.Threading.SendOrPostCallback GetBusinessDataEntityInstanceOperationCompleted;

        private System.Threading.SendOrPostCallback AdvancedQueryBDCOperationCompleted;

        private System.Threading.SendOrPostCallback AdvancedGetBDCFindersOperationCompleted;

        private System.Threading.SendOrPostCallback GetBDCFindersOperationCompleted;

        private System.Threading.SendOrPostCallback GetTaxonomyFieldDetailsOperationCompleted;

        private System.Threading.SendOrPostCallback CheckOutWithDocIdOperationCompleted;

        private System.Threading.SendOrPostCallback GetListItemFromFileNameWithSchemaOperationCompleted;

        private System.Threading.SendOrPostCallback GetUrlFromDocIdOperationCompleted;

        private System.Threading.SendOrPostCallback AddTrackingTagOperationCompleted;

        private System.Threading.SendOrPostCallback DeleteTrackingTagOperationCompleted;

        private System.Threading.SendOrPostCallback CreateEmailTagOperationCompleted;

        private System.Threading.SendOrPostCallback DeleteEmailTagOperationCompleted;

        private System.Threading.SendOrPostCallback GetSuggestedTrackingLocationsOperationCompleted;

        private System.Threading.SendOrPostCallback GetSuggestedLocationsOperationCompleted;

        private System.Threading.SendOrPostCallback GetBulkSuggestedTrackingLocationsOperationCompleted;

        private System.Threading.SendOrPostCallback ValidatePEFLicenceOperationCompleted;

        private System.Threading.SendOrPostCallback GetPEFFarmLicenceOperationCompleted;

        private System.Threading.SendOrPostCallback CheckPEFLicencesForFarmOperationCompleted;

        private System.Threading.SendOrPostCallback UploadFileOperationCompleted;

        private System.Threading.SendOrPostCallback getUserRatingOperationCompleted;

        private System.Threading.SendOrPostCallback SetFilePropertiesOperationCompleted;

        private System.Threading.SendOrPostCallback SetItemPropertiesOperationCompleted;

        private System.Threading.SendOrPostCallback UploadFile2OperationCompleted;

        private System.Threading.SendOrPostCallback SiteTreeQueryOperationCompleted;

        private System.Threading.SendOrPostCallback SiteTreeQueryPagedOperationCompleted;

        private System.Threading.SendOrPostCallback SiteTreeQueryWithUniqueLibsPagedOperationCompleted;

        private System.Threading.SendOrPostCallback GetEmailPreviewMHTMLAdjustForTimeZoneOperationCompleted;

        private System.Threading.SendOrPostCallback searchSharePointWithRefinersOperationCompleted;

        private System.Threading.SendOrPostCallback searchSharePointWithRefinersAndSortingOperationCompleted;

        private System.Threading.SendOrPostCallback searchSharePointWithRefinersAndSortingLocationOperationCompleted;

        private System.Threading.SendOrPostCallback GetAlternateURLListOperationCompleted;

        private System.Threading.SendOrPostCallback searchSharePoint2PagedOperationCompleted;

        private System.Threading.SendOrPostCallback searchSharePoint2OperationCompleted;

        private System.Threading.SendOrPostCallback getFolderDetailsOperationCompleted;

        private System.Threading.SendOrPostCallback GetFolderDetailsOperationCompleted;

        private System.Threading.SendOrPostCallback GetFoldersFilteredOperationCompleted;

        private System.Threading.SendOrPostCallback GetFoldersWithUserIDOperationCompleted;

        private System.Threading.SendOrPostCallback AddFolderOperationCompleted;

        private System.Threading.SendOrPostCallback GetCachedListsOperationCompleted;

        private System.Threading.SendOrPostCallback GetValidSitesOperationCompleted;

        private System.Threading.SendOrPostCallback GetValidSitesWithFormsAuthOperationCompleted;

        private System.Threading.SendOrPostCallback AdvancedUpdateBDCIDPropertyOperationCompleted;

        private System.Threading.SendOrPostCallback GetPersonalSitesOperationCompleted;

        private System.Threading.SendOrPostCallback WebQueryOperationCompleted;

        private System.Threading.SendOrPostCallback searchSharePointOperationCompleted;

        private System.Threading.SendOrPostCallback searchSharePointSQLOperationCompleted;

        private System.Threading.SendOrPostCallback searchSharePointLocationsOperationCompleted;

        private System.Threading.SendOrPostCallback searchSharePointPagedOperationCompleted;

        private System.Threading.SendOrPostCallback searchSharePointKeywordOperationCompleted;

        private System.Threading.SendOrPostCallback GetSiteCollectionsCompressedOperationCompleted;

        private System.Threading.SendOrPostCallback GetSiteCollectionsOperationCompleted;

        private System.Threading.SendOrPostCallback GetSiteCollectionsWithUserIDOperationCompleted;

        private System.Threading.SendOrPostCallback GetSiteCollectionsFilteredWithUserIDOperationCompleted;

        private System.Threading.SendOrPostCallback GetSiteCollectionFavoritesOperationCompleted;

        private System.Threading.SendOrPostCallback GetSiteCollectionsFilteredCompressedOperationCompleted;

        private System.Threading.SendOrPostCallback GetSiteCollectionsFilteredOperationCompleted;

        private System.Threading.SendOrPostCallback GetColleaguesOperationCompleted;

        private System.Threading.SendOrPostCallback QueryBDCOperationCompleted;

        private System.Threading.SendOrPostCallback UpdateBDCIDPropertyOperationCompleted;

        private System.Threading.SendOrPostCallback GetChildrenOfCurrentWebFromSiteMapOperationCompleted;

        private System.Threading.SendOrPostCallback QueryBDCMultipleFiltersOperationCompleted;

        private System.Threading.SendOrPostCallback GetSearchMaskByNameOperationCompleted;

        private System.Threading.SendOrPostCallback GetSearchMasksOperationCompleted;

        private System.Threading.SendOrPostCallback GetSavedSearchesOperationCompleted;

        private System.Threading.SendOrPostCallback GetDocumentPreviewPagedOperationCompleted;

        private System.Threading.SendOrPostCallback GetDocumentPreviewXPSPagedOperationCompleted;

        private System.Threading.SendOrPostCallback GetDocumentPreviewXPSOperationCompleted;

        private System.Threading.SendOrPostCallback GetDocumentPreviewOperationCompleted;

        private System.Threading.SendOrPostCallback GetPDFPageOperationCompleted;

        private System.Threading.SendOrPostCallback GetPDFPreviewOperationCompleted;

        private System.Threading.SendOrPostCallback GetListDetailsFromURLOperationCompleted;

        private System.Threading.SendOrPostCallback GetEmailPreviewOperationCompleted;

        private System.Threading.SendOrPostCallback GetEmailPreviewMHTMLOperationCompleted;

        private System.Threading.SendOrPostCallback GetEmailPreviewMHTMLWithHeaderOperationCompleted;

        private System.Threading.SendOrPostCallback GetEmailPreviewXPSOperationCompleted;

        private System.Threading.SendOrPostCallback GetEmailHeaderDetailsOperationCompleted;

        private System.Threading.SendOrPostCallback GetEmailAttachmentOperationCompleted;

        private System.Threading.SendOrPostCallback GetFavouritesOperationCompleted;

        private System.Threading.SendOrPostCallback GetMachineNameOperationCompleted;

        private System.Threading.SendOrPostCallback GetFarmServersOperationCompleted;

        private System.Threading.SendOrPostCallback SaveFavouritesOperationCompleted;

        private System.Threading.SendOrPostCallback GetItemsMetaDataOperationCompleted;

        private System.Threading.SendOrPostCallback CheckPtrOperationCompleted;

        private System.Threading.SendOrPostCallback GetDMFLogsOperationCompleted;

        private System.Threading.SendOrPostCallback getLocaleIdOperationCompleted;

        private System.Threading.SendOrPostCallback GetAuditInfoForSPFileOperationCompleted;

        private System.Threading.SendOrPostCallback GetAuditInfoAnyTypeOperationCompleted;

        private System.Threading.SendOrPostCallback GetAuditInfoOperationCompleted;

        private System.Threading.SendOrPostCallback DeleteFolderOperationCompleted;

        private System.Threading.SendOrPostCallback RenameFolderOperationCompleted;

        private System.Threading.SendOrPostCallback ValidateItemsOperationCompleted;

        private System.Threading.SendOrPostCallback GetItemsByPathOrIdOperationCompleted;

        private System.Threading.SendOrPostCallback GetSiteCollectionsCacheOperationCompleted;

        private System.Threading.SendOrPostCallback ClearSiteCollectionsCacheOperationCompleted;

        private System.Threading.SendOrPostCallback GetWebDetailsFromIdOperationCompleted;

        private System.Threading.SendOrPostCallback GetSiteCollectionDetailsOperationCompleted;

        private System.Threading.SendOrPostCallback GetWebDetailsFromURLOperationCompleted;

        private System.Threading.SendOrPostCallback GetListCompressedFromLocationOperationCompleted;

        private System.Threading.SendOrPostCallback GetListCompressedOperationCompleted;

        private System.Threading.SendOrPostCallback GetListOperationCompleted;

        private System.Threading.SendOrPostCallback GetChildrenOfCurrentWebCompressedOperationCompleted;

        private System.Threading.SendOrPostCallback CheckWebChangesOperationCompleted;

        private System.Threading.SendOrPostCallback GetListChangesOperationCompleted;

        private System.Threading.SendOrPostCallback GetChildrenOfCurrentWebOperationCompleted;

        private System.Threading.SendOrPostCallback GetFolderOperationCompleted;

        private System.Threading.SendOrPostCallback GetFoldersOperationCompleted;

        private System.Threading.SendOrPostCallback GetFoldersTestOperationCompleted;

        private System.Threading.SendOrPostCallback ClearWebCacheOperationCompleted;

        private System.Threading.SendOrPostCallback FillWebCacheOperationCompleted;

        private System.Threading.SendOrPostCallback AddSiteCollectionToCacheOperationCompleted;

        private System.Threading.SendOrPostCallback GetChildrenOfCurrentWebFilteredOperationCompleted;

        private System.Threading.SendOrPostCallback HasWebChangedOperationCompleted;

        private System.Threading.SendOrPostCallback GetFolderChangesForChildrenOperationCompleted;

        private System.Threading.SendOrPostCallback GetFolderChangesForFolderOperationCompleted;

        private System.Threading.SendOrPostCallback GetChangesForSiteOperationCompleted;

        private System.Threading.SendOrPostCallback GetChangesForSiteCollectionOperationCompleted;

        private System.Threading.SendOrPostCallback GetWebChangesOperationCompleted;

        private System.Threading.SendOrPostCallback CreateFolderOperationCompleted;

        private System.Threading.SendOrPostCallback CreateInnerFolderOperationCompleted;

        private System.Threading.SendOrPostCallback GetChildrenOfCurrentWebWithUserIDOperationCompleted;

        private System.Threading.SendOrPostCallback ImportFileOperationCompleted;

        private System.Threading.SendOrPostCallback MoveFileWithVersionsOperationCompleted;

        private System.Threading.SendOrPostCallback GetEmailFromExchangeOperationCompleted;

        private System.Threading.SendOrPostCallback GetEmailFromExchangeWithDomainOperationCompleted;

        private System.Threading.SendOrPostCallback GetSiteCollectionsCountOperationCompleted;

        private System.Threading.SendOrPostCallback GetUserForContextOperationCompleted;

        private System.Threading.SendOrPostCallback GetCustomSearchPageOperationCompleted;

        private System.Threading.SendOrPostCallback UploadFileCompressedOperationCompleted;

        private System.Threading.SendOrPostCallback GetVersionsOperationCompleted;

        private System.Threading.SendOrPostCallback GetBulkVersionsOperationCompleted;

        private System.Threading.SendOrPostCallback GetVersionDataOperationCompleted;

        private System.Threading.SendOrPostCallback GetServerConfigOperationCompleted;

        private System.Threading.SendOrPostCallback GetFieldDetailsOperationCompleted;

        private System.Threading.SendOrPostCallback GetFolderItemDetailsOperationCompleted;

        private System.Threading.SendOrPostCallback UserHasGroupViewRightsForPeopleFieldOperationCompleted;

        private System.Threading.SendOrPostCallback FindUsersByGroupNameOperationCompleted;

        private System.Threading.SendOrPostCallback FindUsersByGroupIDOperationCompleted;

        private System.Threading.SendOrPostCallback FindUsersByGroupID2OperationCompleted;

        private System.Threading.SendOrPostCallback FindUsersAndGroupsOperationCompleted;

        private System.Threading.SendOrPostCallback IsFarmLicensedOperationCompleted;

        private System.Threading.SendOrPostCallback GetFarmLicenceOperationCompleted;

        private System.Threading.SendOrPostCallback CheckLicencesForFarmOperationCompleted;

        private System.Threading.SendOrPostCallback DMFCheckAuthenticationOperationCompleted;

        private System.Threading.SendOrPostCallback GetValidSitesStructuredOperationCompleted;

        private System.Threading.SendOrPostCallback GetValidSitesGUIDOperationCompleted;

        private System.Threading.SendOrPostCallback GetValidSitesGUIDFromCurrentSiteOperationCompleted;

        private System.Threading.SendOrPostCallback AdvancedGetDocLibsNFoldersInTreeOperationCompleted;

        private System.Threading.SendOrPostCallback AdvancedGetDocLibsNFoldersOperationCompleted;

        private System.Threading.SendOrPostCallback GetDocumentLibrariesAndFoldersOperationCompleted;

        private System.Threading.SendOrPostCallback GetFilesInFolderOperationCompleted;

        private System.Threading.SendOrPostCallback ContentTypeFieldsOperationCompleted;

        private System.Threading.SendOrPostCallback GetContentTypesForFolderOperationCompleted;

        private System.Threading.SendOrPostCallback GetContentTypesOperationCompleted;

        private System.Threading.SendOrPostCallback GetContentTypesByUrlOperationCompleted;

        private System.Threading.SendOrPostCallback GetViewsOperationCompleted;

        private System.Threading.SendOrPostCallback GetRecycleBinItemsOperationCompleted;

        private System.Threading.SendOrPostCallback RestoreFilesOperationCompleted;

        private System.Threading.SendOrPostCallback RestoreRecycleBinItemsOperationCompleted;

        private System.Threading.SendOrPostCallback DeleteRecycleBinItemsOperationCompleted;

        private System.Threading.SendOrPostCallback GetItemsWithSchemaOperationCompleted;

        private System.Threading.SendOrPostCallback GetFilesOperationCompleted;

        private System.Threading.SendOrPostCallback GetFilesInFolderWithViewOperationCompleted;

        private System.Threading.SendOrPostCallback GetListNameFromURLOperationCompleted;

        private System.Threading.SendOrPostCallback GetListViewsOperationCompleted;

        private System.Threading.SendOrPostCallback GetDocumentInfosFromFileNamesOperationCompleted;

        private System.Threading.SendOrPostCallback GetDocumentInfoFromFileNameOperationCompleted;

        private System.Threading.SendOrPostCallback GetVersionFromFileNameOperationCompleted;

        private System.Threading.SendOrPostCallback GetFileFromFileNameOperationCompleted;

        private System.Threading.SendOrPostCallback DeleteFilesAndFoldersOperationCompleted;

        private System.Threading.SendOrPostCallback DeleteFileOperationCompleted;

        private System.Threading.SendOrPostCallback GetListDetailsFromFileNameOperationCompleted;

        private System.Threading.SendOrPostCallback GetListItemFromIDWithSchemaOperationCompleted;

        private System.Threading.SendOrPostCallback CheckDuplicateForColumnOperationCompleted;

        private System.Threading.SendOrPostCallback CheckDuplicateOperationCompleted;

        private System.Threading.SendOrPostCallback GetDocumentInfoOperationCompleted;

        private System.Threading.SendOrPostCallback GetFileOperationCompleted;

        private System.Threading.SendOrPostCallback CheckOutOperationCompleted;

        private System.Threading.SendOrPostCallback CheckIn2OperationCompleted;

        private System.Threading.SendOrPostCallback CheckInOperationCompleted;

        private System.Threading.SendOrPostCallback DiscardCheckOutOperationCompleted;

        private System.Threading.SendOrPostCallback SetEDLSForFileOperationCompleted;

        private System.Threading.SendOrPostCallback CopyOperationCompleted;

        private System.Threading.SendOrPostCallback ImportWithVersionsOperationCompleted;

        private System.Threading.SendOrPostCallback ExportForMoveOperationCompleted;

        private System.Threading.SendOrPostCallback ExportWithVersionsOperationCompleted;

        private System.Threading.SendOrPostCallback ExportMultipleWithVersionsOperationCompleted;

        private System.Threading.SendOrPostCallback ExportLocalWithVersionsOperationCompleted;

        private System.Threading.SendOrPostCallback MoveMultipleFilesOperationCompleted;

        private System.Threading.SendOrPostCallback MoveOperationCompleted;

        private System.Threading.SendOrPostCallback GetValidSitesGUIDFromChangeLogOperationCompleted;

        private System.Threading.SendOrPostCallback VersionOperationCompleted;

        private System.Threading.SendOrPostCallback GetWebAppPropertyOperationCompleted;

        private System.Threading.SendOrPostCallback ClearTreeCacheOperationCompleted;

        private System.Threading.SendOrPostCallback EnsureUsersOperationCompleted;

        private System.Threading.SendOrPostCallback EnsureUserOperationCompleted;

        private System.Threading.SendOrPostCallback IsMOSSOperationCompleted;

        private bool useDefaultCredentialsSetExplicitly;

        public MessageServiceMOSS() {
            this.Url = global::RallaVik.SharePoint.WebServices.DMF.Properties.Settings.Default.RallaVik_SharePoint_WebServices_DMF_DMF_MessageServiceMOSS;
            if ((this.IsLocalFileSystemWebService(this.Url) == true)) {
                this.UseDefaultCredentials = true;
                this.useDefaultCredentialsSetExplicitly = false;
            }
            else {
                this.useDefaultCredentialsSetExplicitly = true;
            }
        }
        
        public new string Url {
            get {
                return base.Url;
            }
            set {
                if ((((this.IsLocalFileSystemWebService(base.Url) == true) 
                            && (this.useDefaultCredentialsSetExplicitly == false)) 
                            && (this.IsLocalFileSystemWebService(value) == false))) {
                    base.UseDefaultCredentials = false;
                }
                base.Url = value;
            }
        }
        
        public new bool UseDefaultCredentials {
            get {
                return base.UseDefaultCredentials;
            }
            set {
                base.UseDefaultCredentials = value;
                this.useDefaultCredentialsSetExplicitly = true;
            }
        }

        public event searchWithSortCompletedEventHandler searchWithSortCompleted;

        public event GetListViewsFromURLCompletedEventHandler GetListViewsFromURLCompleted;

        public event searchWithSortLocationCompletedEventHandler searchWithSortLocationCompleted;

        public event GetValidDocLibTemplatesCompletedEventHandler GetValidDocLibTemplatesCompleted;

        public event DMFCustomAddDocLibCompletedEventHandler DMFCustomAddDocLibCompleted;

        public event DMFCustomAddDocLibWithQuickLaunchCompletedEventHandler DMFCustomAddDocLibWithQuickLaunchCompleted;

        public event GetSearchManagedPropertiesCompletedEventHandler GetSearchManagedPropertiesCompleted;

        public event SiteTreeQueryWithUniqueLibsCompletedEventHandler SiteTreeQueryWithUniqueLibsCompleted;

        public event GetCultureIDCompletedEventHandler GetCultureIDCompleted;

        public event GetListItemCompletedEventHandler GetListItemCompleted;

        public event GetChangesForWebCompletedEventHandler GetChangesForWebCompleted;

        public event GetListItemsFromFileNamesCompletedEventHandler GetListItemsFromFileNamesCompleted;

        public event GetListItemFromFileNameCompletedEventHandler GetListItemFromFileNameCompleted;

        public event GetListItemByIDCompletedEventHandler GetListItemByIDCompleted;

        public event GetListItemsByIDCompletedEventHandler GetListItemsByIDCompleted;

        public event GetItemsCompletedEventHandler GetItemsCompleted;

        public event GetItemsWithGroupBySupportCompletedEventHandler GetItemsWithGroupBySupportCompleted;

        public event GetItemsWithGroupByMetadataSupportCompletedEventHandler GetItemsWithGroupByMetadataSupportCompleted;

        public event GetItemsAndGroupByDetailsCompletedEventHandler GetItemsAndGroupByDetailsCompleted;

        public event GetItemsTaxSupportCompletedEventHandler GetItemsTaxSupportCompleted;

        public event GetItemsByChangeIdsCompletedEventHandler GetItemsByChangeIdsCompleted;

        public event GetItemsByGroupByNameCompletedEventHandler GetItemsByGroupByNameCompleted;

        public event GetItemsByGroupByAndMetadataFilterCompletedEventHandler GetItemsByGroupByAndMetadataFilterCompleted;

        public event CreateWithLocationCompletedEventHandler CreateWithLocationCompleted;

        public event CreateTermCompletedEventHandler CreateTermCompleted;

        public event GetTermsCompletedEventHandler GetTermsCompleted;

        public event GetTermPathCompletedEventHandler GetTermPathCompleted;

        public event GetTermByAnchorIdCompletedEventHandler GetTermByAnchorIdCompleted;

        public event GetTermCompletedEventHandler GetTermCompleted;

        public event GetTermSetForIDsCompletedEventHandler GetTermSetForIDsCompleted;

        public event GetTermSetsForListCompletedEventHandler GetTermSetsForListCompleted;

        public event GetTermSetCompletedEventHandler GetTermSetCompleted;

        public event GetTermSetDetailsCompletedEventHandler GetTermSetDetailsCompleted;

        public event GetChildTermsCompletedEventHandler GetChildTermsCompleted;

        public event GetChildTermsFromLocationCompletedEventHandler GetChildTermsFromLocationCompleted;

        public event GetParentTermsCompletedEventHandler GetParentTermsCompleted;

        public event ValidateTermsCompletedEventHandler ValidateTermsCompleted;

        public event GetTermSuggestionsCompletedEventHandler GetTermSuggestionsCompleted;

        public event GetWebCultureIDCompletedEventHandler GetWebCultureIDCompleted;

        public event GetMetaDataNavigationNodesFromURLCompletedEventHandler GetMetaDataNavigationNodesFromURLCompleted;

        public event GetMetaDataNavigationNodesCompletedEventHandler GetMetaDataNavigationNodesCompleted;

        public event GetItemsWithMetadataFilterCompletedEventHandler GetItemsWithMetadataFilterCompleted;

        public event GetItemsMetadataFilterTaxSupportCompletedEventHandler GetItemsMetadataFilterTaxSupportCompleted;

        public event GetAllContentTypesCompletedEventHandler GetAllContentTypesCompleted;

        public event GetUserDataCompletedEventHandler GetUserDataCompleted;

        public event GetMultiComplianceDataCompletedEventHandler GetMultiComplianceDataCompleted;

        public event GetComplianceDataCompletedEventHandler GetComplianceDataCompleted;

        public event AddExemptionCompletedEventHandler AddExemptionCompleted;

        public event RemoveExemptionCompletedEventHandler RemoveExemptionCompleted;

        public event PutFileOnHoldCompletedEventHandler PutFileOnHoldCompleted;

        public event DeclareFileAsRecordCompletedEventHandler DeclareFileAsRecordCompleted;

        public event UndeclareFileAsRecordCompletedEventHandler UndeclareFileAsRecordCompleted;

        public event TakeFileOffHoldCompletedEventHandler TakeFileOffHoldCompleted;

        public event GetAvailableHoldsCompletedEventHandler GetAvailableHoldsCompleted;

        public event GetHoldsForFileCompletedEventHandler GetHoldsForFileCompleted;

        public event GetBusinessDataEntityInstanceCompletedEventHandler GetBusinessDataEntityInstanceCompleted;

        public event AdvancedQueryBDCCompletedEventHandler AdvancedQueryBDCCompleted;

        public event AdvancedGetBDCFindersCompletedEventHandler AdvancedGetBDCFindersCompleted;

        public event GetBDCFindersCompletedEventHandler GetBDCFindersCompleted;

        public event GetTaxonomyFieldDetailsCompletedEventHandler GetTaxonomyFieldDetailsCompleted;

        public event CheckOutWithDocIdCompletedEventHandler CheckOutWithDocIdCompleted;

        public event GetListItemFromFileNameWithSchemaCompletedEventHandler GetListItemFromFileNameWithSchemaCompleted;

        public event GetUrlFromDocIdCompletedEventHandler GetUrlFromDocIdCompleted;

        public event AddTrackingTagCompletedEventHandler AddTrackingTagCompleted;

        public event DeleteTrackingTagCompletedEventHandler DeleteTrackingTagCompleted;

        public event CreateEmailTagCompletedEventHandler CreateEmailTagCompleted;

        public event DeleteEmailTagCompletedEventHandler DeleteEmailTagCompleted;

        public event GetSuggestedTrackingLocationsCompletedEventHandler GetSuggestedTrackingLocationsCompleted;

        public event GetSuggestedLocationsCompletedEventHandler GetSuggestedLocationsCompleted;

        public event GetBulkSuggestedTrackingLocationsCompletedEventHandler GetBulkSuggestedTrackingLocationsCompleted;

        public event ValidatePEFLicenceCompletedEventHandler ValidatePEFLicenceCompleted;

        public event GetPEFFarmLicenceCompletedEventHandler GetPEFFarmLicenceCompleted;

        public event CheckPEFLicencesForFarmCompletedEventHandler CheckPEFLicencesForFarmCompleted;

        public event UploadFileCompletedEventHandler UploadFileCompleted;

        public event getUserRatingCompletedEventHandler getUserRatingCompleted;

        public event SetFilePropertiesCompletedEventHandler SetFilePropertiesCompleted;

        public event SetItemPropertiesCompletedEventHandler SetItemPropertiesCompleted;

        public event UploadFile2CompletedEventHandler UploadFile2Completed;

        public event SiteTreeQueryCompletedEventHandler SiteTreeQueryCompleted;

        public event SiteTreeQueryPagedCompletedEventHandler SiteTreeQueryPagedCompleted;

        public event SiteTreeQueryWithUniqueLibsPagedCompletedEventHandler SiteTreeQueryWithUniqueLibsPagedCompleted;

        public event GetEmailPreviewMHTMLAdjustForTimeZoneCompletedEventHandler GetEmailPreviewMHTMLAdjustForTimeZoneCompleted;

        public event searchSharePointWithRefinersCompletedEventHandler searchSharePointWithRefinersCompleted;
    }
}

#pragma warning restore 1591
