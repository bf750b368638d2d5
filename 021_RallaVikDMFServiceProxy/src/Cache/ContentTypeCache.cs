/*
 * Caches content type objects for a list, keyed by content type ID, with a five-minute sliding
 * expiration. The bulk load fetches the list's content type XML from the service and the site from
 * SiteCache.Default at the same time, builds a dictionary from both and stores each entry. Any
 * failure in that load is swallowed, so later lookups just miss. The single-item path hands
 * AddOrGetExisting a delegate that queries the lists service for one content type and pairs it
 * with the same cached site.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Caching;
using RallaVik.DMF.Cache;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.Types;
using System.Threading.Tasks;

namespace RallaVik.DMF.ServiceProxy.Cache
{
    public class ContentTypeCache : CacheBase
    {


        /// <summary>
        /// An entry is kept as long as it is read again within five minutes of its last access; an
        /// entry left untouched for five minutes expires.
        /// </summary>
        protected override CacheItemPolicy GetDefaultCacheItemPolicy()
        {
            return new CacheItemPolicy() { SlidingExpiration = System.TimeSpan.FromMinutes(5) };
        }

        public async Task LoadAndAddContentTypesAsync(string servicePath, ImvSpList list, Server server)
        {
            try
            {
                DMFServiceClient svc = new DMFServiceClient(servicePath, server);

                List<Task> tasks = new List<Task>();

                // Both tasks are created cold and started together below, so the service call and
                // the site lookup run on the thread pool in parallel; only the OuterXml string of
                // the returned node is kept.
                var contentTypesTask = new Task<string>(() => svc.GetContentTypesByUrl(list.ParentWebURL, list.ListUrl, list.Id.ToString(), null).OuterXml);
                tasks.Add(contentTypesTask);

                var siteTask = new Task<miveRenSite>(() => SiteCache.Default.GetSite(new System.Uri(list.ParentWebURL), server));
                tasks.Add(siteTask);

                contentTypesTask.Start();
                siteTask.Start();
                
                // Once WhenAll completes, the Result reads below return at once instead of
                // blocking.
                await Task.WhenAll(tasks).ConfigureAwait(false);

                var contentTypesContent = contentTypesTask.Result;
                var site = siteTask.Result;

                var contentTypes = miveRenContentType.CreateDictionaryOfContentTypes(contentTypesContent, list, site);

                // Set is called per key, so an ID already in the cache is replaced with the
                // freshly loaded object.
                foreach (var ct in contentTypes)
                {
                    Set(ct.Key, ct.Value);
                }
             
            }
            catch
            {
                // no-op
                return;
            }
        }

        /// <summary>
        /// Reloads from the service on every call before reading the cache. IDs not found
        /// afterwards, including every ID when the load failed, are skipped, so the result follows
        /// the order of contentTypeIDs but may be shorter.
        /// </summary>
        public async Task<List<miveRenContentType>> GetContentTypesAsync(ImvSpList list, List<string> contentTypeIDs, string servicePath, int timeout, Server server)
        {
            //Add/update the cache from the service
            await LoadAndAddContentTypesAsync(servicePath, list, server);

            //Get the content type objects from the cache
            List<miveRenContentType> cts = new List<miveRenContentType>();
            foreach (string contentTypeId in contentTypeIDs)
            {
                var ct = Get<miveRenContentType>(contentTypeId);
                if (ct != null)
                {
                    cts.Add(ct);
                }
            }

            return cts;
        }

        public miveRenContentType GetContentType(ImvSpList list, string contentTypeID, string servicePath, int timeout, Server server)
        {
            // The service lookup is wrapped in a delegate, so it runs inside AddOrGetExisting
            // rather than before the call.
            return AddOrGetExisting<miveRenContentType>(contentTypeID, () => GetContentTypeFromService(list, contentTypeID, servicePath, timeout, server));
        }

        /// <summary>
        /// Looks the content type up by list title and ID under the list's parent web, then builds
        /// the object with the site resolved from that same web URL.
        /// </summary>
        private static miveRenContentType GetContentTypeFromService(ImvSpList list, string contentTypeID, string servicePath, int timeout, Server server)
        {
            var serviceClient = new ListsServiceClient(servicePath, server) { Timeout = timeout };

            var rootWebUrl = list.ParentWebURL;

            var ctNode = serviceClient.GetListContentType(list.Title, contentTypeID, list.ParentWebURL);

            var site = SiteCache.Default.GetSite(new System.Uri(rootWebUrl), server);

            return new miveRenContentType(ctNode, list, site);
        }
    }
}
