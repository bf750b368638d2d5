/*
 * Gathers pushed favorites from every configured server into one tree of groups keyed
 * case-insensitively by name. For each server it first reads OneDrive subscriptions where they
 * apply. It then reads the subscriptions list through a client context for Office 365 or lite
 * servers, or fetches XML from the on-premises web service for other servers. The Merge pair folds
 * each source's groups into the shared dictionary. Failures are logged per server or per
 * subscription, so one bad source does not stop the rest, and the time of a non-empty result is
 * stored in the current user's registry.
 */
#nullable enable

using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Taxonomy;
using Microsoft.SharePoint.Client.UserProfiles;
using Microsoft.Win32;
using DMFUtilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceProxy.Cache;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;

namespace RallaVik.DMF.PushFavorites.Internal
{
	internal static class PushManager
	{
		/// <summary>
		/// Remembers per server URL whether a OneDrive favorites subscription list exists;
		/// CheckForOneDriveFavorites reads this flag and clears it when no favorites are found.
		/// </summary>
		private static OneDriveFavoritesCache Cache { get; } = new OneDriveFavoritesCache();

		public static DateTime FavoritesLastPushed
		{
			get => GetLastPushedValue(nameof(FavoritesLastPushed));
			set => SetLastPushedValue(nameof(FavoritesLastPushed), value);
		}

		/// <summary>
		/// Returns null rather than an empty list when no server produced a group, and updates
		/// FavoritesLastPushed only when at least one group was gathered, even if a later server
		/// threw.
		/// </summary>
		public static List<Group>? GetFavorites()
		{
			var groups = new ConcurrentDictionary<string, Group>(StringComparer.OrdinalIgnoreCase);

			try
			{
				var servers = ServerCollection.Current.GetServers();
				foreach (var server in servers)
					GetFavoritesForServer(server, groups);
			}
			catch (Exception ex)
			{
				Trace.WriteError($"Failed to get favorites: {ex}");
			}
			finally
			{
				if (groups.Any())
					FavoritesLastPushed = DateTime.Now;
			}

			return groups.Any() ? groups.Values.ToList() : null;
		}

		/// <summary>
		/// Errors for one server are logged here, so GetFavorites moves on to the next server.
		/// </summary>
		private static void GetFavoritesForServer(ServiceTypes.Server server, ConcurrentDictionary<string, Group> pushedFavorites)
		{
			try
			{
				// OneDrive favorites are checked before the Subscriptions switch, so they are
				// gathered even when the server's subscriptions list is turned off.
				CheckForOneDriveFavorites(server, pushedFavorites);

				// If subscriptions list is off then don't get favourites from the server
				if (server.Subscriptions == false)
					return;

				// If this is a lite/live server then get favourites from the lite service rather than using the DMF web service
				if (server.Is365 == true || server.IsLite == true)
				{
					var liteFavorites = GetLiteFavorites(server);
					if (liteFavorites != null)
						Merge(pushedFavorites, liteFavorites);
				}
				else
				{
					GetFavoritesFromOnPremisesServer(server, pushedFavorites);
				}
			}
			catch (Exception ex)
			{
				Trace.WriteError($"Failed to get favorites for server ${server.path.AbsoluteUri}: {ex}");
			}
		}

		/// <summary>
		/// Checks the current user's OneDrive for Favorite subscriptions
		/// </summary>
		private static void CheckForOneDriveFavorites(ServiceTypes.Server server, ConcurrentDictionary<string, Group> pushedFavorites)
		{
			var hasScanned = Cache.HasFavoriteSubscriptionList(server.path.AbsoluteUri);

			// Continues only when the server is Office 365, its URL is a OneDrive URL and the
			// cache reports a subscription list; otherwise nothing is contacted.
			if (server.Is365 != true || !SPOUtility.IsOneDrive(server.path) || !hasScanned)
				return;

			var oneDriveFavorites = GetOneDriveFavorites(server);
			if (oneDriveFavorites != null)
			{
				Merge(pushedFavorites, oneDriveFavorites);
			}
			else
			{
				// Finding no favorites clears the cached flag, so later calls for this URL return
				// before any network request.
				Cache.SetHasFavoriteSubscriptionList(server.path.AbsoluteUri, false);
			}
		}

