using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.PushFavorites
{
    /// <summary>
    /// A refreshable variant of IFavoritesProvider whose callers can bypass the cache; it does not
    /// inherit from that interface, so implementers must provide both if both are wanted.
    /// </summary>
    [ComVisible(true)]
    [Guid("289C3461-79FF-4FEE-B252-49CE89CBB35E")]
    public interface IRefreshableFavoritesProvider
    {
        /// <summary>
        /// Gets favourites derived from some provider and coverts it to generic type to be used by setup-> favourites experience.
        /// </summary>
        /// <param name="forceRefresh">If true, forces refresh of the favourites regardless of cache configuration.</param>
        /// <returns>An <see cref="IEnumerable{IGroup}"/> of FavouritesGroup</returns>
        IEnumerable<IGroup> GetFavorites(bool forceRefresh);
    }
}
