/*
 * Synchronous counterpart of AsyncLazyCache: the first caller for a key stores a Lazy around its
 * factory in MemoryCache.Default, and concurrent or later callers read that same Lazy.
 */
using System;
using System.Runtime.Caching;

namespace RallaVik.SharePoint.WebServices.Core
{
    public class LazyCache<T> : CacheBase
    {
        public LazyCache(double cacheItemAbsoluteExpirationSeconds) : base(cacheItemAbsoluteExpirationSeconds) { }
        public LazyCache(TimeSpan cacheItemSlidingExpiration) : base(cacheItemSlidingExpiration) { }

        public T AddOrGetExisting(string key, Func<T> valueFactory)
        {
            var prefixedKey = _cacheKeyPrefix + key;
            var tempValue = new Lazy<T>(valueFactory);
            // initialize object only if object doesn't exist in cache
            Lazy<T> existingValue = MemoryCache.Default.AddOrGetExisting(prefixedKey, tempValue, CreateCacheItemPolicy()) as Lazy<T>;
            try
            {
                // Lazy's default thread-safe mode runs the factory once and caches any exception
                // it throws, so the removal below is what lets a later call retry.
                return (existingValue ?? tempValue).Value;
            }
            catch
            {
                // evict exceptions from the cache on any exception
                MemoryCache.Default.Remove(prefixedKey);
                throw;
            }
        }
    }
}
