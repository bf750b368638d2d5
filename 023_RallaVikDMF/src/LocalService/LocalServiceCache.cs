using System;
using System.Runtime.Caching;
using RallaVik.DMF.Cache;

namespace RallaVik.DMF.LocalService
{
    /// <summary>
    /// The service's in-memory cache (SharePoint data, tree, favourites). Keys are built from parts joined by the
    /// separator; entries added with the user-data monitor go when user data is invalidated (sign-out, account switch).
    /// </summary>
    public class LocalServiceCache : CacheBase
    {
        public const string SyncedFavorites = "SyncedFavorites";

        public static LocalServiceCache Default { get; } = new LocalServiceCache();

        private readonly string _userDataBreakerKey = typeof(LocalServiceCache).FullName + CacheKeyValueSeparator + "UserData" + CacheKeyValueSeparator + Guid.NewGuid();

        private LocalServiceCache()
        {
            InvalidateUserData();
        }

        public static string BuildCacheKey(params string[] parts) => string.Join(CacheKeyValueSeparator, parts);

        public new T Set<T>(string key, T value, CacheItemPolicy policy = null)
        {
            base.Set(key, value, policy);
            return value;
        }

        public bool Contains(string key) => Cache.Contains(GetPrefixedCacheKey(key));

        public void InvalidateUserData() => Cache.Set(_userDataBreakerKey, Guid.NewGuid(), CreateCacheBreakerPolicy(InvalidateUserData));

        public ChangeMonitor CreateUserDataInvalidationChangeMonitor() => Cache.CreateCacheEntryChangeMonitor(new[] { _userDataBreakerKey });
    }
}
