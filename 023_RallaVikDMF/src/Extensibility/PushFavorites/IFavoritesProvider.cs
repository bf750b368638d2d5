using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.PushFavorites
{
    /// <summary>
    /// Represents a plugable favourites provider implementation for push favourites.
    /// </summary>
    [ComVisible(true)]
    [Guid("3761C7A5-96F1-4A0F-8C72-7BA2BFB8C0E6")]
    public interface IFavoritesProvider
    {
        /// <summary>
        /// Gets favourites derived from some provider and coverts it to generic type to be used by setup-> favourites experience.
        /// </summary>
        /// <returns>An IEnumerable of FavouritesGroup</returns>
        IEnumerable<IGroup> GetFavorites();
    }
}
