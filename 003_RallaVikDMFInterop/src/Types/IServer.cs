/*
 * Read-only settings of one configured server: feature switches, authentication and exclusion
 * strings, capability answers, tree and search configuration, and its address and web service
 * path.
 */
using System;
using System.Xml.Linq;

namespace RallaVik.DMF.Interop.Types
{
    public interface IServer
    {
        bool AllowAuditAccessAllUsers { get; }
        string AuthenticationMethod { get; }
        bool Compression { get; }
        bool Delete { get; }
        bool Dirty { get; }
        bool EnableTracking { get; }
        string ExcludedServerMessage { get; }
        string ExcludedServers { get; }
        string ExcludedSiteCollections { get; }
        bool FormAuthentication { get; }
        bool GatewayFormsAuth { get; }
        bool HideInTreeView { get; }
        /// <summary>
        /// Each Nullable&lt;bool&gt; capability has three states, and null stays distinct from
        /// false, so read these with == true or GetValueOrDefault rather than with a cast.
        /// </summary>
        Nullable<bool> IsFoundation2010 { get; }
        bool IsFromGroupPolicy { get; }
        Nullable<bool> IsFullServer { get; }
        Nullable<bool> IsLite { get; }
        bool IsMOSS { get; }
        bool IsNew { get; }
        Nullable<bool> IsServer2010 { get; }
        string LibrariesToIgnore { get; }
        /// <summary>
        /// These carry Obsolete with error set to true, so any read of the three Matters members
        /// through this interface fails to compile.
        /// </summary>
        [Obsolete("Matters Tab no longer supported", true)]
        bool Matters { get; }
        [Obsolete("Matters Tab no longer supported", true)]
        string MattersProvider { get; }
        [Obsolete("Matters Tab no longer supported", true)]
        string MattersServerRelativePath { get; }
        Uri Path { get; }
        bool Search { get; }
        XDocument SearchSiteTreeConfig { get; }
        /// <summary>
        /// ServerType gives the fixed traits of the server's kind, alongside the server's own
        /// nullable capability answers above.
        /// </summary>
        IServerType ServerType { get; }
        bool Subscriptions { get; }
        Nullable<bool> SupportsCompliance { get; }
        Nullable<bool> SupportsKeyFilters { get; }
        Nullable<bool> SupportsMetadataNavigation { get; }
        int Timeout { get; }
        string Title { get; }
        string UrlsToExcludeFromSearchSiteTree { get; }
        string WebAppName { get; }
        string WebServicePath { get; }
        bool EnablePrivateGroups { get; }
        string BrowseResultSource { get; }
    }
}
