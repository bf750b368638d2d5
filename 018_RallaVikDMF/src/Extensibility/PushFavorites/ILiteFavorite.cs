/*
 * Declares a COM-visible short favorite made of a name, path, FavoriteType and read-only Guid id.
 */
using System.Runtime.InteropServices;
using System;

namespace RallaVik.DMF.Extensibility.PushFavorites
{
    [ComVisible(true)]
    [Guid("F35922A4-6F54-435D-9B90-0DB361AABAAE")]
    public interface ILiteFavorite
    {
        string Name { get; set; }
        string Path { get; set; }
        FavoriteType Type { get; set; }

        /// <summary>
        /// Gets the favorite ID.
        /// </summary>
        Guid Id { get; }
    }
}