		/// <summary>
		/// Returns the user's own subscriptions under a 'My subscriptions' root and followed
		/// subscriptions under one root per subscriber, or null when none could be read.
		/// </summary>
		private static List<Group>? GetLiteFavorites(ServiceTypes.Server server)
		{
			var groups = new ConcurrentDictionary<string, Group>(StringComparer.OrdinalIgnoreCase);

			try
			{
				var subscriptionsPath = !string.IsNullOrWhiteSpace(server.SubscriptionsServerRelativePath)
					? new Uri($"{server.path.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped).TrimEnd('/')}/{server.SubscriptionsServerRelativePath.Trim('/')}")
					: server.path;

				using var context = new miveRenClientContext(subscriptionsPath, true);

				var currentUser = context.Web.CurrentUser;

				// ExecuteQuery must load the current user's Id before the Id can be passed to the
				// subscription query.
				context.Load(currentUser, x => x.Id);
				context.ExecuteQuery();

				context.GetPushFavoriteSubscriptions(currentUser.Id, out var subscriptions, out var followingSubscriptions);

				// A failure while loading groups is only logged, and the subscriptions are still
				// added to the tree.
				try
				{
					context.LoadPushFavoriteGroups(Enumerable.Concat(subscriptions, followingSubscriptions));
				}
				catch (Exception ex)
				{
					Trace.WriteError($"Failed to load groups: {ex}");
				}

				// Both parallel loops write into shared concurrent dictionaries; GetOrAdd keeps a
				// single Group per name when two threads race, and the losing instance is dropped.
				Parallel.ForEach(subscriptions, subscription => AddSubscriptionToGroup(subscription));
				Parallel.ForEach(followingSubscriptions, followingSubscription => AddSubscriptionToGroup(followingSubscription, true));
			}
			catch (Exception ex)
			{
				Trace.WriteError(ex);
			}

			return groups.Any() ? groups.Values.ToList() : null;

			void AddSubscriptionToGroup(Subscription subscription, bool isFollowingSubscription = false)
			{
				try
				{
					var subscriber = isFollowingSubscription ? (FieldUserValue)subscription.Item["mvSubscriber"] : null;

					// Followed subscriptions are grouped by subscriber, so a lookup value 'X'
					// gives the root "X's subscriptions".
					var rootGroupName = subscriber != null ? subscriber.LookupValue + "'s subscriptions" : "My subscriptions";
					var rootGroup = groups.GetOrAdd(rootGroupName, new Group { Name = rootGroupName });

					var url = ((FieldUrlValue)subscription.Item["mvSubscriptionUrl"]).Url;

					var group = rootGroup;

					if (subscription.Group != null)
					{
						// PathOfTerm is split on ';', so a term path 'A;B' nests the favorite
						// under root/A/B; empty segments are dropped.
						foreach (var name in subscription.Group.PathOfTerm.Split(new[] { ";" }, StringSplitOptions.RemoveEmptyEntries))
						{
							group = group.Groups.GetOrAdd(name, new Group { Name = name });
						}
					}

					var favorite = new LiteFavorite(Convert.ToString(subscription.Item["Title"]), url, subscription.Type);

					// When two favorites share a key, TryAdd keeps whichever arrived first, and
					// under the parallel loop that can differ between runs.
					group.LiteFavorites.TryAdd(favorite.Key, favorite);
				}
				catch (Exception ex)
				{
					Trace.WriteWarning($"Failed to add subscription to group: {ex}");
				}
			}
		}

		/// <summary>
		/// Uses two contexts: the tenant root resolves the user's PersonalUrl through
		/// PeopleManager, then the OneDrive site is queried for the user's own subscriptions.
		/// Followed subscriptions are discarded.
		/// </summary>
		private static List<Group>? GetOneDriveFavorites(ServiceTypes.Server server)
		{
			var groups = new ConcurrentDictionary<string, Group>(StringComparer.OrdinalIgnoreCase);

			try
			{
				using var context = new miveRenClientContext(new Uri(server.path.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped).TrimEnd('/')), true);

				var properties = new PeopleManager(context).GetMyProperties();
				context.Load(properties, x => x.PersonalUrl);
				context.ExecuteQuery();

				using var oneDriveContext = new miveRenClientContext(properties.PersonalUrl, true);

				var currentUser = oneDriveContext.Web.CurrentUser;

				oneDriveContext.Load(currentUser, x => x.Id);
				oneDriveContext.ExecuteQuery();

				oneDriveContext.GetPushFavoriteSubscriptions(currentUser.Id, out var subscriptions, out _);

				try
				{
					oneDriveContext.LoadPushFavoriteGroups(subscriptions);
				}
				catch (Exception ex)
				{
					Trace.WriteError($"Failed to load groups: {ex}");
				}

				Parallel.ForEach(subscriptions, subscription =>
				{
					try
					{
						// All OneDrive favorites share one fixed root group.
						var rootGroupName = "One Drive Favorites";
						var rootGroup = groups.GetOrAdd(rootGroupName, new Group { Name = rootGroupName });

						var url = ((FieldUrlValue)subscription.Item["mvSubscriptionUrl"]).Url;

						var group = rootGroup;

						if (subscription.Group != null)
						{
							foreach (var name in subscription.Group.PathOfTerm.Split(new[] { ";" }, StringSplitOptions.RemoveEmptyEntries))
							{
								group = group.Groups.GetOrAdd(name, new Group { Name = name });
							}
						}

						var favorite = new LiteFavorite(Convert.ToString(subscription.Item["Title"]), url, subscription.Type);

						group.LiteFavorites.TryAdd(favorite.Key, favorite);
					}
					catch (Exception ex)
					{
						Trace.WriteWarning($"Failed to add OneDrive favorite to group: {ex}");
					}
				});
			}
			catch (Exception ex)
			{
				// A failure here leaves the result null, which makes CheckForOneDriveFavorites
				// clear the cached flag.
				Trace.WriteInformation($"Unable to get OneDrive favorites: {ex}");
			}

