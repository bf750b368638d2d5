/*
 * Read-only, COM-visible view over a ServiceTypes.Server configuration entry, exposed through
 * IServer. Each getter reads the wrapped server on every access, so changes to that object show up
 * at once. Several getters read its lower-case fields under Pascal-case names. Nullable flags pass
 * through unchanged, so a null reaches the caller as null. ServerType is wrapped in an interop
 * proxy like the server itself, while the three Matters members return constants.
 */
using RallaVik.DMF.ServiceTypes;
using System;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace RallaVik.DMF.Interop.Types
{
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(IServer))]
    public class Server : ProxyObject, IServer
    {
        /// <summary>
        /// A Server made with new wraps a fresh, default ServiceTypes.Server; DMFUtility instead
        /// obtains its Server objects through WrapObject around entries of the server collection.
        /// </summary>
        public Server() : base( new ServiceTypes.Server())
        { }

        /// <summary>
        /// Internal, so code in this assembly can reach the underlying server directly; each use
        /// calls Unwrap again.
        /// </summary>
        internal ServiceTypes.Server Object => Unwrap<ServiceTypes.Server>();

        #region IServer Members

        public bool AllowAuditAccessAllUsers 
        {
            get => Object.AllowAuditAccessAllUsers;  
        }
        public string AuthenticationMethod 
        {
            get => Object.authenticationMethod;  
        }
        public bool Compression 
        {
            get => Object.compression;  
        }
        public bool Delete 
        {
            get => Object.delete;  
        }
        public bool Dirty 
        {
            get => Object.dirty;  
        }
        public bool EnableTracking 
        {
            get => Object.EnableTracking;  
        }
        public string ExcludedServerMessage 
        {
            get => Object.ExcludedServerMessage;  
        }
        public string ExcludedServers 
        {
            get => Object.ExcludedServers;  
        }
        public string ExcludedSiteCollections 
        {
            get => Object.ExcludedSiteCollections;  
        }
        public bool FormAuthentication 
        {
            get => Object.formAuthentication;  
        }
        public bool GatewayFormsAuth 
        {
            get => Object.gatewayFormsAuth;   
        }
        public bool HideInTreeView 
        {
            get => Object.hideInTreeView;  
        }
        public bool? IsFoundation2010
        {
            get => Object.isFoundation2010;  
        }
        public bool IsFromGroupPolicy 
        {
            get => Object.IsFromGroupPolicy;  
        }
        public bool? IsFullServer
        {
            get => Object.IsFullServer;  
        }
        public bool? IsLite
        {
            get => Object.IsLite;  
        }
        public bool IsMOSS 
        {
            get => Object.isMOSS;  
        }
        public bool IsNew 
        {
            get => Object.isNew;  
        }
        public bool? IsServer2010
        {
            get => Object.isServer2010;  
        }
        public string LibrariesToIgnore 
        {
            get => Object.LibrariesToIgnore;  
        }
        /// <summary>
        /// These three members touch nothing on the wrapped server and return false or an empty
        /// string. The attribute's error flag turns any reference from compiled C# into a build
        /// error, while callers that bind at run time still get these constants.
        /// </summary>
        [Obsolete("Matters Tab no longer supported", true)]
        public bool Matters 
        {
            get => false;
        }
        [Obsolete("Matters Tab no longer supported", true)]
        public string MattersProvider
        {
            get => string.Empty;
        }
        [Obsolete("Matters Tab no longer supported", true)]
        public string MattersServerRelativePath 
        {
            get => string.Empty;
        }
        public Uri Path 
        {
            get => Object.path;  
        }
        public bool Search 
        {
            get => Object.search;  
        }
        public XDocument SearchSiteTreeConfig 
        {
            get => Object.SearchSiteTreeConfig;  
        }
        public IServerType ServerType
        {
            get
            {
                // Wrapped like the server itself: ServiceTypes.ServerType does not implement IServerType.
                return WrapObject<ServerType>(Object.ServerType);
            }
        }
        public bool Subscriptions 
        {
            get => Object.Subscriptions;  
        }
        public bool? SupportsCompliance
        {
            get => Object.SupportsCompliance;  
        }
        public bool? SupportsKeyFilters
        {
            get => Object.SupportsKeyFilters;  
        }
        public bool? SupportsMetadataNavigation
        {
            get => Object.SupportsMetadataNavigation;  
        }
        /// <summary>
        /// Passed through as the raw int from the wrapped server's timeout field; no unit
        /// conversion happens here.
        /// </summary>
        public int Timeout
        {
            get => Object.timeout;  
        }
        public string Title 
        {
            get => Object.Title;  
        }
        public string UrlsToExcludeFromSearchSiteTree 
        {
            get => Object.UrlsToExcludeFromSearchSiteTree;  
        }
        public string WebAppName 
        {
            get => Object.WebAppName;  
        }
        public string WebServicePath 
        {
            get => Object.webServicePath;  
        }
        public bool EnablePrivateGroups 
        {
            get => Object.EnablePrivateGroups;  
        }
        public string BrowseResultSource 
        {
            get => Object.BrowseResultSource;  
        }
        #endregion
    }
}
