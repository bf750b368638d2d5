/*
 * Caches folder metadata per list, keyed by list id and URL, and loads it on a miss from the DMF
 * service at the list's URL. The server used is the prompter's destination server if set,
 * otherwise its source server.
 */
using System;
using System.Runtime.Caching;

using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.SharePoint.WebServices.DMF.DMF;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Cache;

namespace RallaVik.DMF.ServiceProxy.Cache
{
	public class FolderMetadataInfoCache : CacheBase
	{
        #region Construction

        public FolderMetadataInfoCache()
        {
        }
        
        #endregion

        /// <summary>
        /// No policy is set against the cached item in AddOrGetExisting method
        /// </summary>
        protected override CacheItemPolicy GetDefaultCacheItemPolicy()
        {
            return new CacheItemPolicy() { SlidingExpiration = TimeSpan.FromMinutes(5) };
        }

        public FolderMetadataInfo GetFolderMetadataInfo(IMetadataPrompter mdPrompter)
        {
            string cacheKey = GetCacheKey(mdPrompter);

			return this.AddOrGetExisting<FolderMetadataInfo>(
                cacheKey,
                () => GetFolderMetadataInfoFromService(mdPrompter),
                null
            );
        }

        static private string GetCacheKey(IMetadataPrompter mdPrompter)
        {
            return mdPrompter.List.Id + "|" + mdPrompter.List.ListUrl;
        }

        /// <summary>
        /// Retrieves FolderMetadataInfo from a Service
        /// </summary>
        static private FolderMetadataInfo GetFolderMetadataInfoFromService(IMetadataPrompter mdPrompter)
        {
            // The as Server cast yields null when the chosen IServer is not a Server instance, and
            // that null is passed to the client unchanged.
            DMFServiceClient client = new DMFServiceClient(mdPrompter.List.ListUrl, (mdPrompter.DestinationServer ?? mdPrompter.SourceServer) as Server);
			// Unlike the sibling caches, no try block surrounds this call, and
			// GetFolderMetadataInfo does not test the result for null.
			return client.GetFolderDetails(mdPrompter.List.ParentWebURL, mdPrompter.List.ListUrl, mdPrompter.List.Id, true);
        }
	}
}
