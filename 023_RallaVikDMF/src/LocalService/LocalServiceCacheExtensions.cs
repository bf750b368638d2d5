/*
 * Adds a monitor to a cache policy that evicts the item when user data is invalidated, and returns
 * the same policy so calls can chain.
 */
using System.Runtime.Caching;

namespace RallaVik.DMF.LocalService
{
    public static class LocalServiceCacheExtensions
    {
        public static CacheItemPolicy WithUserDataInvalidationChangeMonitor(this CacheItemPolicy policy)
        {
            policy.ChangeMonitors.Add(LocalServiceCache.Default.CreateUserDataInvalidationChangeMonitor());
            return policy;
        }
    }
}
