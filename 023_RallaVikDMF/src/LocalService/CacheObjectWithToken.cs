/*
 * Holds a cached object together with the SharePoint change token captured with it, so the two are
 * stored and read as one entry.
 */
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.LocalService
{
    public class CacheObjectWithToken
    {
        public ChangeToken ChangeToken { get; set; }
        public object CachedObject { get; set; }

        public CacheObjectWithToken(object cachedObject, ChangeToken changeToken)
        {
            CachedObject = cachedObject;
            ChangeToken = changeToken;
        }
    }
}
