/*
 * Declares a COM-visible named group with a read-only Guid id. It can nest further groups and
 * holds both full IFavorite and ILiteFavorite entries, so favorites form a tree.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System;

namespace RallaVik.DMF.Extensibility.PushFavorites
{
    [ComVisible(true)]
    [Guid("F2DE2943-A073-4341-84A8-DED4A0353FDD")]
    public interface IGroup
    {
        IEnumerable<IGroup> Groups { get; }
        IEnumerable<IFavorite> Favorites { get; }
        string Name { get; set; }
        IEnumerable<ILiteFavorite> LiteFavorites { get; }

        /// <summary>
        /// Gets the group ID.
        /// </summary>
        Guid Id { get; }
    }
}
