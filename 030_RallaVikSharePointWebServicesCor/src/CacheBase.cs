/*
 * Base for LazyCache and AsyncLazyCache: gives each instance a unique key prefix in the
 * process-wide MemoryCache and builds an expiration policy for each insert, chosen by the
 * constructor that was used.
 */
using System;
using System.Runtime.Caching;

namespace RallaVik.SharePoint.WebServices.Core
{
    public abstract class CacheBase
    {
        protected readonly string _cacheKeyPrefix;
        private readonly Guid _cacheId = Guid.NewGuid();
        private readonly TimeSpan _cacheItemSlidingExpiration = TimeSpan.Zero;
        /// <summary>
        /// NaN and TimeSpan.Zero mark a mode as unset; each public constructor sets only one of
        /// them.
        /// </summary>
        private readonly double _cacheItemAbsoluteExpirationSeconds = double.NaN;

        public CacheBase(double cacheItemAbsoluteExpirationSeconds) : this()
        {
            _cacheItemAbsoluteExpirationSeconds = cacheItemAbsoluteExpirationSeconds;
        }

        public CacheBase(TimeSpan cacheItemSlidingExpiration) : this()
        {
            _cacheItemSlidingExpiration = cacheItemSlidingExpiration;
        }

        private CacheBase()
        {
            Type thisType = GetType();

            // The GUID makes the prefix unique per instance, so two caches of the same type never
            // read each other's entries.
            _cacheKeyPrefix = $"{thisType.Namespace}.{thisType.Name}[[{thisType.FullName}]]|{_cacheId}|";
        }

        protected CacheItemPolicy CreateCacheItemPolicy()
        {
            if (!double.IsNaN(_cacheItemAbsoluteExpirationSeconds))
            {
                // Measured from the moment the policy is built, e.g. 300 makes an entry lapse 300
                // seconds after insertion.
                return new CacheItemPolicy
                {
                    AbsoluteExpiration = DateTimeOffset.Now.AddSeconds(_cacheItemAbsoluteExpirationSeconds)
                };
            }

            if (_cacheItemSlidingExpiration != TimeSpan.Zero)
            {
                return new CacheItemPolicy
                {
                    SlidingExpiration = _cacheItemSlidingExpiration
                };
            }

            // With neither mode set, e.g. NaN given to the seconds constructor, the default policy
            // keeps items until they are evicted.
            return new CacheItemPolicy();
        }
    }
}
