using RallaVik.DMF.Extensibility;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using System.Xml;
using System.Xml.Linq;

namespace RallaVik.DMF.ServiceTypes
{
    /// <summary>
    /// A SharePoint server as the local service keeps it (registry) and hands it to its clients.
    /// The data member names are the wire names of the clients' service references, so renaming a
    /// member breaks them.
    /// </summary>
    [DataContract]
    public class Server : IServer
    {
        static readonly char[] s_separators = { '|', ';', ',' };

        bool _allowAuditAccessAllUsers, _assignPredictiveEmailFilingTags, _enablePrivateGroups, _enableTracking, _isFromGroupPolicy,
            _subscriptions, _compression, _delete, _dirty, _formAuthentication, _gatewayFormsAuth, _hideInTreeView, _isMOSS, _isNew,
            _matters, _search;
        bool? _is365, _isFullServer, _isLite, _lastCallFailed, _supportsCompliance, _supportsKeyFilters, _supportsMetadataNavigation,
            _isFoundation2010, _isServer2010;
        string _browseResultSource, _excludedServerMessage, _excludedServers, _excludedSiteCollections, _librariesToIgnore,
            _mattersServerRelativePath, _subscriptionsServerRelativePath, _title, _urlsToExcludeFromSearchSiteTree, _webAppName,
            _authenticationMethod, _mattersProvider, _originalName, _webServicePath, _siteGroupsToIgnoreText, _listsBaseTemplatesText,
            _customResultSourceRelativeSitePath;
        Guid _farmId;
        ServerType _serverType;
        Uri _path;
        int _timeout;
        SiteGrouping _siteGroupingOptions;

