/*
 * Mutable favorites tree node: a named group with an Id, holding lite favorites and nested groups,
 * exposed read-only through IGroup.
 */
using System;
using System.Collections.Generic;
using RallaVik.DMF.Extensibility.PushFavorites;

namespace RallaVik.DMF.Interop.Favorites
{
  public class FavoriteGroup : IGroup
  {
    public Guid Id { get; set; }
    public string Name { get; set; } = string.Empty;
    public List<LiteFavorite> LiteFavorites { get; set; } = new List<LiteFavorite>();
    public List<FavoriteGroup> Groups { get; set; } = new List<FavoriteGroup>();

    public FavoriteGroup() { }

    public FavoriteGroup(string name, Guid id)
    {
      Name = name;
      Id = id;
    }
    #region IGroup Members

    IEnumerable<IGroup> IGroup.Groups => Groups;

    IEnumerable<ILiteFavorite> IGroup.LiteFavorites => LiteFavorites;

    /// <summary>
    /// IGroup.Favorites is always a new, empty list; only lite favorites and subgroups are ever
    /// carried.
    /// </summary>
    IEnumerable<IFavorite> IGroup.Favorites => new List<IFavorite>();

    #endregion
  }
}
