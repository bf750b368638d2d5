/*
 * Builds, once per web for the process lifetime, a case-insensitive map from profile property
 * names to their first values, read from the list's parent web. When the profile has an
 * AccountName but no UserInfoID, the account is resolved through the people service, which adds
 * UserInfoID and, if absent, DisplayName. One process-wide instance fronts a static cache, and a
 * single lock serialises every lookup, including its web service calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.CommandExtensions.DefaultPersonGroup
{
    /// <summary>
    /// Caches the current user's profile properties per web while processing is ongoing. `Usage: UserProfileUtility.Cache[list]`
    /// </summary>
    internal class UserProfileUtility
    {
        private static readonly object _CacheLock = new object();
        private static readonly object _PropertyCacheLock = new object();

        /// <summary>
        /// Keyed by web ID, so lists in the same web share one entry. Entries are never removed, so
        /// a later profile change is not seen.
        /// </summary>
        private static readonly Dictionary<Guid, Dictionary<string, string>>
            _PropertyCache = new Dictionary<Guid, Dictionary<string, string>>();

        private static UserProfileUtility _Cache;

        private UserProfileUtility()
        {
        }

        /// <summary>
        /// Use to Get Or Create cached singleton `UserProfileUtility`, usage: `UserProfileUtility.Cache[list]`
        /// </summary>
        public static UserProfileUtility Cache
        {
            get
            {
                lock (_CacheLock)
                {
                    // Creation happens inside the lock, so concurrent first callers still get one
                    // instance.
                    if (_Cache != null) return _Cache;
                    _Cache = new UserProfileUtility();
                }

                return _Cache;
            }
        }

        public Dictionary<string, string> this[ISPList list]
        {
            get
            {
                lock (_PropertyCacheLock)
                {
                    // A hit returns the same dictionary object that every caller shares, so a
                    // caller that edits it changes the cache.
                    if (_PropertyCache.ContainsKey(list.webID)) return _PropertyCache[list.webID];
                    if (_PropertyCache.ContainsKey(list.webID)) return _PropertyCache[list.webID];

                    // get the cached property sets for current user (null)
                    var service = new UserProfileService(list.ParentWebURL);
                    var props = service.GetUserProfileByName(null);

                    // With the case-insensitive comparer, 'accountname' and 'AccountName' are the
                    // same key.
                    _PropertyCache.Add(list.webID,
                        new Dictionary<string, string>(StringComparer.InvariantCultureIgnoreCase));
                    // Properties without values are skipped, and only the first value of a
                    // multi-valued property is kept; values [A, B] store "A".
                    foreach (var prop in props)
                        if (prop.Values.Any())
                            _PropertyCache[list.webID].Add(prop.Name,
                                Convert.ToString(prop.Values.First().Value));

                    // Without an account name there is nothing to resolve, so the map is returned
                    // as read from the profile.
                    if (!_PropertyCache[list.webID].ContainsKey("AccountName")) return _PropertyCache[list.webID];
                    if (_PropertyCache[list.webID].ContainsKey("UserInfoID")) return _PropertyCache[list.webID];

                    var peopleService = new PeopleService(list.ParentWebURL);
                    var user =
                        peopleService
                            .ResolveUser(_PropertyCache[list.webID]["AccountName"])
                            .FirstOrDefault();

                    // An unresolved user leaves the map without UserInfoID. Later calls for this
                    // web return it without retrying, because the cache hit is checked first.
                    if (user == null || !user.IsResolved) return _PropertyCache[list.webID];

                    // A DisplayName from the profile wins; only a missing one is filled from the
                    // resolved principal.
                    _PropertyCache[list.webID].Add("UserInfoID", Convert.ToString(user.UserInfoID));
                    if (!_PropertyCache[list.webID].ContainsKey("DisplayName"))
                        _PropertyCache[list.webID].Add("DisplayName", user.DisplayName);
                    return _PropertyCache[list.webID];
                }
            }
        }
    }
}
