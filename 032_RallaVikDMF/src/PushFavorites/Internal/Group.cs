/*
 * Builds an in-memory tree of favorite groups. Each Group holds favorites, lite favorites and
 * child groups in case-insensitive concurrent dictionaries, so parallel merges can add entries by
 * key. FromServerGroup converts a deserialized XML group recursively, and the IGroup members
 * expose only the dictionary values.
 */
#nullable enable

using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.Extensibility.PushFavorites;

namespace RallaVik.DMF.PushFavorites.Internal
{
	public class Group : IGroup
	{
		public Guid Id { get; set; }

		public string Name { get; set; } = string.Empty;

		public ConcurrentDictionary<string, Favorite> Favorites { get; set; } = new ConcurrentDictionary<string, Favorite>(StringComparer.OrdinalIgnoreCase);

		/// <summary>
		/// LiteFavorites and Groups are get-only, so outside code can only add to them; the private
		/// constructor still replaces Groups.
		/// </summary>
		public ConcurrentDictionary<string, LiteFavorite> LiteFavorites { get; } = new ConcurrentDictionary<string, LiteFavorite>(StringComparer.OrdinalIgnoreCase);

		public ConcurrentDictionary<string, Group> Groups { get; } = new ConcurrentDictionary<string, Group>(StringComparer.OrdinalIgnoreCase);

		#region Constructor Methods

		public Group()
		{
		}

		/// <summary>
		/// Favorite keys or child group names that differ only in case keep the first occurrence,
		/// so children named 'Docs' and 'docs' become one child; Id keeps its default value.
		/// </summary>
		private Group(Server.Group group)
		{
			Name = group.Name;
			Favorites = new ConcurrentDictionary<string, Favorite>(
				group.Favorites.GroupBy(x => x.Key, StringComparer.OrdinalIgnoreCase)
					.ToDictionary(g => g.Key, g => g.First(), StringComparer.OrdinalIgnoreCase),
				StringComparer.OrdinalIgnoreCase);
			Groups = new ConcurrentDictionary<string, Group>(
				group.ChildGroups.GroupBy(x => x.Name, StringComparer.OrdinalIgnoreCase)
					.ToDictionary(g => g.Key, g => FromServerGroup(g.First()), StringComparer.OrdinalIgnoreCase),
				StringComparer.OrdinalIgnoreCase);
		}
		#endregion

		#region Static Methods

		public static Group FromServerGroup(Server.Group group)
		{
			return new Group(group);
		}

		#endregion Static Methods

		#region IGroup Members

		IEnumerable<IGroup> IGroup.Groups { get => Groups.Values; }

		IEnumerable<IFavorite> IGroup.Favorites { get => Favorites.Values; }

		IEnumerable<ILiteFavorite> IGroup.LiteFavorites { get => LiteFavorites.Values; }

		#endregion IGroup Members
	}
}
