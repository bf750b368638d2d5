using System;
using System.Collections.Generic;
using System.Runtime.Caching;

namespace RallaVik.DMF.Cache
{
    /// <summary>
    /// Every instance shares MemoryCache.Default, so isolation comes only from key prefixes and
    /// from each entry depending on this instance's cache breaker entry.
    /// </summary>
    public abstract class CacheBase : IDisposable
    {
        public const string CacheKeyValueSeparator = "|";
        private readonly string _cacheKeyPrefix;
        private readonly string _cacheBreakerKey;
        private readonly string _cacheType;
        private readonly string _instanceId;

        /// <summary>
        /// Indicated whether or not this instance has been disposed.
        /// </summary>
        bool _disposed;

        protected MemoryCache Cache { get { return MemoryCache.Default; } }

        protected CacheBase()
        {
            _cacheType = GetType().FullName;
            _instanceId = Guid.NewGuid().ToString();
            // The type name plus a fresh GUID makes the prefix unique per instance, so two
            // instances of the same subclass never see each other's entries.
            _cacheKeyPrefix = _cacheType + CacheKeyValueSeparator + _instanceId;
            _cacheBreakerKey = GetPrefixedCacheKey("CacheBreaker");

            // The breaker must exist before any entry is added, because every entry's change
            // monitor watches it.
            Invalidate();
        }

        /// <summary>
        /// Invalidates all cached values scoped to a cache, including those that have yet to be added.
        /// </summary>
        public void Invalidate()
        {
            // Replacing the breaker value notifies the monitors on entries added under the
            // previous breaker, so they are dropped. Entries added afterwards watch the new
            // breaker and stay valid.
            Cache.Set(_cacheBreakerKey, Guid.NewGuid(), CreateCacheBreakerPolicy(Invalidate));
        }

        /// <summary>
        /// Creates a cache item policy to be used specifically for the cache breaker.
        /// </summary>
        /// <param name="evictionAction">The action to invoke when the cache breaker is evicted from the cache.</param>
        /// <returns>A CacheItemPolicy.</returns>
        protected static CacheItemPolicy CreateCacheBreakerPolicy(Action evictionAction)
        {
            // Infinite expiration keeps the breaker alive. Only memory-pressure eviction recreates
            // it. Explicit removal in Dispose and replacement by Invalidate report other reasons,
            // so neither recreates it.
            return new CacheItemPolicy
            {
                AbsoluteExpiration = ObjectCache.InfiniteAbsoluteExpiration,
                RemovedCallback = args =>
                {
                    if (args.RemovedReason == CacheEntryRemovedReason.Evicted)
                    {
                        evictionAction.Invoke();
                    }
                }
            };
        }

        /// <summary>
        /// Adds an item to the cache if it does not already exists, then returns either the inserted value or the value from cache.
        /// </summary>
        /// <typeparam name="T">The type of the value.</typeparam>
        /// <param name="key">The cache key to insert the value. Will be scoped by this cache.</param>
        /// <param name="valueFactory">The function used to create the value.</param>
        /// <param name="absoluteExpiration">When to expire the cached value.</param>
        /// <returns>The value.</returns>
        public T AddOrGetExisting<T>(string key, Func<T> valueFactory, DateTimeOffset absoluteExpiration)
        {
            return AddOrGetExisting(key, valueFactory, CreateCacheItemPolicy(absoluteExpiration));
        }

        /// <summary>
        /// Adds an item to the cache if it does not already exists, then returns either the inserted value or the value from cache.
        /// </summary>
        /// <typeparam name="T">The type of the value.</typeparam>
        /// <param name="key">The cache key to insert the value. Will be scoped by this cache.</param>
        /// <param name="valueFactory">The function used to create the value.</param>
        /// <param name="policy">A CacheItemPolicy containing cache expiration information</param>
        /// <returns>The value.</returns>
        public T AddOrGetExisting<T>(string key, Func<T> valueFactory, CacheItemPolicy policy = null)
        {
            var prefixedKey = GetPrefixedCacheKey(key);
            // The factory is wrapped in a Lazy, so only the entry that wins the add is ever
            // evaluated. Concurrent callers share that one evaluation instead of each running the
            // factory.
            var newLazyValue = new LazyCacheObject<T>(valueFactory);
            var existingLazyValue = Cache.AddOrGetExisting(prefixedKey, newLazyValue, (policy ?? GetDefaultCacheItemPolicy()).WithInvalidationChangeMonitor(this)) as ILazyCacheObject;

            try
            {
                // A null result means our entry was added. If the existing entry holds a different
                // type, the result is default(T) rather than an exception.
                return (existingLazyValue ?? newLazyValue).GetValue<T>();
            }
            catch
            {
                // Lazy<T> keeps a factory exception and rethrows it on every read, so the entry is
                // removed to let the next caller retry.
                Cache.Remove(prefixedKey);
                throw;
            }
        }

