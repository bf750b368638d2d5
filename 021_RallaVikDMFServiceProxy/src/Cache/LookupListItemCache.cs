/*
 * Caches lookup-list query results in a single shared instance, keyed by list id, web id and the
 * exact XML of the query, view fields and query options. On a miss it calls the lists service with
 * a row limit of 5000. A not-found error reply or any exception produces null, which GetListItems
 * turns into an exception after removing the key.
 */
using System;
using System.Runtime.Caching;
using System.Xml;

using RallaVik.SharePoint.Types;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Cache;

namespace RallaVik.DMF.ServiceProxy.Cache
{
	public class LookupListItemCache : CacheBase
	{
        #region Construction

		public static LookupListItemCache Default
		{
			get;
		} = new LookupListItemCache();

		private LookupListItemCache()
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

        public miveRenListItems GetListItems(string listUrl, string lookUpListId, XmlNode listQuery, XmlNode listViewFields, XmlNode listQueryOptions,string lookupWebId, Server server)
        {
            // Both ids are parsed as GUIDs, so a malformed lookUpListId or lookupWebId throws
            // FormatException before the cache is touched. The three XML nodes must be non-null.
            string cacheKey = GetCacheKey( new Guid(lookUpListId), listQuery.OuterXml, listViewFields.OuterXml, listQueryOptions.OuterXml, new Guid(lookupWebId));
			miveRenListItems items =
                this.AddOrGetExisting<miveRenListItems>(
                    cacheKey,
                    () => GetListItemsFromService(listUrl, lookUpListId, listQuery, listViewFields, listQueryOptions, lookupWebId, server),
                    null
                );

            if (items == null)
            {
                Remove(cacheKey);

                // A plain Exception is thrown here, not the CacheException used by the other
                // caches.
                throw new Exception( "Failed to get lookup items for " + listUrl);
            }

            return items;
        }

        static private string GetCacheKey(Guid listId, string query, string viewFields, string queryOptions, Guid webId)
        {
            // The XML text is compared as written, so queries that differ only in whitespace or
            // attribute order get separate entries.
            return listId.ToString() + "|" + query + "|" + viewFields + "|" + queryOptions + "|" + webId.ToString();
        }

        /// <summary>
        /// Retrieves list items from a Service
        /// </summary>
        static private miveRenListItems GetListItemsFromService(string listUrl, string lookUpListId, XmlNode listQuery, XmlNode listViewFields,
                                    XmlNode listQueryOptions, string lookupWebId, Server server)
        {
            ListsServiceClient client = new ListsServiceClient(listUrl, server);
            XmlNode listItemColNode;
        
            try
            {
                listItemColNode = client.GetListItems(lookUpListId, string.Empty, listQuery, listViewFields, "5000", listQueryOptions, lookupWebId);
               
                // A reply counts as failure only when it starts with an error element and also
                // contains "not found". Other error replies are still wrapped and returned.
                if (listItemColNode.OuterXml.StartsWith("<error") && listItemColNode.OuterXml.Contains("not found"))
                {
                    return null;
                }
            }
            catch
            {
                // No caching if service cannot be reached
                return null;
            }

            return new miveRenListItems(listItemColNode);
        }
	}
}
