/*
 * Remembers, per server URI, whether a favorite subscription list exists. Its sliding expiration
 * is three hours, not the five minutes the other caches use.
 */
using System;
using System.Runtime.Caching;
using RallaVik.DMF.Cache;

namespace RallaVik.DMF.ServiceProxy.Cache
{
	public class OneDriveFavoritesCache : CacheBase
	{
		protected override CacheItemPolicy GetDefaultCacheItemPolicy()
		{
			return new CacheItemPolicy { SlidingExpiration = TimeSpan.FromHours(3) };
		}

		public bool HasFavoriteSubscriptionList(string serverAbsoluteUri)
		{
			return Get<bool>(serverAbsoluteUri);
		}

		public void SetHasFavoriteSubscriptionList(string serverAbsoluteUri, bool hasFavoriteSubscriptionList)
		{
			Set(serverAbsoluteUri, hasFavoriteSubscriptionList, null);
		}
	}
}
