/*
 * Keeps one value per server, keyed by a URI's authority and not the full URI, so every path on a
 * host shares an entry; a missing entry reads as default(T), and a write replaces an existing
 * entry.
 */
using System;
using System.Collections.Generic;

namespace RallaVik.SharePoint.WebServices.Core
{
    public class AuthenticationCache<T> : IAuthenticationCache
    {
        private Dictionary<string, T> _cache;

        public AuthenticationCache()
        {
            _cache = new Dictionary<string, T>(StringComparer.OrdinalIgnoreCase);
        }

        public string GetCacheKey(Uri path)
        {
            // StrongAuthority holds user info, host and always the port, even the scheme default,
            // so a host with and without an explicit :443 share one key while its http and https
            // forms differ; the dictionary ignores case.
            return path.GetComponents(UriComponents.StrongAuthority, UriFormat.SafeUnescaped);
        }

        public bool Contains(Uri path)
        {
            string key = GetCacheKey(path);
            return _cache.ContainsKey(key);
        }

        public void Remove(Uri path)
        {
            string key = GetCacheKey(path);
            _cache.Remove(key);
        }

        public void Clear()
        {
            _cache.Clear();
        }

        public T this[Uri path]
        {
            get
            {
                string key = GetCacheKey(path);
                if (_cache.ContainsKey(key))
                {
                    return _cache[key];
                }

                return default(T);
            }
            set
            {
                string key = GetCacheKey(path);
                if (_cache.ContainsKey(key))
                {
                    _cache[key] = value;
                }
                else
                {
                    _cache.Add(key, value);
                }
            }
        }
    }
}