			return groups.Any() ? groups.Values.ToList() : null;
		}

		/// <summary>
		/// Top-level merge: a group name that is not yet present is inserted as it is. For a name
		/// that is already present, only the incoming group's child groups are merged, and its own
		/// favorites are not.
		/// </summary>
		private static void Merge(ConcurrentDictionary<string, Group> groups, IEnumerable<Group> children)
		{
			Parallel.ForEach(children, grp =>
			{
				var existingGrp = groups.GetOrAdd(grp.Name, grp);
				// The check is on the incoming group's children. A newly inserted group is the
				// incoming one, so its children are already in place and are not merged.
				if (!ReferenceEquals(existingGrp, grp) && grp.Groups.Any())
					Merge(existingGrp, grp.Groups.Values);
			});
		}

		private static void Merge(Group group, IEnumerable<Group> children)
		{
			Parallel.ForEach(children, childGroup =>
			{
				// Child groups are merged recursively first. Then the favorites and lite favorites
				// of a same-named existing group are copied over with TryAdd, so existing keys
				// keep their entries.
				var existingGroup = group.Groups.GetOrAdd(childGroup.Name, childGroup);
				if (childGroup.Groups.Any())
					Merge(existingGroup, childGroup.Groups.Values);
				if (!ReferenceEquals(existingGroup, childGroup))
				{
					foreach (var childFavorite in childGroup.Favorites.Values)
						existingGroup.Favorites.TryAdd(childFavorite.Key, childFavorite);
					foreach (var childFavorite in childGroup.LiteFavorites.Values)
						existingGroup.LiteFavorites.TryAdd(childFavorite.Key, childFavorite);
				}
			});
		}

		/// <summary>
		/// Returns without merging when the service gives no XML or a body containing an
		/// &lt;error&gt; element.
		/// </summary>
		private static void GetFavoritesFromOnPremisesServer(ServiceTypes.Server server, ConcurrentDictionary<string, Group> pushedFavorites)
		{
			var proxy = new DMFServiceClient(server.path.AbsoluteUri, server);
			var xml = proxy.GetFavourites();

			if (xml == null)
				return;

			var favouritesXml = xml.OuterXml;
			if (favouritesXml.Contains("<error>"))
				return;

			var groups = DeserializeServerGroups(favouritesXml);
			if (groups.Count > 0)
				Merge(pushedFavorites, groups);
		}

		/// <summary>
		/// Accepts either a single Group root element or a list of groups; any other root gives an
		/// empty list, which the caller skips.
		/// </summary>
		private static List<Group> DeserializeServerGroups(string str)
		{
			var streamReader = new System.IO.StringReader(str);
			var xmlTextReader = System.Xml.XmlReader.Create(streamReader);
			var groups = new List<Group>();
			var xmlSerializer = new System.Xml.Serialization.XmlSerializer(typeof(Server.Group));

			if (xmlSerializer.CanDeserialize(xmlTextReader))
			{
				groups.Add(Group.FromServerGroup((Server.Group)xmlSerializer.Deserialize(xmlTextReader)!));
			}
			else
			{
				xmlSerializer = new System.Xml.Serialization.XmlSerializer(typeof(List<Server.Group>));

				if (xmlSerializer.CanDeserialize(xmlTextReader))
					groups = ((List<Server.Group>)xmlSerializer.Deserialize(xmlTextReader)!).ConvertAll(Group.FromServerGroup);
			}

			return groups;
		}

		#region Last Pushed Value

		private static void SetLastPushedValue(string regValueName, DateTime value)
		{
			try
			{
				// Opens the key for writing, or creates it when it is missing, and stores the
				// DateTime as its ToBinary long.
				var key = Registry.CurrentUser.OpenSubKey(RegistryLocations.softwareRoot, true) ?? Registry.CurrentUser.CreateSubKey(RegistryLocations.softwareRoot);
				key?.SetValue(regValueName, value.ToBinary());
				key?.Close();
			}
			catch (Exception ex)
			{
				Trace.WriteWarning($"Failed to set last pushed value: {ex}");
			}
		}

		private static DateTime GetLastPushedValue(string regValueName)
		{
			// DateTime.MinValue is returned when the key or value is absent, or when the stored
			// value fails to parse.
			var result = DateTime.MinValue;
			try
			{
				var key = Registry.CurrentUser.OpenSubKey(RegistryLocations.softwareRoot, true);
				if (key != null)
				{
					var value = key.GetValue(regValueName);
					if (value != null)
						result = DateTime.FromBinary(long.Parse(value.ToString()!, NumberFormatInfo.CurrentInfo));
					key.Close();
				}
			}
			catch (Exception ex)
			{
				Trace.WriteWarning($"Failed to get last pushed value: {ex}");
			}

			return result;
		}
		#endregion
	}
}
