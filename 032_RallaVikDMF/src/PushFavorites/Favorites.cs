/*
 * Exposes PushManager's favorite groups to the host as a refreshable favorites provider.
 */
using System;
using System.Collections.Generic;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.PushFavorites;
using RallaVik.DMF.PushFavorites.Internal;

namespace RallaVik.DMF.PushFavorites
{
    [DMFExtension(typeof(IRefreshableFavoritesProvider), typeof(Favorites), Author = "RallaVik", Name = "Push Favorites", MinSupportedVersion = "8.6.127.0", RequiresLicence = true, ExcludesEvaluationLicence = true)]
    public class Favorites : IRefreshableFavoritesProvider
    {
        public Favorites()
        { 
        }

        public IEnumerable<IGroup> GetFavorites(bool forceRefresh)
        {
            if (forceRefresh)
                return PushManager.GetFavorites();

            // Without a forced refresh, this fetches only if the last push is at least five
            // minutes old and otherwise returns null. For example, if the last push was at 10:00,
            // a call at 10:03 gives null and a call at 10:05 fetches.
            return PushManager.FavoritesLastPushed <= DateTime.Now.Subtract(new TimeSpan(0, 5, 0)) ? PushManager.GetFavorites() : null;
        }
    }
}
