/*
 * Exposes a cache by forwarding every call to a CacheProxy that is handed to the ProxyObject base
 * and read back through Unwrap. When the proxy needs a default item policy, it raises an event
 * carrying the base default, and DMFCache relays that event to the virtual
 * OnCacheItemPolicyRequested so a subclass can change or replace e.Policy. Dispose detaches that
 * handler before disposing the proxy.
 */
using System;
using System.CodeDom.Compiler;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.Caching;
using RallaVik.DMF.Cache;

namespace RallaVik.DMF.Interop.Cache
{
    public delegate void CacheItemPolicyEventHandler(object sender, CacheItemPolicyEventArgs e);

    public class DMFCache : ProxyObject, IDisposable
    {
        private bool _disposed;

        /// <summary>
        /// Resolved through Unwrap on each access rather than kept in a field of this class.
        /// </summary>
        private CacheProxy CacheObject => Unwrap<CacheProxy>();

        public DMFCache()
            : base(new CacheProxy())
        {
            // Without this subscription the proxy's default-policy requests never reach
            // OnCacheItemPolicyRequested, and subclass overrides would not run.
            CacheObject.CacheItemPolicyRequested += HandleCacheItemPolicyRequested;
        }

        public void Invalidate()
        {
            CacheObject.Invalidate();
        }

        public T AddOrGetExisting<T>(String key, Func<T> valueFactory, DateTimeOffset absoluteExpiration)
        {
            return CacheObject.AddOrGetExisting(key, valueFactory, absoluteExpiration);
        }

        public T AddOrGetExisting<T>(String key, Func<T> valueFactory, CacheItemPolicy policy = null)
        {
            return CacheObject.AddOrGetExisting(key, valueFactory, policy);
        }

        public void Set<T>(String key, T value, DateTimeOffset absoluteExpiration)
        {
            CacheObject.Set(key, value, absoluteExpiration);
        }

        public void Set<T>(String key, T value, CacheItemPolicy policy = null)
        {
            CacheObject.Set(key, value, policy);
        }

        public T Get<T>(String key)
        {
            return CacheObject.Get<T>(key);
        }

        public bool TryGetValue<T>(String key, out T value)
        {
            return CacheObject.TryGetValue(key, out value);
        }

        public Object Remove(String key)
        {
            return CacheObject.Remove(key);
        }

        protected String GetPrefixedCacheKey(String key)
        {
            return CacheObject.GetPrefixedCacheKeyInternal(key);
        }

        /// <summary>
        /// Expose internal event to external consumers.
        /// </summary>
        private void HandleCacheItemPolicyRequested(object sender, CacheItemPolicyEventArgs e)
        {
            OnCacheItemPolicyRequested(e);
        }

        /// <summary>
        /// Empty by default; an override may alter e.Policy or assign a new one, and whatever
        /// e.Policy holds afterwards is what the proxy returns as its default policy.
        /// </summary>
        protected virtual void OnCacheItemPolicyRequested(CacheItemPolicyEventArgs e)
        {
        }

        /// <summary>
        /// The _disposed flag makes repeated calls do nothing; the handler is removed before the
        /// proxy is disposed, and both steps happen only when disposing is true.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    CacheObject.CacheItemPolicyRequested -= HandleCacheItemPolicyRequested;
                    CacheObject.Dispose();
                }

                _disposed = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }

    internal class CacheProxy : CacheBase
    {
        #region Public Events

        internal event CacheItemPolicyEventHandler CacheItemPolicyRequested;

        #endregion Public Events

        #region Protected Methods

        protected override CacheItemPolicy GetDefaultCacheItemPolicy()
        {
            // Starting from the base default means that with no subscriber, or with a handler that
            // leaves Policy alone, the result matches CacheBase.
            var args = new CacheItemPolicyEventArgs
            {
                Policy = base.GetDefaultCacheItemPolicy()
            };

            CacheItemPolicyRequested?.Invoke(this, args);

            // A handler may have set Policy to null, and that null is returned as is.
            return args.Policy;
        }

        internal String GetPrefixedCacheKeyInternal(String key)
        {
            return GetPrefixedCacheKey(key);
        }

        #endregion Protected Methods
    }

}
