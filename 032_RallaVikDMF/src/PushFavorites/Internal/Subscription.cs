/*
 * Wraps a subscriptions list item and fixes its favorite type from the item at construction; the
 * taxonomy term Group starts as null and can be assigned later.
 */
#nullable enable

using System;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Taxonomy;
using RallaVik.DMF.Extensibility.PushFavorites;

namespace RallaVik.DMF.PushFavorites.Internal
{
	public class Subscription
	{
		public ListItem Item { get; }

		public FavoriteType Type { get; }

		public Term? Group { get; set; }

		public Subscription(ListItem item)
		{
			Item = item;
			Type = GetFavoriteType(item);
		}

		private static FavoriteType GetFavoriteType(ListItem subscription)
		{
			// Matching ignores case, so 'Document Set' gives DocumentSet; a missing, non-string or
			// unrecognised value such as 'page' falls back to Site.
			switch ((subscription["mvFavoriteType"] as string)?.ToLowerInvariant())
			{
				case "site":
					return FavoriteType.Site;
				case "library":
					return FavoriteType.Library;
				case "folder":
					return FavoriteType.Folder;
				case "document set":
					return FavoriteType.DocumentSet;
				default:
					return FavoriteType.Site;
			}
		}
	}
}
