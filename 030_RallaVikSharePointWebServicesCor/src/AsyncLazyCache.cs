/*
 * Memoizes asynchronous values per instance in MemoryCache.Default: the first caller for a key
 * stores an AsyncLazy around its factory, and callers arriving before that entry expires await the
 * same instance, so the factory runs once per live entry. Keys carry CacheBase's per-instance
 * prefix, and CacheBase supplies the expiration policy.
 */
using Microsoft.VisualStudio.Threading;
using System;
using System.Runtime.Caching;
using System.Threading.Tasks;

namespace RallaVik.SharePoint.WebServices.Core
{
    public class AsyncLazyCache<T> : CacheBase
    {
        private readonly JoinableTaskFactory _joinableTaskFactory;

        public AsyncLazyCache(double cacheItemAbsoluteExpirationSeconds, JoinableTaskFactory joinableTaskFactory)
            : base(cacheItemAbsoluteExpirationSeconds)
        {
            _joinableTaskFactory = joinableTaskFactory;
        }

        public AsyncLazyCache(TimeSpan cacheItemSlidingExpiration, JoinableTaskFactory joinableTaskFactory)
            : base(cacheItemSlidingExpiration)
        {
            _joinableTaskFactory = joinableTaskFactory;
        }

        public async Task<T> AddOrGetExistingAsync(string key, Func<Task<T>> valueFactory)
        {
            var prefixedKey = _cacheKeyPrefix + key;
            // A candidate is built on every call, but AsyncLazy does not start the factory until
            // it is awaited, so a losing candidate never runs.
            var tempValue = new AsyncLazy<T>(valueFactory, _joinableTaskFactory);
            // initialize object only if object doesn't exist in cache
            AsyncLazy<T> existingValue = MemoryCache.Default.AddOrGetExisting(prefixedKey, tempValue, CreateCacheItemPolicy()) as AsyncLazy<T>;
            try
            {
                // AddOrGetExisting returns null when the candidate was inserted, so the candidate
                // is awaited; otherwise the stored instance is awaited.
                return await (existingValue ?? tempValue).GetValueAsync();
            }
            catch
            {
                // evict exceptions from the cache on any exception
                MemoryCache.Default.Remove(prefixedKey);
                // A faulted AsyncLazy would keep returning the same exception, so removing the
                // entry lets the next call run the factory again; callers already awaiting it
                // still get the exception.
                throw;
            }
        }
    }
}
