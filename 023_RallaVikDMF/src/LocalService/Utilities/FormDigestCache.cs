/*
 * Stores form digest values with their expiry times, keyed by the URI text given, ignoring case.
 * The indexer returns null for a missing key and adds or replaces on set. Expiry is stored but
 * never checked here.
 */
using System;
using System.Collections.Generic;

namespace RallaVik.DMF.LocalService.Utilities
{
    public class FormDigestCacheEntry
    {
        public string DigestValue { get; set; }
        public DateTime Expiry { get; set; }

        public FormDigestCacheEntry(string value, DateTime expiry)
        {
            DigestValue = value;
            Expiry = expiry;
        }
    }

    public class FormDigestCache
    {
        private Dictionary<string, FormDigestCacheEntry> _Cache;

        public FormDigestCache()
        {
            // Keys differing only in letter case, such as "/Sites/A" and "/sites/a", share one
            // entry.
            _Cache = new Dictionary<string, FormDigestCacheEntry>(StringComparer.InvariantCultureIgnoreCase);
        }

        public bool Contains(Uri path)
        {
            // OriginalString is the URI as written, so "/a" and "/a/" are separate keys.
            return _Cache.ContainsKey(path.OriginalString);
        }

        public void Remove(Uri path)
        {
            _Cache.Remove(path.OriginalString);
        }

        public void Clear()
        {
            _Cache.Clear();
            return;
        }

        public FormDigestCacheEntry this[Uri path]
        {
            get
            {
                string key = path.OriginalString;
                if (_Cache.ContainsKey(key))
                {
                    return _Cache[key];
                }
                // Returns null instead of throwing on a missing key, so callers must check for
                // null.
                return null;
            }
            set
            {
                string key = path.OriginalString;
                // An existing key is overwritten; Add alone would throw on a duplicate key.
                if (_Cache.ContainsKey(key))
                {
                    _Cache[key] = value;
                    return;
                }
                _Cache.Add(key, value);
                return;
            }
        }
    }
}