        /// <summary>
        /// Inserts a cache entry into the cache.
        /// </summary>
        /// <typeparam name="T">The type of the value.</typeparam>
        /// <param name="key">The cache key to insert the value. Will be scoped by this cache.</param>
        /// <param name="value">The value to insert into cache.</param>
        /// <param name="absoluteExpiration">When to expire the cached value.</param>
        public void Set<T>(string key, T value, DateTimeOffset absoluteExpiration)
        {
            Set(key, value, CreateCacheItemPolicy(absoluteExpiration));
        }

        /// <summary>
        /// Inserts a cache entry into the cache.
        /// </summary>
        /// <typeparam name="T">The type of the value.</typeparam>
        /// <param name="key">The cache key to insert the value. Will be scoped by this cache.</param>
        /// <param name="value">The value to insert into cache.</param>
        /// <param name="policy">A CacheItemPolicy containing cache expiration information</param>
        public void Set<T>(string key, T value, CacheItemPolicy policy = null)
        {
            // Plain values are wrapped too, so every entry is an ILazyCacheObject that Get and
            // TryGetValue can read.
            Cache.Set(
                GetPrefixedCacheKey(key),
                new LazyCacheObject<T>(() => value),
                (policy ?? GetDefaultCacheItemPolicy()).WithInvalidationChangeMonitor(this));
        }

        /// <summary>
        /// Gets the specified cache entry from the cache if it exists.
        /// </summary>
        /// <typeparam name="T">The type of the value.</typeparam>
        /// <param name="key">The cache key of the value. Will be scoped by this cache.</param>
        /// <returns>The value, or default(T) if the value was not found.</returns>
        public T Get<T>(string key)
        {
            var lazyCacheObject = Cache.Get(GetPrefixedCacheKey(key)) as ILazyCacheObject;
            // A missing entry and a stored default value both return default(T). Reading a pending
            // entry runs or waits for its factory.
            return lazyCacheObject == null ? default(T) : lazyCacheObject.GetValue<T>();
        }

        /// <summary>
        /// Gets the specified cache entry from the cache if it exists.
        /// </summary>
        /// <typeparam name="T">The type of the cached value.</typeparam>
        /// <param name="key">The cache key of the value. Will be scoped by this cache.</param>
        /// <param name="value">The value to return if the value was not found.</param>
        /// <returns>True if the value was present in the cache, or false.</returns>
        public bool TryGetValue<T>(string key, out T value)
        {
            // it's possible to try to get a value before it has become evaluated, so we need to wait until the Lazy is evaluated to know if it will succeed
            CacheItem cacheItem = Cache.GetCacheItem(GetPrefixedCacheKey(key));
            var lazyValue = cacheItem?.Value as ILazyCacheObject;

            // A stored null fails the type test, so it reports false even though the entry exists.
            if (lazyValue == null || !(lazyValue.Value is T))
            {
                value = default(T);
                return false;
            }

            value = (T)lazyValue.Value;
            return true;
        }

        /// <summary>
        ///  Removes the specified cache entry from the cache if it exists.
        /// </summary>
        /// <param name="key">The cache key of the value. Will be scoped by this cache.</param>
        /// <returns>The value.</returns>
        public object Remove(string key)
        {
            // The result is the stored LazyCacheObject wrapper, not the value, and it is null when
            // nothing was removed.
            return Cache.Remove(GetPrefixedCacheKey(key));
        }

        /// <summary>
        /// Gets the key used to store a cached value associated to this cache.
        /// </summary>
        /// <param name="key">A cache key.</param>
        /// <returns>The prefixed cache key.</returns>
        protected string GetPrefixedCacheKey(string key)
        {
            // For example, key "42" becomes "Namespace.MyCache|<guid>|42". A null key is joined as
            // empty, giving a trailing separator.
            return string.Join(CacheKeyValueSeparator, _cacheKeyPrefix, key);
        }

        /// <summary>
        /// Gets the cache policy to use if one was not provided.
        /// </summary>
        /// <returns>The cache policy.</returns>
        protected virtual CacheItemPolicy GetDefaultCacheItemPolicy()
        {
            // A new policy is built on each call because adding a change monitor modifies the
            // policy it is given.
            return new CacheItemPolicy
            {
                AbsoluteExpiration = DateTimeOffset.Now.AddSeconds(60)
            };
        }

        /// <summary>
        /// Returns a new invalidation change monitor for this cache.
        /// </summary>
        /// <returns>A ChangeMonitor.</returns>
        public ChangeMonitor CreateInvalidationChangeMonitor()
        {
            // Each call creates a separate monitor. Each cached entry needs its own.
            return Cache.CreateCacheEntryChangeMonitor(new[] { _cacheBreakerKey });
        }

        /// <summary>
        /// Creates a CacheItemPolicy for use in the cache with a absolute expiration only.
        /// </summary>
        /// <param name="absoluteExpiration">When to expire the cached value.</param>
        private static CacheItemPolicy CreateCacheItemPolicy(DateTimeOffset absoluteExpiration)
        {
            return new CacheItemPolicy { AbsoluteExpiration = absoluteExpiration };
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                // Removing the breaker drops every entry of this instance. No finalizer calls
                // Dispose(false), so nothing else needs cleanup.
                if (disposing)
                {
                    // dispose managed state (managed objects)
                    Cache.Remove(_cacheBreakerKey);
                }

                _disposed = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
        }
    }
}
