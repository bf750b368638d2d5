using System.Runtime.Caching;

namespace RallaVik.DMF.Cache
{
    public static class CacheItemPolicyExtensions
    {
        /// <summary>
        /// Adds a cache invalidation change monitor to the policy.
        /// </summary>
        /// <param name="policy">The policy.</param>
        /// <param name="cache">the cache.</param>
        /// <returns>Policy.</returns>
        public static CacheItemPolicy WithInvalidationChangeMonitor(this CacheItemPolicy policy, CacheBase cache)
        {
            policy.ChangeMonitors.Add(cache.CreateInvalidationChangeMonitor());
            return policy;
        }
}
}
