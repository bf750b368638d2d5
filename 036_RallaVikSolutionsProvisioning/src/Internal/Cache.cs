/*
 * Memoizes per-key values in a MemoryCache named after a type, so callers of one key share a
 * single lazily computed value until a fixed expiry; a factory that throws is evicted so later
 * calls retry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Caching;

namespace RallaVik.Solutions.Provisioning.Internal
{
    internal class Cache
    {
        private readonly MemoryCache _cache;
        private readonly double _expirationPeriodInSeconds;

        internal Cache(Type type, double expirationPeriodInSeconds)
        {
            _expirationPeriodInSeconds = expirationPeriodInSeconds;
            _cache = new MemoryCache(type.FullName);
        }

        internal T AddOrGetExisting<T>(string key, Func<T> valueFactory)
        {
            var newValue = new Lazy<T>(valueFactory);
            var policy = new CacheItemPolicy { AbsoluteExpiration = DateTimeOffset.UtcNow.AddSeconds(_expirationPeriodInSeconds) };
            // Returns null when newValue was stored, otherwise the existing Lazy, so only the
            // stored Lazy's factory ever runs.
            var value = _cache.AddOrGetExisting(key, newValue, policy) as Lazy<T>;
            try
            {
                return (value ?? newValue).Value;
            }
            catch
            {
                // Handle cached lazy exception by evicting from cache.
                _cache.Remove(key);
                throw;
            }
        }
    }
}
