/*
 * Mutable ILiteFavorite record; FavoriteManager matches tree nodes on Name, Id and Type, while
 * Path goes into the node it creates.
 */
using System;
using RallaVik.DMF.Extensibility.PushFavorites;

namespace RallaVik.DMF.Interop.Favorites
{
  public class LiteFavorite : ILiteFavorite
  {
    public string Name { get; set; }
    public string Path { get; set; }
    public FavoriteType Type { get; set; }
    public Guid Id { get; set; }

    public LiteFavorite(string name, string path, FavoriteType type, Guid id)
    {
      Name = name;
      Path = path;
      Type = type;
      Id = id;
    }
  }
}
