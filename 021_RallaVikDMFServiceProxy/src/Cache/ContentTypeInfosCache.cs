using System;
using System.Runtime.Caching;

using RallaVik.SharePoint.Types;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Cache;

namespace RallaVik.DMF.ServiceProxy.Cache
{
	/// <summary>
	/// Caches the content type infos of a list, retrieved from the SharePoint lists service.
	/// </summary>
	public class ContentTypeInfosCache : CacheBase
	{
        #region Construction

        public ContentTypeInfosCache()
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

        /// <summary>
        /// Returns the cached content types for the list, keyed by list id alone, so the same list
        /// id reached through another service path or web shares one entry.
        /// </summary>
        public miveRenContentTypeInfoCollection GetContentTypes(Guid listId, string servicePath, Server server, string webUrl)
        {
            miveRenContentTypeInfoCollection contentTypes =
                this.AddOrGetExisting<miveRenContentTypeInfoCollection>(
                    listId.ToString(),
                    () => GetContentTypesFromService(listId, servicePath, server, webUrl),
                    null);

            // A failed fetch yields null; the entry is removed so the next call retries the
            // service instead of reusing the failure, and the caller gets a CacheException.
            if (contentTypes == null) 
            {
                Remove(listId.ToString());

                throw new CacheException( string.Format( "Failed to get content types for {0} at {1}", listId, servicePath));
            }
            return contentTypes;
        }

        /// <summary>
        /// Retrieves content types from a Service
        /// </summary>
        static private miveRenContentTypeInfoCollection GetContentTypesFromService(Guid listId, string servicePath, Server server, string webUrl)
        {
            try
            {
                // Any failure here, including building the client, becomes null, which
                // GetContentTypes turns into a retry on the next call.
                ListsServiceClient client = new ListsServiceClient(servicePath, server);
                return new miveRenContentTypeInfoCollection(client.GetListContentTypes(listId.ToString(), "" , webUrl));
            }
            catch
            {
                // No caching if service cannot be reached
                return null;
            }
        }
	}
}