        [DataMember] public bool AllowAuditAccessAllUsers { get => _allowAuditAccessAllUsers; set => Set(ref _allowAuditAccessAllUsers, value); }
        [DataMember] public bool AssignPredictiveEmailFilingTags { get => _assignPredictiveEmailFilingTags; set => Set(ref _assignPredictiveEmailFilingTags, value); }
        [DataMember] public string BrowseResultSource { get => _browseResultSource; set => Set(ref _browseResultSource, value); }
        [DataMember] public bool EnablePrivateGroups { get => _enablePrivateGroups; set => Set(ref _enablePrivateGroups, value); }
        [DataMember] public bool EnableTracking { get => _enableTracking; set => Set(ref _enableTracking, value); }
        [DataMember] public string ExcludedServerMessage { get => _excludedServerMessage; set => Set(ref _excludedServerMessage, value); }
        [DataMember] public string ExcludedServers { get => _excludedServers; set => Set(ref _excludedServers, value); }
        [DataMember] public string ExcludedSiteCollections { get => _excludedSiteCollections; set => Set(ref _excludedSiteCollections, value); }
        [DataMember] public Guid FarmId { get => _farmId; set => Set(ref _farmId, value); }
        [DataMember] public bool? Is365 { get => _is365; set => Set(ref _is365, value); }
        [DataMember] public bool IsFromGroupPolicy { get => _isFromGroupPolicy; set => Set(ref _isFromGroupPolicy, value); }
        [DataMember] public bool? IsFullServer { get => _isFullServer; set => Set(ref _isFullServer, value); }
        [DataMember] public bool? IsLite { get => _isLite; set => Set(ref _isLite, value); }
        [DataMember] public bool? LastCallFailed { get => _lastCallFailed; set => Set(ref _lastCallFailed, value); }
        [DataMember] public string LibrariesToIgnore { get => _librariesToIgnore; set => Set(ref _librariesToIgnore, value); }
        [DataMember] public string MattersServerRelativePath { get => _mattersServerRelativePath; set => Set(ref _mattersServerRelativePath, value); }
        [DataMember] public ServerType ServerType { get => _serverType; set => Set(ref _serverType, value); }
        [DataMember] public bool Subscriptions { get => _subscriptions; set => Set(ref _subscriptions, value); }
        [DataMember] public string SubscriptionsServerRelativePath { get => _subscriptionsServerRelativePath; set => Set(ref _subscriptionsServerRelativePath, value); }
        [DataMember] public bool? SupportsCompliance { get => _supportsCompliance; set => Set(ref _supportsCompliance, value); }
        [DataMember] public bool? SupportsKeyFilters { get => _supportsKeyFilters; set => Set(ref _supportsKeyFilters, value); }
        [DataMember(Name = "SupportsMetaDataNavigation")] public bool? SupportsMetadataNavigation { get => _supportsMetadataNavigation; set => Set(ref _supportsMetadataNavigation, value); }
        [DataMember] public string Title { get => _title; set => Set(ref _title, value); }
        [DataMember] public string UrlsToExcludeFromSearchSiteTree { get => _urlsToExcludeFromSearchSiteTree; set => Set(ref _urlsToExcludeFromSearchSiteTree, value); }
        [DataMember] public string WebAppName { get => _webAppName; set => Set(ref _webAppName, value); }
        [DataMember] public string authenticationMethod { get => _authenticationMethod; set => Set(ref _authenticationMethod, value); }
        [DataMember] public bool compression { get => _compression; set => Set(ref _compression, value); }
        [DataMember] public bool delete { get => _delete; set => Set(ref _delete, value); }
        [DataMember] public bool dirty { get => _dirty; set => Set(ref _dirty, value); }
        [DataMember] public bool formAuthentication { get => _formAuthentication; set => Set(ref _formAuthentication, value); }
        [DataMember] public bool gatewayFormsAuth { get => _gatewayFormsAuth; set => Set(ref _gatewayFormsAuth, value); }
        [DataMember] public bool hideInTreeView { get => _hideInTreeView; set => Set(ref _hideInTreeView, value); }
        [DataMember] public bool? isFoundation2010 { get => _isFoundation2010; set => Set(ref _isFoundation2010, value); }
        [DataMember] public bool isMOSS { get => _isMOSS; set => Set(ref _isMOSS, value); }
        [DataMember] public bool isNew { get => _isNew; set => Set(ref _isNew, value); }
        [DataMember] public bool? isServer2010 { get => _isServer2010; set => Set(ref _isServer2010, value); }
        [DataMember] public bool matters { get => _matters; set => Set(ref _matters, value); }
        [DataMember] public string mattersProvider { get => _mattersProvider; set => Set(ref _mattersProvider, value); }
        [DataMember] public string originalName { get => _originalName; set => Set(ref _originalName, value); }
        [DataMember] public Uri path { get => _path; set => Set(ref _path, value); }
        /// <summary>The server's address as text (path).</summary>
        public string URL => path?.OriginalString;
        [DataMember] public bool search { get => _search; set => Set(ref _search, value); }
        [DataMember] public int timeout { get => _timeout; set => Set(ref _timeout, value); }
        [DataMember] public string webServicePath { get => _webServicePath; set => Set(ref _webServicePath, value); }

        // Members the local service's registry (ServersRegistry) reads and writes; older clients
        // ignore them on the wire.
        [DataMember] public SiteGrouping SiteGroupingOptions { get => _siteGroupingOptions; set => Set(ref _siteGroupingOptions, value); }
        [DataMember] public string SiteGroupsToIgnoreText { get => _siteGroupsToIgnoreText; set => Set(ref _siteGroupsToIgnoreText, value); }
        [DataMember] public string ListsBaseTemplatesText { get => _listsBaseTemplatesText; set => Set(ref _listsBaseTemplatesText, value); }
        [DataMember] public string CustomResultSourceRelativeSitePath { get => _customResultSourceRelativeSitePath; set => Set(ref _customResultSourceRelativeSitePath, value); }

        /// <summary>
        /// The search site tree definition; not sent with the server, it travels through
        /// Get/SetSearchSiteTreeConfig.
        /// </summary>
        public XDocument SearchSiteTreeConfig { get; set; }

