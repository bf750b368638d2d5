#pragma warning disable 1591

namespace RallaVik.DMF.FirstRun.DMFRegistry {
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.Runtime.Serialization.DataContractAttribute(Name="UserOptions", Namespace="http://schemas.datacontract.org/2004/07/RallaVik.DMF.ServiceTypes")]
    [System.SerializableAttribute()]
    public partial class UserOptions : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean AdvBrowserSearchField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean BlockServerSettingChangesField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring ClientSideSearchMaskLocationField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.XmlUserOptionOfArrayOfKeyValueOfstringdoubleuHEDJ7Dj ColumnWidthsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring ColumnsToNeverReuseField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean CreateMapiFolderField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring CustomAddendumAssemblyField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring CustomFavoriteAssemblyField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring CustomOfflinePathField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring CustomTitleManagedPropertyField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DMFPlus_PEPOnField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfDateAndTimeLocaleLevelf_Pkk1qM0 DateAndTimeLocaleField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring DefaultContentTypeField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint DefaultDialogHeightField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint DefaultDialogWidthField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DefaultLastModeToFavouritesField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint DefaultWindowHeightField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint DefaultWindowWidthField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DeleteLocalFileOnUploadField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DeleteOnSaveField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring DialogLastModeField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DialogMaxedField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisableAutoCheckOutOnOpenField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisableOutlookNavigateToSiteField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisableOutlookPreviewField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisableRecycleBinField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisableUploadEmailOfflineButtonField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DispCreateFolderField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DispCreateLibraryField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisplayFoldersAndDocumentSetsOnTopField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisplayMetadataColumnsOnCopyMoveField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DontPromptToOverwriteDuplicatesField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EDLSDoNotShowPrivateBoxField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EmailAddendumsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableFarmIdForProtocolHandlerField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableFileNameProfilingFieldField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableGroupByViewsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableIncomingRulesField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableNavOnRefreshField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableSharePointActiveXControlForOpenField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableSharePointActiveXControlForOpenPDFField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableSharePointActiveXControlForOpenReadOnlyField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableSliceUploadField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableStickyViewsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableToolTipDisplayForFolderDescriptionField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableUseTheseValuesFieldField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableVirtualTreeField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint FavouriteInactivityPeriodField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint FileListReturnRowsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean FillInEmailAddressFieldsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring HelpWebSiteField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean HighlightCheckedOutFilesField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean HighlightDeclaredAsRecordFilesField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean HighlightFilesOnHoldField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring IncomingRulesField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean InformOfGoodSaveField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean InsertDocIDWithURLField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LVTSupportArticlePathField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LanguageFieldField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LastFilterColumnNameField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LastLibraryField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LastModeField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LastServerField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LastSiteField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean LoadExcelAddInsOnOpenField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean LockEmailFormatField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean LockFileFormatField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfTraceLevelf_Pkk1qM0 LoggingLevelField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint MaxDegreeOfParallelismField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint MaximumBulkFileCountField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint MaximumRecentFilesField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint MinFilterLengthField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring MySharePointLocationField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean NavigateToLocationOnModeSwitchField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint NodestoBlockField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint NodestoTriggerField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring OfficeFileNameFormatField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean OpenCsvInExcelField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean OpenDocsAsProcessField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean OpenDocsAsReadOnlyByDefaultField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean OpenFilesDirectFromUNCPathField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring OutlookFormatField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.XmlUserOptionOfXElementg0J7U6Qr OutlookPaneOptionsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring OutlookViewField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean PerformFavouritePeriodicCleanupField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfPredictiveFilingLevelf_Pkk1qM0 PredictiveEmailFilingLevelField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfPredictiveFilingTypef_Pkk1qM0 PredictiveEmailFilingTypeField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring PreviewPaneLocationField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean PreviewPaneModeField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean PromptVersionCommentsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring RecentFilesColumnsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean RemoveInvalidCharsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean RetainExistingPEFLocationField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ReuseContentTypeOnCopyMoveField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ReuseCustomPropertiesField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ReuseEmailPropertiesToApplyToAttachmentsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean RunWordAutoExecMacrosOnOpenField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfSaveAttachmentsOptionf_Pkk1qM0 SaveAttachmentTypeField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean SaveOnSendField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean SaveOnSendNoRulesField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring SaveOnSendRulesField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean SaveStubMessageField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean SaveStubMessageBlockedField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean SetOfficeDocumentTitleToFilenameField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ShowLastSearchResultsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ShowRallaVikGroupOnOfficeHomeTabField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ShowOpenVersionsOnMenuField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ShowUploadProgressDialogField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint SiteNamesStyleField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint SliceUploadBlockSizeField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring StoreBackupLocationField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean SubFoldersInListViewEnabledField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring TimeFormatField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint TitleFieldField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.XmlUserOptionOfstring TreeNodesToHideField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UniqueIDDuplicateCheckField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseDMFTakeOfflineField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseDefaultBulkFileLimitField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseDestinationDefaultsOnCopyMoveField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseDisplayTextForInsertLinkField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseDocIdRedirField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseHttpGetForDownloadField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseOriginalFileNameForInsertAttachmentField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseOutlookNamingConventionForMsgAttachmentsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseXPSForEmailPreviewField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean WindowMaxedField;
        
        [global::System.ComponentModel.BrowsableAttribute(false)]
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean AdvBrowserSearch {
            get {
                return this.AdvBrowserSearchField;
            }
            set {
                if ((object.ReferenceEquals(this.AdvBrowserSearchField, value) != true)) {
                    this.AdvBrowserSearchField = value;
                    this.RaisePropertyChanged("AdvBrowserSearch");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean BlockServerSettingChanges {
            get {
                return this.BlockServerSettingChangesField;
            }
            set {
                if ((object.ReferenceEquals(this.BlockServerSettingChangesField, value) != true)) {
                    this.BlockServerSettingChangesField = value;
                    this.RaisePropertyChanged("BlockServerSettingChanges");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring ClientSideSearchMaskLocation {
            get {
                return this.ClientSideSearchMaskLocationField;
            }
            set {
                if ((object.ReferenceEquals(this.ClientSideSearchMaskLocationField, value) != true)) {
                    this.ClientSideSearchMaskLocationField = value;
                    this.RaisePropertyChanged("ClientSideSearchMaskLocation");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.XmlUserOptionOfArrayOfKeyValueOfstringdoubleuHEDJ7Dj ColumnWidths {
            get {
                return this.ColumnWidthsField;
            }
            set {
                if ((object.ReferenceEquals(this.ColumnWidthsField, value) != true)) {
                    this.ColumnWidthsField = value;
                    this.RaisePropertyChanged("ColumnWidths");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring ColumnsToNeverReuse {
            get {
                return this.ColumnsToNeverReuseField;
            }
            set {
                if ((object.ReferenceEquals(this.ColumnsToNeverReuseField, value) != true)) {
                    this.ColumnsToNeverReuseField = value;
                    this.RaisePropertyChanged("ColumnsToNeverReuse");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean CreateMapiFolder {
            get {
                return this.CreateMapiFolderField;
            }
            set {
                if ((object.ReferenceEquals(this.CreateMapiFolderField, value) != true)) {
                    this.CreateMapiFolderField = value;
                    this.RaisePropertyChanged("CreateMapiFolder");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring CustomAddendumAssembly {
            get {
                return this.CustomAddendumAssemblyField;
            }
            set {
                if ((object.ReferenceEquals(this.CustomAddendumAssemblyField, value) != true)) {
                    this.CustomAddendumAssemblyField = value;
                    this.RaisePropertyChanged("CustomAddendumAssembly");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring CustomFavoriteAssembly {
            get {
                return this.CustomFavoriteAssemblyField;
            }
            set {
                if ((object.ReferenceEquals(this.CustomFavoriteAssemblyField, value) != true)) {
                    this.CustomFavoriteAssemblyField = value;
                    this.RaisePropertyChanged("CustomFavoriteAssembly");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring CustomOfflinePath {
            get {
                return this.CustomOfflinePathField;
            }
            set {
                if ((object.ReferenceEquals(this.CustomOfflinePathField, value) != true)) {
                    this.CustomOfflinePathField = value;
                    this.RaisePropertyChanged("CustomOfflinePath");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring CustomTitleManagedProperty {
            get {
                return this.CustomTitleManagedPropertyField;
            }
            set {
                if ((object.ReferenceEquals(this.CustomTitleManagedPropertyField, value) != true)) {
                    this.CustomTitleManagedPropertyField = value;
                    this.RaisePropertyChanged("CustomTitleManagedProperty");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DMFPlus_PEPOn {
            get {
                return this.DMFPlus_PEPOnField;
            }
            set {
                if ((object.ReferenceEquals(this.DMFPlus_PEPOnField, value) != true)) {
                    this.DMFPlus_PEPOnField = value;
                    this.RaisePropertyChanged("DMFPlus_PEPOn");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfDateAndTimeLocaleLevelf_Pkk1qM0 DateAndTimeLocale {
            get {
                return this.DateAndTimeLocaleField;
            }
            set {
                if ((object.ReferenceEquals(this.DateAndTimeLocaleField, value) != true)) {
                    this.DateAndTimeLocaleField = value;
                    this.RaisePropertyChanged("DateAndTimeLocale");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring DefaultContentType {
            get {
                return this.DefaultContentTypeField;
            }
            set {
                if ((object.ReferenceEquals(this.DefaultContentTypeField, value) != true)) {
                    this.DefaultContentTypeField = value;
                    this.RaisePropertyChanged("DefaultContentType");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint DefaultDialogHeight {
            get {
                return this.DefaultDialogHeightField;
            }
            set {
                if ((object.ReferenceEquals(this.DefaultDialogHeightField, value) != true)) {
                    this.DefaultDialogHeightField = value;
                    this.RaisePropertyChanged("DefaultDialogHeight");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint DefaultDialogWidth {
            get {
                return this.DefaultDialogWidthField;
            }
            set {
                if ((object.ReferenceEquals(this.DefaultDialogWidthField, value) != true)) {
                    this.DefaultDialogWidthField = value;
                    this.RaisePropertyChanged("DefaultDialogWidth");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DefaultLastModeToFavourites {
            get {
                return this.DefaultLastModeToFavouritesField;
            }
            set {
                if ((object.ReferenceEquals(this.DefaultLastModeToFavouritesField, value) != true)) {
                    this.DefaultLastModeToFavouritesField = value;
                    this.RaisePropertyChanged("DefaultLastModeToFavourites");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint DefaultWindowHeight {
            get {
                return this.DefaultWindowHeightField;
            }
            set {
                if ((object.ReferenceEquals(this.DefaultWindowHeightField, value) != true)) {
                    this.DefaultWindowHeightField = value;
                    this.RaisePropertyChanged("DefaultWindowHeight");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint DefaultWindowWidth {
            get {
                return this.DefaultWindowWidthField;
            }
            set {
                if ((object.ReferenceEquals(this.DefaultWindowWidthField, value) != true)) {
                    this.DefaultWindowWidthField = value;
                    this.RaisePropertyChanged("DefaultWindowWidth");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DeleteLocalFileOnUpload {
            get {
                return this.DeleteLocalFileOnUploadField;
            }
            set {
                if ((object.ReferenceEquals(this.DeleteLocalFileOnUploadField, value) != true)) {
                    this.DeleteLocalFileOnUploadField = value;
                    this.RaisePropertyChanged("DeleteLocalFileOnUpload");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DeleteOnSave {
            get {
                return this.DeleteOnSaveField;
            }
            set {
                if ((object.ReferenceEquals(this.DeleteOnSaveField, value) != true)) {
                    this.DeleteOnSaveField = value;
                    this.RaisePropertyChanged("DeleteOnSave");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring DialogLastMode {
            get {
                return this.DialogLastModeField;
            }
            set {
                if ((object.ReferenceEquals(this.DialogLastModeField, value) != true)) {
                    this.DialogLastModeField = value;
                    this.RaisePropertyChanged("DialogLastMode");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DialogMaxed {
            get {
                return this.DialogMaxedField;
            }
            set {
                if ((object.ReferenceEquals(this.DialogMaxedField, value) != true)) {
                    this.DialogMaxedField = value;
                    this.RaisePropertyChanged("DialogMaxed");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisableAutoCheckOutOnOpen {
            get {
                return this.DisableAutoCheckOutOnOpenField;
            }
            set {
                if ((object.ReferenceEquals(this.DisableAutoCheckOutOnOpenField, value) != true)) {
                    this.DisableAutoCheckOutOnOpenField = value;
                    this.RaisePropertyChanged("DisableAutoCheckOutOnOpen");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisableOutlookNavigateToSite {
            get {
                return this.DisableOutlookNavigateToSiteField;
            }
            set {
                if ((object.ReferenceEquals(this.DisableOutlookNavigateToSiteField, value) != true)) {
                    this.DisableOutlookNavigateToSiteField = value;
                    this.RaisePropertyChanged("DisableOutlookNavigateToSite");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisableOutlookPreview {
            get {
                return this.DisableOutlookPreviewField;
            }
            set {
                if ((object.ReferenceEquals(this.DisableOutlookPreviewField, value) != true)) {
                    this.DisableOutlookPreviewField = value;
                    this.RaisePropertyChanged("DisableOutlookPreview");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisableRecycleBin {
            get {
                return this.DisableRecycleBinField;
            }
            set {
                if ((object.ReferenceEquals(this.DisableRecycleBinField, value) != true)) {
                    this.DisableRecycleBinField = value;
                    this.RaisePropertyChanged("DisableRecycleBin");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisableUploadEmailOfflineButton {
            get {
                return this.DisableUploadEmailOfflineButtonField;
            }
            set {
                if ((object.ReferenceEquals(this.DisableUploadEmailOfflineButtonField, value) != true)) {
                    this.DisableUploadEmailOfflineButtonField = value;
                    this.RaisePropertyChanged("DisableUploadEmailOfflineButton");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DispCreateFolder {
            get {
                return this.DispCreateFolderField;
            }
            set {
                if ((object.ReferenceEquals(this.DispCreateFolderField, value) != true)) {
                    this.DispCreateFolderField = value;
                    this.RaisePropertyChanged("DispCreateFolder");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DispCreateLibrary {
            get {
                return this.DispCreateLibraryField;
            }
            set {
                if ((object.ReferenceEquals(this.DispCreateLibraryField, value) != true)) {
                    this.DispCreateLibraryField = value;
                    this.RaisePropertyChanged("DispCreateLibrary");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisplayFoldersAndDocumentSetsOnTop {
            get {
                return this.DisplayFoldersAndDocumentSetsOnTopField;
            }
            set {
                if ((object.ReferenceEquals(this.DisplayFoldersAndDocumentSetsOnTopField, value) != true)) {
                    this.DisplayFoldersAndDocumentSetsOnTopField = value;
                    this.RaisePropertyChanged("DisplayFoldersAndDocumentSetsOnTop");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DisplayMetadataColumnsOnCopyMove {
            get {
                return this.DisplayMetadataColumnsOnCopyMoveField;
            }
            set {
                if ((object.ReferenceEquals(this.DisplayMetadataColumnsOnCopyMoveField, value) != true)) {
                    this.DisplayMetadataColumnsOnCopyMoveField = value;
                    this.RaisePropertyChanged("DisplayMetadataColumnsOnCopyMove");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean DontPromptToOverwriteDuplicates {
            get {
                return this.DontPromptToOverwriteDuplicatesField;
            }
            set {
                if ((object.ReferenceEquals(this.DontPromptToOverwriteDuplicatesField, value) != true)) {
                    this.DontPromptToOverwriteDuplicatesField = value;
                    this.RaisePropertyChanged("DontPromptToOverwriteDuplicates");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EDLSDoNotShowPrivateBox {
            get {
                return this.EDLSDoNotShowPrivateBoxField;
            }
            set {
                if ((object.ReferenceEquals(this.EDLSDoNotShowPrivateBoxField, value) != true)) {
                    this.EDLSDoNotShowPrivateBoxField = value;
                    this.RaisePropertyChanged("EDLSDoNotShowPrivateBox");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EmailAddendums {
            get {
                return this.EmailAddendumsField;
            }
            set {
                if ((object.ReferenceEquals(this.EmailAddendumsField, value) != true)) {
                    this.EmailAddendumsField = value;
                    this.RaisePropertyChanged("EmailAddendums");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableFarmIdForProtocolHandler {
            get {
                return this.EnableFarmIdForProtocolHandlerField;
            }
            set {
                if ((object.ReferenceEquals(this.EnableFarmIdForProtocolHandlerField, value) != true)) {
                    this.EnableFarmIdForProtocolHandlerField = value;
                    this.RaisePropertyChanged("EnableFarmIdForProtocolHandler");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableFileNameProfilingField {
            get {
                return this.EnableFileNameProfilingFieldField;
            }
            set {
                if ((object.ReferenceEquals(this.EnableFileNameProfilingFieldField, value) != true)) {
                    this.EnableFileNameProfilingFieldField = value;
                    this.RaisePropertyChanged("EnableFileNameProfilingField");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableGroupByViews {
            get {
                return this.EnableGroupByViewsField;
            }
            set {
                if ((object.ReferenceEquals(this.EnableGroupByViewsField, value) != true)) {
                    this.EnableGroupByViewsField = value;
                    this.RaisePropertyChanged("EnableGroupByViews");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableIncomingRules {
            get {
                return this.EnableIncomingRulesField;
            }
            set {
                if ((object.ReferenceEquals(this.EnableIncomingRulesField, value) != true)) {
                    this.EnableIncomingRulesField = value;
                    this.RaisePropertyChanged("EnableIncomingRules");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableNavOnRefresh {
            get {
                return this.EnableNavOnRefreshField;
            }
            set {
                if ((object.ReferenceEquals(this.EnableNavOnRefreshField, value) != true)) {
                    this.EnableNavOnRefreshField = value;
                    this.RaisePropertyChanged("EnableNavOnRefresh");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableSharePointActiveXControlForOpen {
            get {
                return this.EnableSharePointActiveXControlForOpenField;
            }
            set {
                if ((object.ReferenceEquals(this.EnableSharePointActiveXControlForOpenField, value) != true)) {
                    this.EnableSharePointActiveXControlForOpenField = value;
                    this.RaisePropertyChanged("EnableSharePointActiveXControlForOpen");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableSharePointActiveXControlForOpenPDF {
            get {
                return this.EnableSharePointActiveXControlForOpenPDFField;
            }
            set {
                if ((object.ReferenceEquals(this.EnableSharePointActiveXControlForOpenPDFField, value) != true)) {
                    this.EnableSharePointActiveXControlForOpenPDFField = value;
                    this.RaisePropertyChanged("EnableSharePointActiveXControlForOpenPDF");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableSharePointActiveXControlForOpenReadOnly {
            get {
                return this.EnableSharePointActiveXControlForOpenReadOnlyField;
            }
            set {
                if ((object.ReferenceEquals(this.EnableSharePointActiveXControlForOpenReadOnlyField, value) != true)) {
                    this.EnableSharePointActiveXControlForOpenReadOnlyField = value;
                    this.RaisePropertyChanged("EnableSharePointActiveXControlForOpenReadOnly");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableSliceUpload {
            get {
                return this.EnableSliceUploadField;
            }
            set {
                if ((object.ReferenceEquals(this.EnableSliceUploadField, value) != true)) {
                    this.EnableSliceUploadField = value;
                    this.RaisePropertyChanged("EnableSliceUpload");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableStickyViews {
            get {
                return this.EnableStickyViewsField;
            }
            set {
                if ((object.ReferenceEquals(this.EnableStickyViewsField, value) != true)) {
                    this.EnableStickyViewsField = value;
                    this.RaisePropertyChanged("EnableStickyViews");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableToolTipDisplayForFolderDescription {
            get {
                return this.EnableToolTipDisplayForFolderDescriptionField;
            }
            set {
                if ((object.ReferenceEquals(this.EnableToolTipDisplayForFolderDescriptionField, value) != true)) {
                    this.EnableToolTipDisplayForFolderDescriptionField = value;
                    this.RaisePropertyChanged("EnableToolTipDisplayForFolderDescription");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableUseTheseValuesField {
            get {
                return this.EnableUseTheseValuesFieldField;
            }
            set {
                if ((object.ReferenceEquals(this.EnableUseTheseValuesFieldField, value) != true)) {
                    this.EnableUseTheseValuesFieldField = value;
                    this.RaisePropertyChanged("EnableUseTheseValuesField");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean EnableVirtualTree {
            get {
                return this.EnableVirtualTreeField;
            }
            set {
                if ((object.ReferenceEquals(this.EnableVirtualTreeField, value) != true)) {
                    this.EnableVirtualTreeField = value;
                    this.RaisePropertyChanged("EnableVirtualTree");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint FavouriteInactivityPeriod {
            get {
                return this.FavouriteInactivityPeriodField;
            }
            set {
                if ((object.ReferenceEquals(this.FavouriteInactivityPeriodField, value) != true)) {
                    this.FavouriteInactivityPeriodField = value;
                    this.RaisePropertyChanged("FavouriteInactivityPeriod");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint FileListReturnRows {
            get {
                return this.FileListReturnRowsField;
            }
            set {
                if ((object.ReferenceEquals(this.FileListReturnRowsField, value) != true)) {
                    this.FileListReturnRowsField = value;
                    this.RaisePropertyChanged("FileListReturnRows");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean FillInEmailAddressFields {
            get {
                return this.FillInEmailAddressFieldsField;
            }
            set {
                if ((object.ReferenceEquals(this.FillInEmailAddressFieldsField, value) != true)) {
                    this.FillInEmailAddressFieldsField = value;
                    this.RaisePropertyChanged("FillInEmailAddressFields");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring HelpWebSite {
            get {
                return this.HelpWebSiteField;
            }
            set {
                if ((object.ReferenceEquals(this.HelpWebSiteField, value) != true)) {
                    this.HelpWebSiteField = value;
                    this.RaisePropertyChanged("HelpWebSite");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean HighlightCheckedOutFiles {
            get {
                return this.HighlightCheckedOutFilesField;
            }
            set {
                if ((object.ReferenceEquals(this.HighlightCheckedOutFilesField, value) != true)) {
                    this.HighlightCheckedOutFilesField = value;
                    this.RaisePropertyChanged("HighlightCheckedOutFiles");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean HighlightDeclaredAsRecordFiles {
            get {
                return this.HighlightDeclaredAsRecordFilesField;
            }
            set {
                if ((object.ReferenceEquals(this.HighlightDeclaredAsRecordFilesField, value) != true)) {
                    this.HighlightDeclaredAsRecordFilesField = value;
                    this.RaisePropertyChanged("HighlightDeclaredAsRecordFiles");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean HighlightFilesOnHold {
            get {
                return this.HighlightFilesOnHoldField;
            }
            set {
                if ((object.ReferenceEquals(this.HighlightFilesOnHoldField, value) != true)) {
                    this.HighlightFilesOnHoldField = value;
                    this.RaisePropertyChanged("HighlightFilesOnHold");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring IncomingRules {
            get {
                return this.IncomingRulesField;
            }
            set {
                if ((object.ReferenceEquals(this.IncomingRulesField, value) != true)) {
                    this.IncomingRulesField = value;
                    this.RaisePropertyChanged("IncomingRules");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean InformOfGoodSave {
            get {
                return this.InformOfGoodSaveField;
            }
            set {
                if ((object.ReferenceEquals(this.InformOfGoodSaveField, value) != true)) {
                    this.InformOfGoodSaveField = value;
                    this.RaisePropertyChanged("InformOfGoodSave");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean InsertDocIDWithURL {
            get {
                return this.InsertDocIDWithURLField;
            }
            set {
                if ((object.ReferenceEquals(this.InsertDocIDWithURLField, value) != true)) {
                    this.InsertDocIDWithURLField = value;
                    this.RaisePropertyChanged("InsertDocIDWithURL");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LVTSupportArticlePath {
            get {
                return this.LVTSupportArticlePathField;
            }
            set {
                if ((object.ReferenceEquals(this.LVTSupportArticlePathField, value) != true)) {
                    this.LVTSupportArticlePathField = value;
                    this.RaisePropertyChanged("LVTSupportArticlePath");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LanguageField {
            get {
                return this.LanguageFieldField;
            }
            set {
                if ((object.ReferenceEquals(this.LanguageFieldField, value) != true)) {
                    this.LanguageFieldField = value;
                    this.RaisePropertyChanged("LanguageField");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LastFilterColumnName {
            get {
                return this.LastFilterColumnNameField;
            }
            set {
                if ((object.ReferenceEquals(this.LastFilterColumnNameField, value) != true)) {
                    this.LastFilterColumnNameField = value;
                    this.RaisePropertyChanged("LastFilterColumnName");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LastLibrary {
            get {
                return this.LastLibraryField;
            }
            set {
                if ((object.ReferenceEquals(this.LastLibraryField, value) != true)) {
                    this.LastLibraryField = value;
                    this.RaisePropertyChanged("LastLibrary");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LastMode {
            get {
                return this.LastModeField;
            }
            set {
                if ((object.ReferenceEquals(this.LastModeField, value) != true)) {
                    this.LastModeField = value;
                    this.RaisePropertyChanged("LastMode");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LastServer {
            get {
                return this.LastServerField;
            }
            set {
                if ((object.ReferenceEquals(this.LastServerField, value) != true)) {
                    this.LastServerField = value;
                    this.RaisePropertyChanged("LastServer");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring LastSite {
            get {
                return this.LastSiteField;
            }
            set {
                if ((object.ReferenceEquals(this.LastSiteField, value) != true)) {
                    this.LastSiteField = value;
                    this.RaisePropertyChanged("LastSite");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean LoadExcelAddInsOnOpen {
            get {
                return this.LoadExcelAddInsOnOpenField;
            }
            set {
                if ((object.ReferenceEquals(this.LoadExcelAddInsOnOpenField, value) != true)) {
                    this.LoadExcelAddInsOnOpenField = value;
                    this.RaisePropertyChanged("LoadExcelAddInsOnOpen");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean LockEmailFormat {
            get {
                return this.LockEmailFormatField;
            }
            set {
                if ((object.ReferenceEquals(this.LockEmailFormatField, value) != true)) {
                    this.LockEmailFormatField = value;
                    this.RaisePropertyChanged("LockEmailFormat");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean LockFileFormat {
            get {
                return this.LockFileFormatField;
            }
            set {
                if ((object.ReferenceEquals(this.LockFileFormatField, value) != true)) {
                    this.LockFileFormatField = value;
                    this.RaisePropertyChanged("LockFileFormat");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfTraceLevelf_Pkk1qM0 LoggingLevel {
            get {
                return this.LoggingLevelField;
            }
            set {
                if ((object.ReferenceEquals(this.LoggingLevelField, value) != true)) {
                    this.LoggingLevelField = value;
                    this.RaisePropertyChanged("LoggingLevel");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint MaxDegreeOfParallelism {
            get {
                return this.MaxDegreeOfParallelismField;
            }
            set {
                if ((object.ReferenceEquals(this.MaxDegreeOfParallelismField, value) != true)) {
                    this.MaxDegreeOfParallelismField = value;
                    this.RaisePropertyChanged("MaxDegreeOfParallelism");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint MaximumBulkFileCount {
            get {
                return this.MaximumBulkFileCountField;
            }
            set {
                if ((object.ReferenceEquals(this.MaximumBulkFileCountField, value) != true)) {
                    this.MaximumBulkFileCountField = value;
                    this.RaisePropertyChanged("MaximumBulkFileCount");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint MaximumRecentFiles {
            get {
                return this.MaximumRecentFilesField;
            }
            set {
                if ((object.ReferenceEquals(this.MaximumRecentFilesField, value) != true)) {
                    this.MaximumRecentFilesField = value;
                    this.RaisePropertyChanged("MaximumRecentFiles");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint MinFilterLength {
            get {
                return this.MinFilterLengthField;
            }
            set {
                if ((object.ReferenceEquals(this.MinFilterLengthField, value) != true)) {
                    this.MinFilterLengthField = value;
                    this.RaisePropertyChanged("MinFilterLength");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring MySharePointLocation {
            get {
                return this.MySharePointLocationField;
            }
            set {
                if ((object.ReferenceEquals(this.MySharePointLocationField, value) != true)) {
                    this.MySharePointLocationField = value;
                    this.RaisePropertyChanged("MySharePointLocation");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean NavigateToLocationOnModeSwitch {
            get {
                return this.NavigateToLocationOnModeSwitchField;
            }
            set {
                if ((object.ReferenceEquals(this.NavigateToLocationOnModeSwitchField, value) != true)) {
                    this.NavigateToLocationOnModeSwitchField = value;
                    this.RaisePropertyChanged("NavigateToLocationOnModeSwitch");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint NodestoBlock {
            get {
                return this.NodestoBlockField;
            }
            set {
                if ((object.ReferenceEquals(this.NodestoBlockField, value) != true)) {
                    this.NodestoBlockField = value;
                    this.RaisePropertyChanged("NodestoBlock");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint NodestoTrigger {
            get {
                return this.NodestoTriggerField;
            }
            set {
                if ((object.ReferenceEquals(this.NodestoTriggerField, value) != true)) {
                    this.NodestoTriggerField = value;
                    this.RaisePropertyChanged("NodestoTrigger");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring OfficeFileNameFormat {
            get {
                return this.OfficeFileNameFormatField;
            }
            set {
                if ((object.ReferenceEquals(this.OfficeFileNameFormatField, value) != true)) {
                    this.OfficeFileNameFormatField = value;
                    this.RaisePropertyChanged("OfficeFileNameFormat");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean OpenCsvInExcel {
            get {
                return this.OpenCsvInExcelField;
            }
            set {
                if ((object.ReferenceEquals(this.OpenCsvInExcelField, value) != true)) {
                    this.OpenCsvInExcelField = value;
                    this.RaisePropertyChanged("OpenCsvInExcel");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean OpenDocsAsProcess {
            get {
                return this.OpenDocsAsProcessField;
            }
            set {
                if ((object.ReferenceEquals(this.OpenDocsAsProcessField, value) != true)) {
                    this.OpenDocsAsProcessField = value;
                    this.RaisePropertyChanged("OpenDocsAsProcess");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean OpenDocsAsReadOnlyByDefault {
            get {
                return this.OpenDocsAsReadOnlyByDefaultField;
            }
            set {
                if ((object.ReferenceEquals(this.OpenDocsAsReadOnlyByDefaultField, value) != true)) {
                    this.OpenDocsAsReadOnlyByDefaultField = value;
                    this.RaisePropertyChanged("OpenDocsAsReadOnlyByDefault");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean OpenFilesDirectFromUNCPath {
            get {
                return this.OpenFilesDirectFromUNCPathField;
            }
            set {
                if ((object.ReferenceEquals(this.OpenFilesDirectFromUNCPathField, value) != true)) {
                    this.OpenFilesDirectFromUNCPathField = value;
                    this.RaisePropertyChanged("OpenFilesDirectFromUNCPath");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring OutlookFormat {
            get {
                return this.OutlookFormatField;
            }
            set {
                if ((object.ReferenceEquals(this.OutlookFormatField, value) != true)) {
                    this.OutlookFormatField = value;
                    this.RaisePropertyChanged("OutlookFormat");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.XmlUserOptionOfXElementg0J7U6Qr OutlookPaneOptions {
            get {
                return this.OutlookPaneOptionsField;
            }
            set {
                if ((object.ReferenceEquals(this.OutlookPaneOptionsField, value) != true)) {
                    this.OutlookPaneOptionsField = value;
                    this.RaisePropertyChanged("OutlookPaneOptions");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring OutlookView {
            get {
                return this.OutlookViewField;
            }
            set {
                if ((object.ReferenceEquals(this.OutlookViewField, value) != true)) {
                    this.OutlookViewField = value;
                    this.RaisePropertyChanged("OutlookView");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean PerformFavouritePeriodicCleanup {
            get {
                return this.PerformFavouritePeriodicCleanupField;
            }
            set {
                if ((object.ReferenceEquals(this.PerformFavouritePeriodicCleanupField, value) != true)) {
                    this.PerformFavouritePeriodicCleanupField = value;
                    this.RaisePropertyChanged("PerformFavouritePeriodicCleanup");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfPredictiveFilingLevelf_Pkk1qM0 PredictiveEmailFilingLevel {
            get {
                return this.PredictiveEmailFilingLevelField;
            }
            set {
                if ((object.ReferenceEquals(this.PredictiveEmailFilingLevelField, value) != true)) {
                    this.PredictiveEmailFilingLevelField = value;
                    this.RaisePropertyChanged("PredictiveEmailFilingLevel");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfPredictiveFilingTypef_Pkk1qM0 PredictiveEmailFilingType {
            get {
                return this.PredictiveEmailFilingTypeField;
            }
            set {
                if ((object.ReferenceEquals(this.PredictiveEmailFilingTypeField, value) != true)) {
                    this.PredictiveEmailFilingTypeField = value;
                    this.RaisePropertyChanged("PredictiveEmailFilingType");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring PreviewPaneLocation {
            get {
                return this.PreviewPaneLocationField;
            }
            set {
                if ((object.ReferenceEquals(this.PreviewPaneLocationField, value) != true)) {
                    this.PreviewPaneLocationField = value;
                    this.RaisePropertyChanged("PreviewPaneLocation");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean PreviewPaneMode {
            get {
                return this.PreviewPaneModeField;
            }
            set {
                if ((object.ReferenceEquals(this.PreviewPaneModeField, value) != true)) {
                    this.PreviewPaneModeField = value;
                    this.RaisePropertyChanged("PreviewPaneMode");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean PromptVersionComments {
            get {
                return this.PromptVersionCommentsField;
            }
            set {
                if ((object.ReferenceEquals(this.PromptVersionCommentsField, value) != true)) {
                    this.PromptVersionCommentsField = value;
                    this.RaisePropertyChanged("PromptVersionComments");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring RecentFilesColumns {
            get {
                return this.RecentFilesColumnsField;
            }
            set {
                if ((object.ReferenceEquals(this.RecentFilesColumnsField, value) != true)) {
                    this.RecentFilesColumnsField = value;
                    this.RaisePropertyChanged("RecentFilesColumns");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean RemoveInvalidChars {
            get {
                return this.RemoveInvalidCharsField;
            }
            set {
                if ((object.ReferenceEquals(this.RemoveInvalidCharsField, value) != true)) {
                    this.RemoveInvalidCharsField = value;
                    this.RaisePropertyChanged("RemoveInvalidChars");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean RetainExistingPEFLocation {
            get {
                return this.RetainExistingPEFLocationField;
            }
            set {
                if ((object.ReferenceEquals(this.RetainExistingPEFLocationField, value) != true)) {
                    this.RetainExistingPEFLocationField = value;
                    this.RaisePropertyChanged("RetainExistingPEFLocation");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ReuseContentTypeOnCopyMove {
            get {
                return this.ReuseContentTypeOnCopyMoveField;
            }
            set {
                if ((object.ReferenceEquals(this.ReuseContentTypeOnCopyMoveField, value) != true)) {
                    this.ReuseContentTypeOnCopyMoveField = value;
                    this.RaisePropertyChanged("ReuseContentTypeOnCopyMove");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ReuseCustomProperties {
            get {
                return this.ReuseCustomPropertiesField;
            }
            set {
                if ((object.ReferenceEquals(this.ReuseCustomPropertiesField, value) != true)) {
                    this.ReuseCustomPropertiesField = value;
                    this.RaisePropertyChanged("ReuseCustomProperties");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ReuseEmailPropertiesToApplyToAttachments {
            get {
                return this.ReuseEmailPropertiesToApplyToAttachmentsField;
            }
            set {
                if ((object.ReferenceEquals(this.ReuseEmailPropertiesToApplyToAttachmentsField, value) != true)) {
                    this.ReuseEmailPropertiesToApplyToAttachmentsField = value;
                    this.RaisePropertyChanged("ReuseEmailPropertiesToApplyToAttachments");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean RunWordAutoExecMacrosOnOpen {
            get {
                return this.RunWordAutoExecMacrosOnOpenField;
            }
            set {
                if ((object.ReferenceEquals(this.RunWordAutoExecMacrosOnOpenField, value) != true)) {
                    this.RunWordAutoExecMacrosOnOpenField = value;
                    this.RaisePropertyChanged("RunWordAutoExecMacrosOnOpen");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfSaveAttachmentsOptionf_Pkk1qM0 SaveAttachmentType {
            get {
                return this.SaveAttachmentTypeField;
            }
            set {
                if ((object.ReferenceEquals(this.SaveAttachmentTypeField, value) != true)) {
                    this.SaveAttachmentTypeField = value;
                    this.RaisePropertyChanged("SaveAttachmentType");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean SaveOnSend {
            get {
                return this.SaveOnSendField;
            }
            set {
                if ((object.ReferenceEquals(this.SaveOnSendField, value) != true)) {
                    this.SaveOnSendField = value;
                    this.RaisePropertyChanged("SaveOnSend");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean SaveOnSendNoRules {
            get {
                return this.SaveOnSendNoRulesField;
            }
            set {
                if ((object.ReferenceEquals(this.SaveOnSendNoRulesField, value) != true)) {
                    this.SaveOnSendNoRulesField = value;
                    this.RaisePropertyChanged("SaveOnSendNoRules");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring SaveOnSendRules {
            get {
                return this.SaveOnSendRulesField;
            }
            set {
                if ((object.ReferenceEquals(this.SaveOnSendRulesField, value) != true)) {
                    this.SaveOnSendRulesField = value;
                    this.RaisePropertyChanged("SaveOnSendRules");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean SaveStubMessage {
            get {
                return this.SaveStubMessageField;
            }
            set {
                if ((object.ReferenceEquals(this.SaveStubMessageField, value) != true)) {
                    this.SaveStubMessageField = value;
                    this.RaisePropertyChanged("SaveStubMessage");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean SaveStubMessageBlocked {
            get {
                return this.SaveStubMessageBlockedField;
            }
            set {
                if ((object.ReferenceEquals(this.SaveStubMessageBlockedField, value) != true)) {
                    this.SaveStubMessageBlockedField = value;
                    this.RaisePropertyChanged("SaveStubMessageBlocked");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean SetOfficeDocumentTitleToFilename {
            get {
                return this.SetOfficeDocumentTitleToFilenameField;
            }
            set {
                if ((object.ReferenceEquals(this.SetOfficeDocumentTitleToFilenameField, value) != true)) {
                    this.SetOfficeDocumentTitleToFilenameField = value;
                    this.RaisePropertyChanged("SetOfficeDocumentTitleToFilename");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ShowLastSearchResults {
            get {
                return this.ShowLastSearchResultsField;
            }
            set {
                if ((object.ReferenceEquals(this.ShowLastSearchResultsField, value) != true)) {
                    this.ShowLastSearchResultsField = value;
                    this.RaisePropertyChanged("ShowLastSearchResults");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ShowRallaVikGroupOnOfficeHomeTab {
            get {
                return this.ShowRallaVikGroupOnOfficeHomeTabField;
            }
            set {
                if ((object.ReferenceEquals(this.ShowRallaVikGroupOnOfficeHomeTabField, value) != true)) {
                    this.ShowRallaVikGroupOnOfficeHomeTabField = value;
                    this.RaisePropertyChanged("ShowRallaVikGroupOnOfficeHomeTab");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ShowOpenVersionsOnMenu {
            get {
                return this.ShowOpenVersionsOnMenuField;
            }
            set {
                if ((object.ReferenceEquals(this.ShowOpenVersionsOnMenuField, value) != true)) {
                    this.ShowOpenVersionsOnMenuField = value;
                    this.RaisePropertyChanged("ShowOpenVersionsOnMenu");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean ShowUploadProgressDialog {
            get {
                return this.ShowUploadProgressDialogField;
            }
            set {
                if ((object.ReferenceEquals(this.ShowUploadProgressDialogField, value) != true)) {
                    this.ShowUploadProgressDialogField = value;
                    this.RaisePropertyChanged("ShowUploadProgressDialog");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint SiteNamesStyle {
            get {
                return this.SiteNamesStyleField;
            }
            set {
                if ((object.ReferenceEquals(this.SiteNamesStyleField, value) != true)) {
                    this.SiteNamesStyleField = value;
                    this.RaisePropertyChanged("SiteNamesStyle");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint SliceUploadBlockSize {
            get {
                return this.SliceUploadBlockSizeField;
            }
            set {
                if ((object.ReferenceEquals(this.SliceUploadBlockSizeField, value) != true)) {
                    this.SliceUploadBlockSizeField = value;
                    this.RaisePropertyChanged("SliceUploadBlockSize");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring StoreBackupLocation {
            get {
                return this.StoreBackupLocationField;
            }
            set {
                if ((object.ReferenceEquals(this.StoreBackupLocationField, value) != true)) {
                    this.StoreBackupLocationField = value;
                    this.RaisePropertyChanged("StoreBackupLocation");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean SubFoldersInListViewEnabled {
            get {
                return this.SubFoldersInListViewEnabledField;
            }
            set {
                if ((object.ReferenceEquals(this.SubFoldersInListViewEnabledField, value) != true)) {
                    this.SubFoldersInListViewEnabledField = value;
                    this.RaisePropertyChanged("SubFoldersInListViewEnabled");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfstring TimeFormat {
            get {
                return this.TimeFormatField;
            }
            set {
                if ((object.ReferenceEquals(this.TimeFormatField, value) != true)) {
                    this.TimeFormatField = value;
                    this.RaisePropertyChanged("TimeFormat");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfint TitleField {
            get {
                return this.TitleFieldField;
            }
            set {
                if ((object.ReferenceEquals(this.TitleFieldField, value) != true)) {
                    this.TitleFieldField = value;
                    this.RaisePropertyChanged("TitleField");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.XmlUserOptionOfstring TreeNodesToHide {
            get {
                return this.TreeNodesToHideField;
            }
            set {
                if ((object.ReferenceEquals(this.TreeNodesToHideField, value) != true)) {
                    this.TreeNodesToHideField = value;
                    this.RaisePropertyChanged("TreeNodesToHide");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UniqueIDDuplicateCheck {
            get {
                return this.UniqueIDDuplicateCheckField;
            }
            set {
                if ((object.ReferenceEquals(this.UniqueIDDuplicateCheckField, value) != true)) {
                    this.UniqueIDDuplicateCheckField = value;
                    this.RaisePropertyChanged("UniqueIDDuplicateCheck");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseDMFTakeOffline {
            get {
                return this.UseDMFTakeOfflineField;
            }
            set {
                if ((object.ReferenceEquals(this.UseDMFTakeOfflineField, value) != true)) {
                    this.UseDMFTakeOfflineField = value;
                    this.RaisePropertyChanged("UseDMFTakeOffline");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseDefaultBulkFileLimit {
            get {
                return this.UseDefaultBulkFileLimitField;
            }
            set {
                if ((object.ReferenceEquals(this.UseDefaultBulkFileLimitField, value) != true)) {
                    this.UseDefaultBulkFileLimitField = value;
                    this.RaisePropertyChanged("UseDefaultBulkFileLimit");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseDestinationDefaultsOnCopyMove {
            get {
                return this.UseDestinationDefaultsOnCopyMoveField;
            }
            set {
                if ((object.ReferenceEquals(this.UseDestinationDefaultsOnCopyMoveField, value) != true)) {
                    this.UseDestinationDefaultsOnCopyMoveField = value;
                    this.RaisePropertyChanged("UseDestinationDefaultsOnCopyMove");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseDisplayTextForInsertLink {
            get {
                return this.UseDisplayTextForInsertLinkField;
            }
            set {
                if ((object.ReferenceEquals(this.UseDisplayTextForInsertLinkField, value) != true)) {
                    this.UseDisplayTextForInsertLinkField = value;
                    this.RaisePropertyChanged("UseDisplayTextForInsertLink");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseDocIdRedir {
            get {
                return this.UseDocIdRedirField;
            }
            set {
                if ((object.ReferenceEquals(this.UseDocIdRedirField, value) != true)) {
                    this.UseDocIdRedirField = value;
                    this.RaisePropertyChanged("UseDocIdRedir");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseHttpGetForDownload {
            get {
                return this.UseHttpGetForDownloadField;
            }
            set {
                if ((object.ReferenceEquals(this.UseHttpGetForDownloadField, value) != true)) {
                    this.UseHttpGetForDownloadField = value;
                    this.RaisePropertyChanged("UseHttpGetForDownload");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseOriginalFileNameForInsertAttachment {
            get {
                return this.UseOriginalFileNameForInsertAttachmentField;
            }
            set {
                if ((object.ReferenceEquals(this.UseOriginalFileNameForInsertAttachmentField, value) != true)) {
                    this.UseOriginalFileNameForInsertAttachmentField = value;
                    this.RaisePropertyChanged("UseOriginalFileNameForInsertAttachment");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseOutlookNamingConventionForMsgAttachments {
            get {
                return this.UseOutlookNamingConventionForMsgAttachmentsField;
            }
            set {
                if ((object.ReferenceEquals(this.UseOutlookNamingConventionForMsgAttachmentsField, value) != true)) {
                    this.UseOutlookNamingConventionForMsgAttachmentsField = value;
                    this.RaisePropertyChanged("UseOutlookNamingConventionForMsgAttachments");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean UseXPSForEmailPreview {
            get {
                return this.UseXPSForEmailPreviewField;
            }
            set {
                if ((object.ReferenceEquals(this.UseXPSForEmailPreviewField, value) != true)) {
                    this.UseXPSForEmailPreviewField = value;
                    this.RaisePropertyChanged("UseXPSForEmailPreview");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.UserOptionOfboolean WindowMaxed {
            get {
                return this.WindowMaxedField;
            }
            set {
                if ((object.ReferenceEquals(this.WindowMaxedField, value) != true)) {
                    this.WindowMaxedField = value;
                    this.RaisePropertyChanged("WindowMaxed");
                }
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
}

#pragma warning restore 1591
