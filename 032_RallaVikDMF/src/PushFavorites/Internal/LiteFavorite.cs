/*
 * Lightweight favorite identified by name, path, kind and id. Its Key has the same
 * "Kind|lowercased name" shape as Favorite.Key, so the two can be matched.
 */
using System;
using RallaVik.DMF.Extensibility.PushFavorites;
using FavoriteType = RallaVik.DMF.Extensibility.PushFavorites.FavoriteType;

namespace RallaVik.DMF.PushFavorites.Internal
{
    public class LiteFavorite : ILiteFavorite
    {
        public string Name { get; set; }
        public string Path { get; set; }
        public FavoriteType Type { get; set; }
        public Guid Id { get; set; }

        /// <summary>
        /// Unlike Favorite.Key, this dereferences Name directly, so Name must be non-null here.
        /// </summary>
        public string Key => $"{Type}|{Name.ToLowerInvariant()}";

        public LiteFavorite(string name, string path, FavoriteType type)
        {
            Name = name;
            Path = path;
            Type = type;
        }
    }
}