        /// <summary>
        /// SiteGroupsToIgnoreText split at '|', ';' or ','; setting it writes the text back joined with '|'.
        /// </summary>
        public IList<string> SiteGroupsToIgnore
        {
            get => Split(SiteGroupsToIgnoreText);
            set => SiteGroupsToIgnoreText = value == null ? null : string.Join("|", value);
        }

        /// <summary>
        /// The list base templates shown for this server; without a setting, document libraries (101).
        /// </summary>
        public IList<string> ListsBaseTemplates => string.IsNullOrWhiteSpace(ListsBaseTemplatesText) ? new List<string> { "101" } : Split(ListsBaseTemplatesText);

        public bool IsLiteServer => IsLite.GetValueOrDefault();

        Uri IServer.Path => path;
        int IServer.Timeout => timeout;
        bool IServer.HideInTreeView => hideInTreeView;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// A new, unsaved server of the default type with the registry's defaults.
        /// </summary>
        public static Server GetNewServer()
        {
            var type = ServerType.DefaultType();
            return new Server
            {
                isNew = true,
                dirty = true,
                timeout = 15000,
                ServerType = type,
                webServicePath = type.defaultServicePath,
                isMOSS = type.IsMoss,
                isServer2010 = type.IsServer2010,
                isFoundation2010 = type.IsFoundation2010,
                IsLite = type.IsLite,
                Is365 = type.Is365,
                SiteGroupingOptions = (SiteGrouping)3
            };
        }

        /// <summary>
        /// Servers match when their paths are the same, ignoring case and a trailing '/'.
        /// </summary>
        public bool Matches(Server other)
        {
            return path != null && other?.path != null &&
                   string.Equals(path.OriginalString.TrimEnd('/'), other.path.OriginalString.TrimEnd('/'), StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Takes the capabilities from the server's configuration (GetServerConfig): elements named
        /// SupportsCompliance, SupportsKeyFilters, SupportsMetaDataNavigation ("1" or "true"),
        /// ExcludedSiteCollections and UrlsToExcludeFromSearchSiteTree, and the search site tree
        /// definition held as text in CustomSearchSiteTreeDefinition. Without overwrite only the
        /// values still unknown are filled in.
        /// </summary>
        public void EnsureServerCapabilities(XmlNode config, bool overwrite)
        {
            if (config == null) return;

            var xml = XElement.Parse(config.OuterXml);
            string Text(string name) => xml.DescendantsAndSelf().FirstOrDefault(e => e.Name.LocalName == name)?.Value;
            bool? Flag(string name) => Text(name) is string v ? v == "1" || v.Equals("true", StringComparison.OrdinalIgnoreCase) : (bool?)null;

            if (overwrite || SupportsCompliance == null) SupportsCompliance = Flag("SupportsCompliance") ?? SupportsCompliance;
            if (overwrite || SupportsKeyFilters == null) SupportsKeyFilters = Flag("SupportsKeyFilters") ?? SupportsKeyFilters;
            if (overwrite || SupportsMetadataNavigation == null) SupportsMetadataNavigation = Flag("SupportsMetaDataNavigation") ?? SupportsMetadataNavigation;
            if (overwrite || ExcludedSiteCollections == null) ExcludedSiteCollections = Text("ExcludedSiteCollections") ?? ExcludedSiteCollections;
            if (overwrite || UrlsToExcludeFromSearchSiteTree == null) UrlsToExcludeFromSearchSiteTree = Text("UrlsToExcludeFromSearchSiteTree") ?? UrlsToExcludeFromSearchSiteTree;

            var definition = Text("CustomSearchSiteTreeDefinition");
            if ((overwrite || SearchSiteTreeConfig == null) && !string.IsNullOrWhiteSpace(definition))
                SearchSiteTreeConfig = XDocument.Parse(definition);
        }

        static IList<string> Split(string text)
        {
            return (text ?? string.Empty).Split(s_separators, StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()).Where(s => s.Length > 0).ToList();
        }

        void Set<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
        {
            if (EqualityComparer<T>.Default.Equals(field, value)) return;
            field = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
