namespace RallaVik.DMF.FirstRun.DMFRegistry {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="Server", Namespace="http://schemas.datacontract.org/2004/07/RallaVik.DMF.ServiceTypes")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public partial class Server : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool AllowAuditAccessAllUsersField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool AssignPredictiveEmailFilingTagsField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string BrowseResultSourceField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool EnablePrivateGroupsField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool EnableTrackingField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string ExcludedServerMessageField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string ExcludedServersField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string ExcludedSiteCollectionsField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Guid FarmIdField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<bool> Is365Field;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool IsFromGroupPolicyField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<bool> IsFullServerField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<bool> IsLiteField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<bool> LastCallFailedField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string LibrariesToIgnoreField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string MattersServerRelativePathField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private RallaVik.DMF.FirstRun.DMFRegistry.ServerType ServerTypeField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool SubscriptionsField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string SubscriptionsServerRelativePathField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<bool> SupportsComplianceField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<bool> SupportsKeyFiltersField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<bool> SupportsMetaDataNavigationField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string TitleField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string UrlsToExcludeFromSearchSiteTreeField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string WebAppNameField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string authenticationMethodField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool compressionField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool deleteField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool dirtyField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool formAuthenticationField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool gatewayFormsAuthField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool hideInTreeViewField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<bool> isFoundation2010Field;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool isMOSSField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool isNewField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<bool> isServer2010Field;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool mattersField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string mattersProviderField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string originalNameField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Uri pathField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool searchField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private int timeoutField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string webServicePathField;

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
        public bool AllowAuditAccessAllUsers {
            get {
                return this.AllowAuditAccessAllUsersField;
            }
            set {
                if ((this.AllowAuditAccessAllUsersField.Equals(value) != true)) {
                    this.AllowAuditAccessAllUsersField = value;
                    this.RaisePropertyChanged("AllowAuditAccessAllUsers");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool AssignPredictiveEmailFilingTags {
            get {
                return this.AssignPredictiveEmailFilingTagsField;
            }
            set {
                if ((this.AssignPredictiveEmailFilingTagsField.Equals(value) != true)) {
                    this.AssignPredictiveEmailFilingTagsField = value;
                    this.RaisePropertyChanged("AssignPredictiveEmailFilingTags");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BrowseResultSource {
            get {
                return this.BrowseResultSourceField;
            }
            set {
                if ((object.ReferenceEquals(this.BrowseResultSourceField, value) != true)) {
                    this.BrowseResultSourceField = value;
                    this.RaisePropertyChanged("BrowseResultSource");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool EnablePrivateGroups {
            get {
                return this.EnablePrivateGroupsField;
            }
            set {
                if ((this.EnablePrivateGroupsField.Equals(value) != true)) {
                    this.EnablePrivateGroupsField = value;
                    this.RaisePropertyChanged("EnablePrivateGroups");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool EnableTracking {
            get {
                return this.EnableTrackingField;
            }
            set {
                if ((this.EnableTrackingField.Equals(value) != true)) {
                    this.EnableTrackingField = value;
                    this.RaisePropertyChanged("EnableTracking");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ExcludedServerMessage {
            get {
                return this.ExcludedServerMessageField;
            }
            set {
                if ((object.ReferenceEquals(this.ExcludedServerMessageField, value) != true)) {
                    this.ExcludedServerMessageField = value;
                    this.RaisePropertyChanged("ExcludedServerMessage");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ExcludedServers {
            get {
                return this.ExcludedServersField;
            }
            set {
                if ((object.ReferenceEquals(this.ExcludedServersField, value) != true)) {
                    this.ExcludedServersField = value;
                    this.RaisePropertyChanged("ExcludedServers");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ExcludedSiteCollections {
            get {
                return this.ExcludedSiteCollectionsField;
            }
            set {
                if ((object.ReferenceEquals(this.ExcludedSiteCollectionsField, value) != true)) {
                    this.ExcludedSiteCollectionsField = value;
                    this.RaisePropertyChanged("ExcludedSiteCollections");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid FarmId {
            get {
                return this.FarmIdField;
            }
            set {
                if ((this.FarmIdField.Equals(value) != true)) {
                    this.FarmIdField = value;
                    this.RaisePropertyChanged("FarmId");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<bool> Is365 {
            get {
                return this.Is365Field;
            }
            set {
                if ((this.Is365Field.Equals(value) != true)) {
                    this.Is365Field = value;
                    this.RaisePropertyChanged("Is365");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool IsFromGroupPolicy {
            get {
                return this.IsFromGroupPolicyField;
            }
            set {
                if ((this.IsFromGroupPolicyField.Equals(value) != true)) {
                    this.IsFromGroupPolicyField = value;
                    this.RaisePropertyChanged("IsFromGroupPolicy");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<bool> IsFullServer {
            get {
                return this.IsFullServerField;
            }
            set {
                if ((this.IsFullServerField.Equals(value) != true)) {
                    this.IsFullServerField = value;
                    this.RaisePropertyChanged("IsFullServer");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<bool> IsLite {
            get {
                return this.IsLiteField;
            }
            set {
                if ((this.IsLiteField.Equals(value) != true)) {
                    this.IsLiteField = value;
                    this.RaisePropertyChanged("IsLite");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<bool> LastCallFailed {
            get {
                return this.LastCallFailedField;
            }
            set {
                if ((this.LastCallFailedField.Equals(value) != true)) {
                    this.LastCallFailedField = value;
                    this.RaisePropertyChanged("LastCallFailed");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LibrariesToIgnore {
            get {
                return this.LibrariesToIgnoreField;
            }
            set {
                if ((object.ReferenceEquals(this.LibrariesToIgnoreField, value) != true)) {
                    this.LibrariesToIgnoreField = value;
                    this.RaisePropertyChanged("LibrariesToIgnore");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string MattersServerRelativePath {
            get {
                return this.MattersServerRelativePathField;
            }
            set {
                if ((object.ReferenceEquals(this.MattersServerRelativePathField, value) != true)) {
                    this.MattersServerRelativePathField = value;
                    this.RaisePropertyChanged("MattersServerRelativePath");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public RallaVik.DMF.FirstRun.DMFRegistry.ServerType ServerType {
            get {
                return this.ServerTypeField;
            }
            set {
                if ((object.ReferenceEquals(this.ServerTypeField, value) != true)) {
                    this.ServerTypeField = value;
                    this.RaisePropertyChanged("ServerType");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool Subscriptions {
            get {
                return this.SubscriptionsField;
            }
            set {
                if ((this.SubscriptionsField.Equals(value) != true)) {
                    this.SubscriptionsField = value;
                    this.RaisePropertyChanged("Subscriptions");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SubscriptionsServerRelativePath {
            get {
                return this.SubscriptionsServerRelativePathField;
            }
            set {
                if ((object.ReferenceEquals(this.SubscriptionsServerRelativePathField, value) != true)) {
                    this.SubscriptionsServerRelativePathField = value;
                    this.RaisePropertyChanged("SubscriptionsServerRelativePath");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<bool> SupportsCompliance {
            get {
                return this.SupportsComplianceField;
            }
            set {
                if ((this.SupportsComplianceField.Equals(value) != true)) {
                    this.SupportsComplianceField = value;
                    this.RaisePropertyChanged("SupportsCompliance");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<bool> SupportsKeyFilters {
            get {
                return this.SupportsKeyFiltersField;
            }
            set {
                if ((this.SupportsKeyFiltersField.Equals(value) != true)) {
                    this.SupportsKeyFiltersField = value;
                    this.RaisePropertyChanged("SupportsKeyFilters");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<bool> SupportsMetaDataNavigation {
            get {
                return this.SupportsMetaDataNavigationField;
            }
            set {
                if ((this.SupportsMetaDataNavigationField.Equals(value) != true)) {
                    this.SupportsMetaDataNavigationField = value;
                    this.RaisePropertyChanged("SupportsMetaDataNavigation");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Title {
            get {
                return this.TitleField;
            }
            set {
                if ((object.ReferenceEquals(this.TitleField, value) != true)) {
                    this.TitleField = value;
                    this.RaisePropertyChanged("Title");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string UrlsToExcludeFromSearchSiteTree {
            get {
                return this.UrlsToExcludeFromSearchSiteTreeField;
            }
            set {
                if ((object.ReferenceEquals(this.UrlsToExcludeFromSearchSiteTreeField, value) != true)) {
                    this.UrlsToExcludeFromSearchSiteTreeField = value;
                    this.RaisePropertyChanged("UrlsToExcludeFromSearchSiteTree");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string WebAppName {
            get {
                return this.WebAppNameField;
            }
            set {
                if ((object.ReferenceEquals(this.WebAppNameField, value) != true)) {
                    this.WebAppNameField = value;
                    this.RaisePropertyChanged("WebAppName");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string authenticationMethod {
            get {
                return this.authenticationMethodField;
            }
            set {
                if ((object.ReferenceEquals(this.authenticationMethodField, value) != true)) {
                    this.authenticationMethodField = value;
                    this.RaisePropertyChanged("authenticationMethod");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool compression {
            get {
                return this.compressionField;
            }
            set {
                if ((this.compressionField.Equals(value) != true)) {
                    this.compressionField = value;
                    this.RaisePropertyChanged("compression");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool delete {
            get {
                return this.deleteField;
            }
            set {
                if ((this.deleteField.Equals(value) != true)) {
                    this.deleteField = value;
                    this.RaisePropertyChanged("delete");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool dirty {
            get {
                return this.dirtyField;
            }
            set {
                if ((this.dirtyField.Equals(value) != true)) {
                    this.dirtyField = value;
                    this.RaisePropertyChanged("dirty");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool formAuthentication {
            get {
                return this.formAuthenticationField;
            }
            set {
                if ((this.formAuthenticationField.Equals(value) != true)) {
                    this.formAuthenticationField = value;
                    this.RaisePropertyChanged("formAuthentication");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool gatewayFormsAuth {
            get {
                return this.gatewayFormsAuthField;
            }
            set {
                if ((this.gatewayFormsAuthField.Equals(value) != true)) {
                    this.gatewayFormsAuthField = value;
                    this.RaisePropertyChanged("gatewayFormsAuth");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool hideInTreeView {
            get {
                return this.hideInTreeViewField;
            }
            set {
                if ((this.hideInTreeViewField.Equals(value) != true)) {
                    this.hideInTreeViewField = value;
                    this.RaisePropertyChanged("hideInTreeView");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<bool> isFoundation2010 {
            get {
                return this.isFoundation2010Field;
            }
            set {
                if ((this.isFoundation2010Field.Equals(value) != true)) {
                    this.isFoundation2010Field = value;
                    this.RaisePropertyChanged("isFoundation2010");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool isMOSS {
            get {
                return this.isMOSSField;
            }
            set {
                if ((this.isMOSSField.Equals(value) != true)) {
                    this.isMOSSField = value;
                    this.RaisePropertyChanged("isMOSS");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool isNew {
            get {
                return this.isNewField;
            }
            set {
                if ((this.isNewField.Equals(value) != true)) {
                    this.isNewField = value;
                    this.RaisePropertyChanged("isNew");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<bool> isServer2010 {
            get {
                return this.isServer2010Field;
            }
            set {
                if ((this.isServer2010Field.Equals(value) != true)) {
                    this.isServer2010Field = value;
                    this.RaisePropertyChanged("isServer2010");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool matters {
            get {
                return this.mattersField;
            }
            set {
                if ((this.mattersField.Equals(value) != true)) {
                    this.mattersField = value;
                    this.RaisePropertyChanged("matters");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string mattersProvider {
            get {
                return this.mattersProviderField;
            }
            set {
                if ((object.ReferenceEquals(this.mattersProviderField, value) != true)) {
                    this.mattersProviderField = value;
                    this.RaisePropertyChanged("mattersProvider");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string originalName {
            get {
                return this.originalNameField;
            }
            set {
                if ((object.ReferenceEquals(this.originalNameField, value) != true)) {
                    this.originalNameField = value;
                    this.RaisePropertyChanged("originalName");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Uri path {
            get {
                return this.pathField;
            }
            set {
                if ((object.ReferenceEquals(this.pathField, value) != true)) {
                    this.pathField = value;
                    this.RaisePropertyChanged("path");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool search {
            get {
                return this.searchField;
            }
            set {
                if ((this.searchField.Equals(value) != true)) {
                    this.searchField = value;
                    this.RaisePropertyChanged("search");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public int timeout {
            get {
                return this.timeoutField;
            }
            set {
                if ((this.timeoutField.Equals(value) != true)) {
                    this.timeoutField = value;
                    this.RaisePropertyChanged("timeout");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string webServicePath {
            get {
                return this.webServicePathField;
            }
            set {
                if ((object.ReferenceEquals(this.webServicePathField, value) != true)) {
                    this.webServicePathField = value;
                    this.RaisePropertyChanged("webServicePath");
                }
            }
        }

        public event global::System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            global::System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new global::System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="ServerType", Namespace="http://schemas.datacontract.org/2004/07/RallaVik.DMF.ServiceTypes")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public partial class ServerType : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private int IdField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool Is365Field;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool IsFoundation2010Field;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool IsLiteField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool IsMossField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool IsServer2010Field;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string TitleField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string defaultServicePathField;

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
        public int Id {
            get {
                return this.IdField;
            }
            set {
                if ((this.IdField.Equals(value) != true)) {
                    this.IdField = value;
                    this.RaisePropertyChanged("Id");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool Is365 {
            get {
                return this.Is365Field;
            }
            set {
                if ((this.Is365Field.Equals(value) != true)) {
                    this.Is365Field = value;
                    this.RaisePropertyChanged("Is365");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool IsFoundation2010 {
            get {
                return this.IsFoundation2010Field;
            }
            set {
                if ((this.IsFoundation2010Field.Equals(value) != true)) {
                    this.IsFoundation2010Field = value;
                    this.RaisePropertyChanged("IsFoundation2010");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool IsLite {
            get {
                return this.IsLiteField;
            }
            set {
                if ((this.IsLiteField.Equals(value) != true)) {
                    this.IsLiteField = value;
                    this.RaisePropertyChanged("IsLite");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool IsMoss {
            get {
                return this.IsMossField;
            }
            set {
                if ((this.IsMossField.Equals(value) != true)) {
                    this.IsMossField = value;
                    this.RaisePropertyChanged("IsMoss");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool IsServer2010 {
            get {
                return this.IsServer2010Field;
            }
            set {
                if ((this.IsServer2010Field.Equals(value) != true)) {
                    this.IsServer2010Field = value;
                    this.RaisePropertyChanged("IsServer2010");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Title {
            get {
                return this.TitleField;
            }
            set {
                if ((object.ReferenceEquals(this.TitleField, value) != true)) {
                    this.TitleField = value;
                    this.RaisePropertyChanged("Title");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string defaultServicePath {
            get {
                return this.defaultServicePathField;
            }
            set {
                if ((object.ReferenceEquals(this.defaultServicePathField, value) != true)) {
                    this.defaultServicePathField = value;
                    this.RaisePropertyChanged("defaultServicePath");
                }
            }
        }

        public event global::System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            global::System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new global::System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
