using Microsoft.SharePoint.Client;
using System;
using System.Collections.Concurrent;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// A cache for FormDigestInfo objects.
    /// </summary>
    public class FormDigestCache
    {
        /// <summary>
        /// Keys ignore case, so site URLs differing only by letter case share one digest.
        /// </summary>
        private readonly ConcurrentDictionary<string, FormDigestInfo> _cache = new ConcurrentDictionary<string, FormDigestInfo>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Reading a missing URL returns null instead of throwing; setting always replaces any
        /// existing entry.
        /// </summary>
        public FormDigestInfo this[string webFullUrl]
        {
            get
            {
                if (!_cache.TryGetValue(webFullUrl, out FormDigestInfo value))
                {
                    return null;
                }

                return value;
            }

            set { _cache.AddOrUpdate(webFullUrl, value, (existingKey, existingValue) => value); }
        }

        public void Clear()
        {
            _cache.Clear();
        }
    }
}
