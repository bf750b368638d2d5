Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports RallaVik.DMF.ServiceTypes

Namespace RallaVik.DMF.Service.MOSS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="MessageService2007MOSSSoap", [Namespace]:="http://dms.example/DMF/MessageServer")>  _
    Partial Public Class MessageService2007MOSS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' This proxy inherits SoapHttpClientProtocol, which is a Component, so dispose each
        ''' instance when finished with it. The class is Partial and marked as generated, so
        ''' regenerating the reference overwrites this file; put hand-written members in a separate
        ''' Partial file of the same class and namespace. The binding name and namespace in the
        ''' attributes above must match the binding the server publishes, or requests stop matching
        ''' its operations. DebuggerStepThrough makes the debugger step over proxy members.
        ''' DesignerCategory "code" opens the file in the code editor rather than the component
        ''' designer.
        ''' </summary>
        Private GetTermsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Each Private SendOrPostCallback field here starts as Nothing, because VB gives
        ''' unassigned reference fields that value. Invoking one before it is assigned throws
        ''' NullReferenceException, so it must be set before it is handed on or called.
        ''' </summary>
        Private GetTermSetForIDsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetTermSet, GetTermSetForIDs and GetTermSetDetails each have a field of their own, so
        ''' assigning or clearing one of them leaves the other two unchanged.
        ''' </summary>
        Private GetTermSetOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' SendOrPostCallback takes a single Object argument and returns nothing. Any method
        ''' assigned here must fit Sub (state As Object), and whatever it needs arrives only through
        ''' that one argument.
        ''' </summary>
        Private GetTermSetDetailsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' When a SendOrPostCallback is passed to SoapHttpClientProtocol.InvokeAsync, the call's
        ''' outcome reaches it as an InvokeCompletedEventArgs boxed in that Object argument. The
        ''' target method must cast it back before reading Results, Error, Cancelled or UserState.
        ''' </summary>
        Private GetChildTermsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Fields are distinct by their full name, not by prefix. The compiler sees
        ''' GetChildTermsFromLocationOperationCompleted and GetChildTermsOperationCompleted as
        ''' unrelated, so changing one does nothing to the other.
        ''' </summary>
        Private GetChildTermsFromLocationOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' A callback passed to InvokeAsync is posted through the SynchronizationContext captured
        ''' when the call starts. In a WinForms or WPF client it therefore runs on the UI thread;
        ''' started from a console or service thread, it runs on a thread-pool thread.
        ''' </summary>
        Private GetTermSuggestionsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' InvokeCompletedEventArgs.Results is an Object array holding the return value first, then
        ''' any ByRef parameters in declaration order. For a call with a single result and no ByRef
        ''' parameters, the value sits at index 0.
        ''' </summary>
        Private GetMetaDataNavigationNodesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' When InvokeAsync meets a SOAP fault or a transport failure, the exception is not thrown
        ''' to the code that started the call. It arrives in the Error property of the args given to
        ''' the callback, so check Error before using Results.
        ''' </summary>
        Private GetItemsWithMetadataFilterOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' A field holds one delegate at a time: assigning a new method replaces the old one rather
        ''' than adding to it. The events below work differently, because AddHandler combines
        ''' handlers.
        ''' </summary>
        Private GetCachedListsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetValidSites has five suffixed relatives in this list: WithFormsAuth here, then
        ''' Structured, GUID, GUIDFromCurrentSite and GUIDFromChangeLog further down. Each of them
        ''' has its own field and its own event.
        ''' </summary>
        Private GetValidSitesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Field order has no effect on behavior. The compiler does not tie a field to anything by
        ''' its position, so a new entry can go anywhere in the list.
        ''' </summary>
        Private GetValidSitesWithFormsAuthOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The Advanced BDC trio (AdvancedGetBDCFinders, AdvancedQueryBDC,
        ''' AdvancedUpdateBDCIDProperty) is separate from GetBDCFinders, QueryBDC and
        ''' UpdateBDCIDProperty further down. Each of the six has its own field and event.
        ''' </summary>
        Private AdvancedGetBDCFindersOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' InvokeAsync on this proxy throws InvalidOperationException when it is given a userState,
        ''' Nothing included, that an unfinished call on the same proxy is already using.
        ''' Overlapping calls therefore need distinct userState values.
        ''' </summary>
        Private AdvancedQueryBDCOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AdvancedUpdateBDCIDPropertyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPersonalSitesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' These fields are instance members, so two proxy instances keep separate callbacks, and a
        ''' value set on one instance never reaches another.
        ''' </summary>
        Private WebQueryOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SiteTreeQueryOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' searchSharePoint and its suffixed variants keep the lower-case first letter of their
        ''' operation names. Name each field, event and handler type the same way so the pairs still
        ''' line up when read side by side.
        ''' </summary>
        Private searchSharePointOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The digit in searchSharePoint2 is part of the name as written. The field, the event and
        ''' the handler type all carry it.
        ''' </summary>
        Private searchSharePoint2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private searchSharePointSQLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private searchSharePointLocationsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private searchSharePointPagedOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' There are six searchSharePoint entries: the base name plus 2, SQL, Locations, Paged and
        ''' Keyword, each with one field here and one event below.
        ''' </summary>
        Private searchSharePointKeywordOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Compressed and plain operations, such as GetSiteCollectionsCompressed and
        ''' GetSiteCollections, are separate entries. Each needs its own callback field and its own
        ''' event.
        ''' </summary>
        Private GetSiteCollectionsCompressedOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetSiteCollections also appears in the Compressed, WithUserID, FilteredWithUserID,
        ''' FilteredCompressed, Filtered, Cache and Count entries, with ClearSiteCollectionsCache
        ''' further down. Every one has its own field.
        ''' </summary>
        Private GetSiteCollectionsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSiteCollectionsWithUserIDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSiteCollectionsFilteredWithUserIDOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetSiteCollectionFavorites has the singular Collection in its name, unlike its
        ''' neighbours, so a search for GetSiteCollections does not find it.
        ''' </summary>
        Private GetSiteCollectionFavoritesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSiteCollectionsFilteredCompressedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSiteCollectionsFilteredOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetColleaguesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' QueryBDC is related to AdvancedQueryBDC above and QueryBDCMultipleFilters below only by
        ''' name. No declaration in this class links their fields.
        ''' </summary>
        Private QueryBDCOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UploadFileOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateBDCIDPropertyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetBDCFindersOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetChildrenOfCurrentWeb appears in five forms in this list: FromSiteMap, Compressed, the
        ''' base name, Filtered and WithUserID, each with a separate field.
        ''' </summary>
        Private GetChildrenOfCurrentWebFromSiteMapOperationCompleted As System.Threading.SendOrPostCallback
        
        Private QueryBDCMultipleFiltersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSearchMasksOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSavedSearchesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetSiteCollectionsCache and ClearSiteCollectionsCache are separate entries. A callback
        ''' assigned to one is never the other's.
        ''' </summary>
        Private GetSiteCollectionsCacheOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ClearSiteCollectionsCacheOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetWebDetailsFromURLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetListCompressedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetChildrenOfCurrentWebCompressedOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' CheckWebChanges here and GetWebChanges further down are separate entries that share only
        ''' the WebChanges stem.
        ''' </summary>
        Private CheckWebChangesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetChildrenOfCurrentWebOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetFolders appears in four forms: the base name, Filtered, Test and WithUserID, each
        ''' with its own field.
        ''' </summary>
        Private GetFoldersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetFoldersFilteredOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetFoldersTestOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetFoldersWithUserIDOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' ClearWebCache, FillWebCache and ClearTreeCache (further down) are three independent
        ''' entries, each with its own field.
        ''' </summary>
        Private ClearWebCacheOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FillWebCacheOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetChildrenOfCurrentWebFilteredOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetWebChangesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' CreateFolder and CreateInnerFolder are independent entries; neither reuses the other's
        ''' callback.
        ''' </summary>
        Private CreateFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateInnerFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetChildrenOfCurrentWebWithUserIDOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' ImportFile, ExportFile and MoveFileWithVersions each have a field here.
        ''' ImportWithVersions, ExportWithVersions, ExportMultipleWithVersions,
        ''' ExportLocalWithVersions, MoveMultipleFiles and Move appear further down, with fields of
        ''' their own.
        ''' </summary>
        Private ImportFileOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExportFileOperationCompleted As System.Threading.SendOrPostCallback
        
        Private MoveFileWithVersionsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetEmailFromExchange and GetEmailFromExchangeWithDomain are separate entries with
        ''' separate fields.
        ''' </summary>
        Private GetEmailFromExchangeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetEmailFromExchangeWithDomainOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSiteCollectionsCountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetUserForContextOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCustomSearchPageOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UploadFileCompressedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetServerConfigOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UserHasGroupViewRightsForPeopleFieldOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' FindUsersByGroupName, FindUsersByGroupID and FindUsersAndGroups are three distinct
        ''' entries, each with a field.
        ''' </summary>
        Private FindUsersByGroupNameOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FindUsersByGroupIDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FindUsersAndGroupsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Licences in CheckLicencesForFarm is spelled as written. Names built from it must match
        ''' that spelling exactly, because VB ignores only case, not spelling.
        ''' </summary>
        Private IsFarmLicensedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckLicencesForFarmOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DMFCheckAuthenticationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetValidSitesStructuredOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetValidSitesGUIDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetValidSitesGUIDFromCurrentSiteOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' AdvancedGetDocLibsNFoldersInTree and AdvancedGetDocLibsNFolders differ only by the
        ''' InTree suffix and have separate fields.
        ''' </summary>
        Private AdvancedGetDocLibsNFoldersInTreeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AdvancedGetDocLibsNFoldersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDocumentLibrariesAndFoldersOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetFilesInFolder and GetFilesInFolderWithView (further down) are separate entries; the
        ''' WithView form does not share this field.
        ''' </summary>
        Private GetFilesInFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ContentTypeFieldsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetContentTypes appears in three forms: ForFolder, the base name and ByUrl.
        ''' ContentTypeFields above has no Get prefix.
        ''' </summary>
        Private GetContentTypesForFolderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetContentTypesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Url here is in mixed case, while the FromURL entries use capitals. VB identifiers ignore
        ''' case, so GetContentTypesByURLOperationCompleted would be this same identifier and could
        ''' not be declared beside it.
        ''' </summary>
        Private GetContentTypesByUrlOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetViewsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetItemsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetFilesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetFilesInFolderWithViewOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetListDetailsFromURL, GetListNameFromURL and GetListViewsFromURL share the FromURL
        ''' suffix with GetWebDetailsFromURL above, and each has its own field.
        ''' </summary>
        Private GetListDetailsFromURLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetListNameFromURLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetListViewsFromURLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetListViewsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetDocumentInfoFromFileName and GetDocumentInfo are separate entries, with the longer
        ''' name listed first.
        ''' </summary>
        Private GetDocumentInfoFromFileNameOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDocumentInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetFileOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' CheckOut, CheckIn and DiscardCheckOut each have their own field, so none of them shares
        ''' a callback with another.
        ''' </summary>
        Private CheckOutOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckInOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DiscardCheckOutOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetValidDocLibTemplatesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' DMFCustomAddDocLib and DMFCustomAddDocLibWithQuickLaunch are separate entries with
        ''' separate fields.
        ''' </summary>
        Private DMFCustomAddDocLibOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DMFCustomAddDocLibWithQuickLaunchOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CopyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ImportWithVersionsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExportWithVersionsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExportMultipleWithVersionsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExportLocalWithVersionsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private MoveMultipleFilesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private MoveOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetValidSitesGUIDFromChangeLogOperationCompleted As System.Threading.SendOrPostCallback
        
        Private VersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetWebAppPropertyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ClearTreeCacheOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EnsureUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private IsMOSSOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The preview entries (GetDocumentPreviewPaged, GetImagePreview, GetDocumentPreview,
        ''' GetPDFPage, GetPDFPreview, GetEmailPreview, GetEmailHeaderDetails) are seven independent
        ''' fields.
        ''' </summary>
        Private GetDocumentPreviewPagedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetImagePreviewOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDocumentPreviewOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPDFPageOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPDFPreviewOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetEmailPreviewOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetEmailHeaderDetailsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetFavourites and SaveFavourites use the spelling Favourites, while
        ''' GetSiteCollectionFavorites above uses Favorites. Names must be matched exactly as
        ''' written.
        ''' </summary>
        Private GetFavouritesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetMachineNameOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetFarmServersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveFavouritesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetItemsMetaData, GetItems and GetItemsWithMetadataFilter differ in how they write
        ''' MetaData. VB ignores that difference in case, but the names stay distinct through their
        ''' other letters.
        ''' </summary>
        Private GetItemsMetaDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckPtrOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDMFLogsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Starts False, as every unassigned VB Boolean field does. Being Private, it can be
        ''' changed only by members of this class, including those in its other Partial files.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' These events report the results of the asynchronous forms. Attach a handler before
        ''' starting a call. Raising an event that has no handlers does nothing in VB, so a result
        ''' that arrives first is dropped without any error.
        ''' </summary>
        Public Event GetTermsCompleted As GetTermsCompletedEventHandler
        
        ''' <summary>
        ''' Declaring Public Event X As H makes VB create a hidden Private field XEvent of type H. A
        ''' member named GetTermSetForIDsCompletedEvent would clash with that field and fail to
        ''' compile.
        ''' </summary>
        Public Event GetTermSetForIDsCompleted As GetTermSetForIDsCompletedEventHandler
        
        ''' <summary>
        ''' AddHandler combines delegates, so attaching the same handler twice makes it run twice
        ''' each time the event is raised. RemoveHandler takes off one copy at a time.
        ''' </summary>
        Public Event GetTermSetCompleted As GetTermSetCompletedEventHandler
        
        ''' <summary>
        ''' Handlers run in the order they were attached. If one throws, the handlers after it do
        ''' not run, and the exception goes to the code that raised the event.
        ''' </summary>
        Public Event GetTermSetDetailsCompleted As GetTermSetDetailsCompletedEventHandler
        
        ''' <summary>
        ''' VB's RaiseEvent reads the backing delegate once before calling it. A handler removed on
        ''' another thread just after that read can therefore still run one more time.
        ''' </summary>
        Public Event GetChildTermsCompleted As GetChildTermsCompletedEventHandler
        
        ''' <summary>
        ''' An event holds references to its handlers' target objects. A subscriber stays reachable
        ''' for as long as this proxy is, until RemoveHandler detaches it.
        ''' </summary>
        Public Event GetChildTermsFromLocationCompleted As GetChildTermsFromLocationCompletedEventHandler
        
        ''' <summary>
        ''' A client can also declare the proxy WithEvents and attach handlers with a Handles
        ''' clause. VB then removes and re-adds those handlers whenever the WithEvents variable is
        ''' assigned.
        ''' </summary>
        Public Event GetTermSuggestionsCompleted As GetTermSuggestionsCompletedEventHandler
        
        ''' <summary>
        ''' The arguments a handler receives are fixed by the event's handler delegate type, not by
        ''' the event's name.
        ''' </summary>
        Public Event GetMetaDataNavigationNodesCompleted As GetMetaDataNavigationNodesCompletedEventHandler
        
        ''' <summary>
        ''' Only code inside this class, in any of its Partial files, can raise these events.
        ''' Outside code can attach and detach handlers but cannot raise them.
        ''' </summary>
        Public Event GetItemsWithMetadataFilterCompleted As GetItemsWithMetadataFilterCompletedEventHandler
        
        ''' <summary>
        ''' Each event is an instance member, so attaching a handler on one proxy instance has no
        ''' effect on any other instance.
        ''' </summary>
        Public Event GetCachedListsCompleted As GetCachedListsCompletedEventHandler
        
        ''' <summary>
        ''' Handler type names follow the pattern of the event name plus EventHandler; for example,
        ''' GetValidSitesCompleted uses GetValidSitesCompletedEventHandler. Keep that pattern when
        ''' adding an entry.
        ''' </summary>
        Public Event GetValidSitesCompleted As GetValidSitesCompletedEventHandler
        
        Public Event GetValidSitesWithFormsAuthCompleted As GetValidSitesWithFormsAuthCompletedEventHandler
        
        Public Event AdvancedGetBDCFindersCompleted As AdvancedGetBDCFindersCompletedEventHandler
        
        Public Event AdvancedQueryBDCCompleted As AdvancedQueryBDCCompletedEventHandler
        
        Public Event AdvancedUpdateBDCIDPropertyCompleted As AdvancedUpdateBDCIDPropertyCompletedEventHandler
        
        Public Event GetPersonalSitesCompleted As GetPersonalSitesCompletedEventHandler
        
        Public Event WebQueryCompleted As WebQueryCompletedEventHandler
        
        Public Event SiteTreeQueryCompleted As SiteTreeQueryCompletedEventHandler
        
        ''' <summary>
        ''' The searchSharePoint events follow the same lower-case naming as their callback fields.
        ''' Keep the two lists parallel when adding another search variant.
        ''' </summary>
        Public Event searchSharePointCompleted As searchSharePointCompletedEventHandler
        
        ''' <summary>
        ''' searchSharePoint2Completed is a different event from searchSharePointCompleted. A
        ''' handler attached to the base search does not run when this one is raised.
        ''' </summary>
        Public Event searchSharePoint2Completed As searchSharePoint2CompletedEventHandler
        
        Public Event searchSharePointSQLCompleted As searchSharePointSQLCompletedEventHandler
        
        Public Event searchSharePointLocationsCompleted As searchSharePointLocationsCompletedEventHandler
        
        Public Event searchSharePointPagedCompleted As searchSharePointPagedCompletedEventHandler
        
        Public Event searchSharePointKeywordCompleted As searchSharePointKeywordCompletedEventHandler
        
        ''' <summary>
        ''' Event order mirrors the field list above but has no effect. VB links an event to a field
        ''' neither by position nor by name.
        ''' </summary>
        Public Event GetSiteCollectionsCompressedCompleted As GetSiteCollectionsCompressedCompletedEventHandler
        
        ''' <summary>
        ''' GetSiteCollectionsCompleted and GetSiteCollectionsCompressedCompleted use different
        ''' handler types. One method can serve both only if its signature is compatible with both
        ''' delegates.
        ''' </summary>
        Public Event GetSiteCollectionsCompleted As GetSiteCollectionsCompletedEventHandler
        
        Public Event GetSiteCollectionsWithUserIDCompleted As GetSiteCollectionsWithUserIDCompletedEventHandler
        
        Public Event GetSiteCollectionsFilteredWithUserIDCompleted As GetSiteCollectionsFilteredWithUserIDCompletedEventHandler
        
        ''' <summary>
        ''' The singular Collection in GetSiteCollectionFavoritesCompleted matches its field. Keep
        ''' the event, the field and the handler type spelled alike.
        ''' </summary>
        Public Event GetSiteCollectionFavoritesCompleted As GetSiteCollectionFavoritesCompletedEventHandler
        
        Public Event GetSiteCollectionsFilteredCompressedCompleted As GetSiteCollectionsFilteredCompressedCompletedEventHandler
        
        Public Event GetSiteCollectionsFilteredCompleted As GetSiteCollectionsFilteredCompletedEventHandler
        
        Public Event GetColleaguesCompleted As GetColleaguesCompletedEventHandler
        
        Public Event QueryBDCCompleted As QueryBDCCompletedEventHandler
        
        ''' <summary>
        ''' Shared methods can be attached as handlers too. They hold no target object, so they keep
        ''' no instance alive through the event.
        ''' </summary>
        Public Event UploadFileCompleted As UploadFileCompletedEventHandler
        
        Public Event UpdateBDCIDPropertyCompleted As UpdateBDCIDPropertyCompletedEventHandler
        
        Public Event GetBDCFindersCompleted As GetBDCFindersCompletedEventHandler
        
        Public Event GetChildrenOfCurrentWebFromSiteMapCompleted As GetChildrenOfCurrentWebFromSiteMapCompletedEventHandler
        
        Public Event QueryBDCMultipleFiltersCompleted As QueryBDCMultipleFiltersCompletedEventHandler
        
        Public Event GetSearchMasksCompleted As GetSearchMasksCompletedEventHandler
        
        Public Event GetSavedSearchesCompleted As GetSavedSearchesCompletedEventHandler
        
        ''' <summary>
        ''' A handler that detaches itself with RemoveHandler still finishes its current run. The
        ''' change affects only later raises.
        ''' </summary>
        Public Event GetSiteCollectionsCacheCompleted As GetSiteCollectionsCacheCompletedEventHandler
        
        Public Event ClearSiteCollectionsCacheCompleted As ClearSiteCollectionsCacheCompletedEventHandler
        
        Public Event GetWebDetailsFromURLCompleted As GetWebDetailsFromURLCompletedEventHandler
        
        Public Event GetListCompressedCompleted As GetListCompressedCompletedEventHandler
        
        ''' <summary>
        ''' To stop receiving results, detach with RemoveHandler using the same method and target. A
        ''' new lambda with the same body is a different delegate and removes nothing.
        ''' </summary>
        Public Event GetListCompleted As GetListCompletedEventHandler
        
        Public Event GetChildrenOfCurrentWebCompressedCompleted As GetChildrenOfCurrentWebCompressedCompletedEventHandler
        
        ''' <summary>
        ''' CheckWebChangesCompleted and GetWebChangesCompleted are separate events, and each needs
        ''' its own handler.
        ''' </summary>
        Public Event CheckWebChangesCompleted As CheckWebChangesCompletedEventHandler
        
        Public Event GetChildrenOfCurrentWebCompleted As GetChildrenOfCurrentWebCompletedEventHandler
        
        ''' <summary>
        ''' A handler that blocks holds up the thread that raised the event. When that is a client's
        ''' UI thread, the interface stops responding until the handler returns.
        ''' </summary>
        Public Event GetFoldersCompleted As GetFoldersCompletedEventHandler
        
        Public Event GetFoldersFilteredCompleted As GetFoldersFilteredCompletedEventHandler
        
        Public Event GetFoldersTestCompleted As GetFoldersTestCompletedEventHandler
        
        Public Event GetFoldersWithUserIDCompleted As GetFoldersWithUserIDCompletedEventHandler
        
        ''' <summary>
        ''' ClearWebCacheCompleted, FillWebCacheCompleted and ClearTreeCacheCompleted are
        ''' independent; handling one does not cover the others.
        ''' </summary>
        Public Event ClearWebCacheCompleted As ClearWebCacheCompletedEventHandler
        
        Public Event FillWebCacheCompleted As FillWebCacheCompletedEventHandler
        
        Public Event GetChildrenOfCurrentWebFilteredCompleted As GetChildrenOfCurrentWebFilteredCompletedEventHandler
        
        Public Event GetWebChangesCompleted As GetWebChangesCompletedEventHandler
        
        ''' <summary>
        ''' CreateFolderCompleted and CreateInnerFolderCompleted are separate events, so attach to
        ''' the one for the operation actually called.
        ''' </summary>
        Public Event CreateFolderCompleted As CreateFolderCompletedEventHandler
        
        Public Event CreateInnerFolderCompleted As CreateInnerFolderCompletedEventHandler
        
        Public Event GetChildrenOfCurrentWebWithUserIDCompleted As GetChildrenOfCurrentWebWithUserIDCompletedEventHandler
        
        ''' <summary>
        ''' ImportFile, ExportFile and MoveFileWithVersions each have their own event. A handler
        ''' attached to one is never called for another, even when the operations act on the same
        ''' file.
        ''' </summary>
        Public Event ImportFileCompleted As ImportFileCompletedEventHandler
        
        Public Event ExportFileCompleted As ExportFileCompletedEventHandler
        
        Public Event MoveFileWithVersionsCompleted As MoveFileWithVersionsCompletedEventHandler
        
        ''' <summary>
        ''' GetEmailFromExchangeCompleted and GetEmailFromExchangeWithDomainCompleted are separate
        ''' events, each with its own handler type.
        ''' </summary>
        Public Event GetEmailFromExchangeCompleted As GetEmailFromExchangeCompletedEventHandler
        
        Public Event GetEmailFromExchangeWithDomainCompleted As GetEmailFromExchangeWithDomainCompletedEventHandler
        
        Public Event GetSiteCollectionsCountCompleted As GetSiteCollectionsCountCompletedEventHandler
        
        Public Event GetUserForContextCompleted As GetUserForContextCompletedEventHandler
        
        ''' <summary>
        ''' Handlers may be attached or removed at any time, even while a call is pending. Only the
        ''' handlers present when the event is raised run.
        ''' </summary>
        Public Event GetCustomSearchPageCompleted As GetCustomSearchPageCompletedEventHandler
        
        Public Event UploadFileCompressedCompleted As UploadFileCompressedCompletedEventHandler
        
        Public Event GetServerConfigCompleted As GetServerConfigCompletedEventHandler
        
        Public Event UserHasGroupViewRightsForPeopleFieldCompleted As UserHasGroupViewRightsForPeopleFieldCompletedEventHandler
        
        Public Event FindUsersByGroupNameCompleted As FindUsersByGroupNameCompletedEventHandler
        
        Public Event FindUsersByGroupIDCompleted As FindUsersByGroupIDCompletedEventHandler
        
        Public Event FindUsersAndGroupsCompleted As FindUsersAndGroupsCompletedEventHandler
        
        ''' <summary>
        ''' IsFarmLicensedCompleted and CheckLicencesForFarmCompleted are separate events. The
        ''' Licences spelling must be matched exactly in the handler type name.
        ''' </summary>
        Public Event IsFarmLicensedCompleted As IsFarmLicensedCompletedEventHandler
        
        Public Event CheckLicencesForFarmCompleted As CheckLicencesForFarmCompletedEventHandler
        
        Public Event DMFCheckAuthenticationCompleted As DMFCheckAuthenticationCompletedEventHandler
        
        Public Event GetValidSitesStructuredCompleted As GetValidSitesStructuredCompletedEventHandler
        
        Public Event GetValidSitesGUIDCompleted As GetValidSitesGUIDCompletedEventHandler
        
        Public Event GetValidSitesGUIDFromCurrentSiteCompleted As GetValidSitesGUIDFromCurrentSiteCompletedEventHandler
        
        ''' <summary>
        ''' AdvancedGetDocLibsNFoldersInTreeCompleted and AdvancedGetDocLibsNFoldersCompleted differ
        ''' only by InTree. When results seem missing, check which of the two a handler is attached
        ''' to.
        ''' </summary>
        Public Event AdvancedGetDocLibsNFoldersInTreeCompleted As AdvancedGetDocLibsNFoldersInTreeCompletedEventHandler
        
        Public Event AdvancedGetDocLibsNFoldersCompleted As AdvancedGetDocLibsNFoldersCompletedEventHandler
        
        Public Event GetDocumentLibrariesAndFoldersCompleted As GetDocumentLibrariesAndFoldersCompletedEventHandler
        
        Public Event GetFilesInFolderCompleted As GetFilesInFolderCompletedEventHandler
        
        ''' <summary>
        ''' ContentTypeFieldsCompleted has no Get prefix, unlike the three GetContentTypes events
        ''' that follow.
        ''' </summary>
        Public Event ContentTypeFieldsCompleted As ContentTypeFieldsCompletedEventHandler
        
        Public Event GetContentTypesForFolderCompleted As GetContentTypesForFolderCompletedEventHandler
        
        Public Event GetContentTypesCompleted As GetContentTypesCompletedEventHandler
        
        ''' <summary>
        ''' VB treats identifiers case-insensitively, so GetContentTypesByURLCompleted would name
        ''' this same event despite the mixed-case Url.
        ''' </summary>
        Public Event GetContentTypesByUrlCompleted As GetContentTypesByUrlCompletedEventHandler
        
        Public Event GetViewsCompleted As GetViewsCompletedEventHandler
        
        Public Event GetItemsCompleted As GetItemsCompletedEventHandler
        
        Public Event GetFilesCompleted As GetFilesCompletedEventHandler
        
        Public Event GetFilesInFolderWithViewCompleted As GetFilesInFolderWithViewCompletedEventHandler
        
        Public Event GetListDetailsFromURLCompleted As GetListDetailsFromURLCompletedEventHandler
        
        ''' <summary>
        ''' GetListNameFromURLCompleted, GetListDetailsFromURLCompleted and
        ''' GetListViewsFromURLCompleted are three separate events despite the shared suffix.
        ''' </summary>
        Public Event GetListNameFromURLCompleted As GetListNameFromURLCompletedEventHandler
        
        Public Event GetListViewsFromURLCompleted As GetListViewsFromURLCompletedEventHandler
        
        Public Event GetListViewsCompleted As GetListViewsCompletedEventHandler
        
        Public Event GetDocumentInfoFromFileNameCompleted As GetDocumentInfoFromFileNameCompletedEventHandler
        
        ''' <summary>
        ''' GetDocumentInfoCompleted is separate from GetDocumentInfoFromFileNameCompleted above,
        ''' and each needs its own handler.
        ''' </summary>
        Public Event GetDocumentInfoCompleted As GetDocumentInfoCompletedEventHandler
        
        Public Event GetFileCompleted As GetFileCompletedEventHandler
        
        ''' <summary>
        ''' CheckOutCompleted, CheckInCompleted and DiscardCheckOutCompleted are three independent
        ''' events, so a client using all three attaches three handlers.
        ''' </summary>
        Public Event CheckOutCompleted As CheckOutCompletedEventHandler
        
        Public Event CheckInCompleted As CheckInCompletedEventHandler
        
        Public Event DiscardCheckOutCompleted As DiscardCheckOutCompletedEventHandler
        
        Public Event GetValidDocLibTemplatesCompleted As GetValidDocLibTemplatesCompletedEventHandler
        
        ''' <summary>
        ''' DMFCustomAddDocLibCompleted and DMFCustomAddDocLibWithQuickLaunchCompleted are separate
        ''' events with separate handler types.
        ''' </summary>
        Public Event DMFCustomAddDocLibCompleted As DMFCustomAddDocLibCompletedEventHandler
        
        Public Event DMFCustomAddDocLibWithQuickLaunchCompleted As DMFCustomAddDocLibWithQuickLaunchCompletedEventHandler
        
        ''' <summary>
        ''' CopyCompleted, MoveCompleted and VersionCompleted are the short operation names plus
        ''' Completed. A Handles clause must name them exactly, for example svc.CopyCompleted.
        ''' </summary>
        Public Event CopyCompleted As CopyCompletedEventHandler
        
        Public Event ImportWithVersionsCompleted As ImportWithVersionsCompletedEventHandler
        
        Public Event ExportWithVersionsCompleted As ExportWithVersionsCompletedEventHandler
        
        Public Event ExportMultipleWithVersionsCompleted As ExportMultipleWithVersionsCompletedEventHandler
        
        Public Event ExportLocalWithVersionsCompleted As ExportLocalWithVersionsCompletedEventHandler
        
        Public Event MoveMultipleFilesCompleted As MoveMultipleFilesCompletedEventHandler
        
        Public Event MoveCompleted As MoveCompletedEventHandler
        
        ''' <summary>
        ''' GetValidSitesGUIDFromChangeLogCompleted is the last of the six GetValidSites events in
        ''' this list.
        ''' </summary>
        Public Event GetValidSitesGUIDFromChangeLogCompleted As GetValidSitesGUIDFromChangeLogCompletedEventHandler
        
        Public Event VersionCompleted As VersionCompletedEventHandler
        
        Public Event GetWebAppPropertyCompleted As GetWebAppPropertyCompletedEventHandler
        
        Public Event ClearTreeCacheCompleted As ClearTreeCacheCompletedEventHandler
        
        Public Event EnsureUserCompleted As EnsureUserCompletedEventHandler
        
        Public Event IsMOSSCompleted As IsMOSSCompletedEventHandler
        
        Public Event GetDocumentPreviewPagedCompleted As GetDocumentPreviewPagedCompletedEventHandler
        
        Public Event GetImagePreviewCompleted As GetImagePreviewCompletedEventHandler
        
        Public Event GetDocumentPreviewCompleted As GetDocumentPreviewCompletedEventHandler
        
        ''' <summary>
        ''' GetPDFPageCompleted and GetPDFPreviewCompleted are separate from
        ''' GetDocumentPreviewCompleted and GetDocumentPreviewPagedCompleted, and each needs its own
        ''' handler.
        ''' </summary>
        Public Event GetPDFPageCompleted As GetPDFPageCompletedEventHandler
        
        Public Event GetPDFPreviewCompleted As GetPDFPreviewCompletedEventHandler
        
        Public Event GetEmailPreviewCompleted As GetEmailPreviewCompletedEventHandler
        
        Public Event GetEmailHeaderDetailsCompleted As GetEmailHeaderDetailsCompletedEventHandler
        
        ''' <summary>
        ''' GetFavouritesCompleted and SaveFavouritesCompleted keep the Favourites spelling of their
        ''' fields, so the handler type names must use it as well.
        ''' </summary>
        Public Event GetFavouritesCompleted As GetFavouritesCompletedEventHandler
        
        Public Event GetMachineNameCompleted As GetMachineNameCompletedEventHandler
        
        Public Event GetFarmServersCompleted As GetFarmServersCompletedEventHandler
        
        Public Event SaveFavouritesCompleted As SaveFavouritesCompletedEventHandler
        
        Public Event GetItemsMetaDataCompleted As GetItemsMetaDataCompletedEventHandler
        
        Public Event CheckPtrCompleted As CheckPtrCompletedEventHandler
        
        ''' <summary>
        ''' GetDMFLogsCompleted closes both lists. Appending a new operation's field after
        ''' GetDMFLogsOperationCompleted and its event here keeps the two lists parallel.
        ''' </summary>
        Public Event GetDMFLogsCompleted As GetDMFLogsCompletedEventHandler
        
    End Class
    
End Namespace
