/*
 * Part of the local service that keeps per-user recent locations, recent searches, the last
 * search, favourites and the quick access toolbar state in LocalServiceCache, and reads recycle
 * bin pages from a server. The recents and favourites paths follow the same order: load or build
 * the data, change it, write it back with UpdateCache, then tell subscribers through
 * ProcessCallbacks. Most public methods here queue that work with Task.Run and return at once, so
 * callers cannot see when it finishes or whether it failed. The recent-location view model
 * builders cut each new entry's parent chain down to one level before it is stored.
 */
using RallaVik.DMF.LocalService.Sync;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.DataContracts;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Properties;
using RallaVik.DMF.WPFExtensions.Search;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.VisualStudio.Threading;
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.Caching;
using System.ServiceModel;
using System.ServiceModel.Activation;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Xml;
using System.Xml.Linq;

namespace RallaVik.DMF.LocalService.Service
{
	public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
	{
		/// <summary>
		/// Fills in document-set status, IDs and, on full servers, the child count on the passed
		/// folder, and returns that same instance.
		/// </summary>
		private miveRenFolder SetMiveRenFolderAttributes(miveRenFolder miveRenFolder, miveRenList miveRenList, Server currentServer, string fullUrl)
		{
			// Lite servers answer through LiteServerUtils and set only ISDocSet, ID and ItemId.
			// Children keeps whatever value it had.
			if (Convert.ToBoolean(currentServer.IsLite))
			{
				miveRenFolder folder = LiteServerUtils.GetFolder(miveRenList.WebUrl, miveRenFolder.ListID, fullUrl);
				miveRenFolder.ISDocSet = folder.ISDocSet;
				miveRenFolder.ID = folder.ID;
				miveRenFolder.ItemId = folder.ItemId;
				return miveRenFolder;
			}
			DMFServiceWrapper dmfServiceWrapper = new DMFServiceWrapper(miveRenList.WebUrl, currentServer);
			XmlNode folderItemDetails = dmfServiceWrapper.GetFolderItemDetails(fullUrl);
			XmlAttributeCollection attributes = folderItemDetails.Attributes;
			XmlNode contentTypeIdAttribute = attributes.GetNamedItem("ows_ContentTypeId");
			if (contentTypeIdAttribute != null && !string.IsNullOrWhiteSpace(contentTypeIdAttribute.Value))
			{
				// The folder counts as a document set only when its content type ID starts with
				// this prefix, compared in lower case. A missing or blank attribute leaves
				// ISDocSet as it was.
				miveRenFolder.ISDocSet = contentTypeIdAttribute.Value.ToLowerInvariant().StartsWith("0x0120d5");
			}
			// A missing count attribute is read as "0".
			string folderChildCount = ((attributes.GetNamedItem("ows_FolderChildCount") != null) ? attributes.GetNamedItem("ows_FolderChildCount").Value : "0");
			// Values in the "x;#y" form keep only the part after '#'. For example, "12;#3" splits
			// into "12;" and "3", giving 3 children.
			miveRenFolder.Children = (folderChildCount.Contains(";#") ? Convert.ToInt32(folderChildCount.Split('#')[1]) : Convert.ToInt32(folderChildCount));
			XmlNode uniqueIdAttribute = attributes.GetNamedItem("ows_UniqueId");
			if (uniqueIdAttribute != null)
			{
				// The GUID is taken from the text after ";#" when that separator is present.
				// Otherwise the whole value is parsed.
				miveRenFolder.ID = (uniqueIdAttribute.Value.Contains(";#") ? new Guid(uniqueIdAttribute.Value.Substring(uniqueIdAttribute.Value.IndexOf(";#") + 2)) : new Guid(uniqueIdAttribute.Value));
			}
			if (attributes.GetNamedItem("ows_Id") != null)
			{
				miveRenFolder.ItemId = folderItemDetails.Attributes.GetNamedItem("ows_Id").Value;
			}
			return miveRenFolder;
		}

		/// <summary>
		/// Builds a recent-location list node whose parent is a site node named after the site's
		/// web title.
		/// </summary>
		private ListVM GetNewRecentLocationListVM(Server currentServer, string siteUrl, miveRenList list, DateTime lastAccessed)
		{
			SiteVM siteVM = null;
			try
			{
				miveRenWebApp miveRenWebApp = new miveRenWebApp();
				miveRenWebApp.DisplayText = list.WebUrl;
				miveRenWebApp.FullPathString = currentServer.path.ToString();
				WebAppVM webApp = new WebAppVM(miveRenWebApp);
				// This lookup uses the list's original WebUrl, which is why it must run before
				// that value is overwritten with siteUrl below.
				string siteTitle = new RallaVik.SharePoint.WebServices.DMF.WebsService(list.WebUrl).GetWeb(siteUrl).Attributes["Title"].Value;
				siteVM = new SiteVM(new miveRenSite(siteUrl, siteTitle), webApp);
				siteVM.Name = siteTitle;
			}
			catch (Exception ex)
			{
				// If the site lookup fails, the error is traced and the list node is returned with
				// no parent.
				DMFUtilities.Trace.WriteError(ex);
			}
			// This changes the caller's list object as well, not a copy.
			list.WebUrl = siteUrl;
			ListVM listVM = new ListVM(list) { LastAccessed = lastAccessed };
			if (siteVM != null)
			{
				listVM.Parent = siteVM;
				// The site node is stripped of its children and its own parent, so the stored
				// recent entry carries only list and site.
				listVM.Parent.Children?.Clear();
				listVM.Parent.Parent = null;
			}
			return listVM;
		}

		/// <summary>
		/// Same trimming as the list builder, but no LastAccessed is set on the document set node.
		/// </summary>
		private DocumentSetVM GetNewRecentLocationDocumentSetVM(miveRenFolder miveRenFolder, ListVM listVM, miveRenList list)
		{
			DocumentSetVM documentSetVM = new DocumentSetVM(miveRenFolder)
			{
				List = list,
				Parent = listVM
			};
			if (documentSetVM.Parent != null)
			{
				documentSetVM.Parent.Children?.Clear();
				documentSetVM.Parent.Parent = null;
			}
			return documentSetVM;
		}

		private FolderVM GetNewRecentLocationFolderVM(miveRenFolder miveRenFolder, ListVM listVM, miveRenList list, DateTime lastAccessed)
		{
			FolderVM folderVM = new FolderVM(miveRenFolder);
			folderVM.List = list;
			folderVM.Parent = listVM;
			folderVM.LastAccessed = lastAccessed;
			if (folderVM.Parent != null)
			{
				folderVM.Parent.Children?.Clear();
				folderVM.Parent.Parent = null;
			}
			return folderVM;
		}

		/// <summary>
		/// Looks up an existing recent entry by path, ignoring URL encoding and letter case. It
		/// refreshes that entry's site URL and time and moves it to the front. An unknown path
		/// changes nothing, and this method neither caches nor publishes.
		/// </summary>
		private void UpdateRecentLocation(string path, DateTime lastAccessed, string sitePath)
		{
			RecentLocationsVM recentLocationsVM = GetRecents().GetRecentLocationsVM();
			TreeItemVM treeItemVM = recentLocationsVM.RecentLocations.FirstOrDefault((TreeItemVM i) => HttpUtility.UrlDecode(i.Path).ToUpper() == HttpUtility.UrlDecode(path).ToUpper());
			if (treeItemVM != null)
			{
				treeItemVM.Parent?.Children?.Clear();
				if (treeItemVM.Parent?.Parent != null)
				{
					treeItemVM.Parent.Parent = null;
				}
				treeItemVM.WebUrl = sitePath;
				treeItemVM.LastAccessed = lastAccessed;
				recentLocationsVM.RecentLocations.Move(recentLocationsVM.RecentLocations.IndexOf(treeItemVM), 0);
			}
		}

		private void DeleteRecentLocation(TreeItemVM recentLocationToDelete)
		{
			RecentRootVM recents = GetRecents();
			ObservableCollection<TreeItemVM> recentLocations = recents.GetRecentLocationsVM().RecentLocations;
			DeleteRecentLocation(recents, recentLocations, recentLocationToDelete);
		}

		/// <summary>
		/// Returns without any effect when an argument is null or the entry is not in the
		/// collection. Otherwise it removes the entry, caches the recents and publishes the
		/// deletion once per entry.
		/// </summary>
		private void DeleteRecentLocation(RecentRootVM recData, ICollection<TreeItemVM> recentLocations, TreeItemVM recentLocationToDelete)
		{
			if (recData == null || recentLocationToDelete == null || recentLocations == null || !recentLocations.Contains(recentLocationToDelete))
			{
				return;
			}
			recentLocations.Remove(recentLocationToDelete);
			UpdateCache("Recents", recData);
			ProcessCallbacks(LocalServiceCallbackSubscribers, delegate(IMessageCallbacks callback)
			{
				callback.PublishDeleteRecentLocation(recentLocationToDelete);
			});
		}

		/// <summary>
		/// Each entry is deleted, cached and published on its own, so deleting n entries causes n
		/// cache writes and n callbacks.
		/// </summary>
		private void DeleteRecentLocations(RecentRootVM recData, IList<TreeItemVM> recentLocationsToDelete)
		{
			ObservableCollection<TreeItemVM> recentLocations = recData.GetRecentLocationsVM().RecentLocations;
			foreach (TreeItemVM recentLocationToDelete in recentLocationsToDelete)
			{
				DeleteRecentLocation(recData, recentLocations, recentLocationToDelete);
			}
		}

		public void SaveLastSearch(SearchVM rec)
		{
			Task.Run(delegate
			{
				try
				{
					// The passed search itself is changed: its refiner filters are cleared and
					// every refiner is collapsed before it is cached under "LastSearch" and
					// persisted.
					rec.Mask.RefinerList.ClearRefinerFilters();
					foreach (Refiner refiner in rec.Mask.RefinerList.Refiners)
					{
						refiner.IsExpanded = false;
					}
					LocalServiceCache.Default.Set("LastSearch", rec, null);
					PersistLastSearch();
				}
				catch (Exception ex)
				{
					DMFUtilities.Trace.WriteError(ex);
				}
			});
		}

		public void AddRecentSearch(SearchVM rec)
		{
			Task.Run(delegate
			{
				RecentRootVM recents = GetRecents();
				SearchVM[] recentSearches = recents.RecentSearches;
				// An entry equal to rec is already stored, so nothing is cached or published.
				if (recentSearches != null && recentSearches.Contains(rec))
				{
					return;
				}
				List<SearchVM> searches = ((recentSearches == null) ? new List<SearchVM>() : recentSearches.ToList());
				// A stored search with an equal mask is replaced only when rec is newer. If it is
				// not newer, the list stays the same but is still cached and published.
				if (searches.Any() && searches.Select((SearchVM s) => s.Mask).Contains(rec.Mask))
				{
					int matchIndex = searches.Select((SearchVM s) => s.Mask).ToList().IndexOf(rec.Mask);
					if (searches[matchIndex].LastAccessed < rec.LastAccessed)
					{
						searches.RemoveAt(matchIndex);
						searches.Insert(0, rec);
					}
				}
				else
				{
					searches.Insert(0, rec);
					// New searches go to the front, so the entry dropped at index 100 is the last
					// one. For example, 100 stored searches plus one new one makes 101, and the
					// oldest is then removed.
					if (searches.Count() > 100)
					{
						searches.RemoveAt(100);
					}
				}
				recents.RecentSearches = searches.ToArray();
				UpdateCache("Recents", recents);
				ProcessCallbacks(LocalServiceCallbackSubscribers, delegate(IMessageCallbacks callback)
				{
					callback.PublishSearchUpdated(rec);
				});
			});
		}

		public void DeleteRecentSearch(SearchVM rec)
		{
			Task.Run(delegate
			{
				RecentRootVM recents = GetRecents();
				List<SearchVM> searches = ((recents.RecentSearches == null) ? new List<SearchVM>() : recents.RecentSearches.ToList());
				Guid maskId = rec.MaskId;
				Guid folderId = rec.FolderId;
				Guid listId = rec.ListId;
				// Setting the start value one above the count makes the loop run at least once
				// when the list is not empty.
				int previousCount = searches.Count + 1;
				// Each pass removes either rec itself, which ends the loop, or the first entry
				// with the same mask, folder and list IDs. The loop stops when a pass removes
				// nothing. Example: three entries, two with matching IDs, none equal to rec.
				// Passes remove one each (3 to 2, 2 to 1), and the third pass leaves 1, equal to
				// previousCount, so the loop ends.
				while (searches.Count > 0 && searches.Count != previousCount)
				{
					previousCount = searches.Count;
					if (searches.Contains(rec))
					{
						searches.Remove(rec);
						break;
					}
					for (int i = 0; i < searches.Count; i++)
					{
						if (searches[i].MaskId == maskId && searches[i].FolderId == folderId && searches[i].ListId == listId)
						{
							searches.Remove(searches[i]);
							break;
						}
					}
				}
				recents.RecentSearches = searches.ToArray();
				// The recents timestamp is updated here, unlike in AddRecentSearch.
				recents.LastAccessed = DateTime.Now;
				UpdateCache("Recents", recents);
				ProcessCallbacks(LocalServiceCallbackSubscribers, delegate(IMessageCallbacks callback)
				{
					callback.PublishDeleteRecentSearch(rec);
				});
			});
		}

		/// <summary>
		/// Each of these three methods hands the change to FavoriteSyncManager and returns its
		/// result through FavouritesChanged.
		/// </summary>
		public async Task<bool> AddFavoriteItemOrGroupAsync(TreeItemVM parentNode, TreeItemVM itemToAdd)
		{
			return FavouritesChanged(await FavoriteSyncManager.AddFavoriteItemOrGroupAsync(parentNode, itemToAdd));
		}

		public async Task<bool> RemoveFavoriteItemOrGroupAsync(TreeItemVM parentNode, TreeItemVM itemToRemove)
		{
			return FavouritesChanged(await FavoriteSyncManager.RemoveFavoriteItemOrGroupAsync(parentNode, itemToRemove));
		}

		public async Task<bool> RenameFavoriteItemOrGroupAsync(TreeItemVM parentNode, TreeItemVM itemToRename, string newName)
		{
			return FavouritesChanged(await FavoriteSyncManager.RenameFavoriteItemOrGroupAsync(parentNode, itemToRename, newName));
		}

		/// <summary>After a change the cached tree is read again from the synchronized favourites and the subscribers are told.</summary>
		private bool FavouritesChanged(bool changed)
		{
			if (changed)
			{
				GetFavorites(true);
				OnPublishFavouriteUpdates();
			}
			return changed;
		}

		public void UpdateFavorites(FavouriteRootVM favData, bool forceSave)
		{
			Task.Run(delegate
			{
				DateTime? registryLastAccessed = null;
				// The registry timestamp stays null when the Favourites key is missing or its
				// LastAccessed value is not a DateTime.
				if (Microsoft.Win32.Registry.CurrentUser.OpenSubKey(DMFUtilities.RegistryLocations.softwareRoot)?.OpenSubKey("Favourites") != null)
				{
					registryLastAccessed = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(DMFUtilities.RegistryLocations.softwareRoot).OpenSubKey("Favourites").GetValue("LastAccessed") as DateTime?;
				}
				// The passed data is discarded and favourites are reloaded when a save is forced,
				// when no data was given, when the registry has no timestamp, or when the cache
				// already holds favourites and the registry time is later than the data's.
				if (forceSave || favData == null || registryLastAccessed == null || (LocalServiceCache.Default.Contains("Favourites") && registryLastAccessed.HasValue && registryLastAccessed > favData.LastAccessed))
				{
					favData = GetFavourites();
				}
				// Only groups are sorted. The order of the root's direct children is left as it
				// is.
				foreach (TreeItemVM childNode in favData.Children)
				{
					if (childNode is FavouriteGroupVM)
					{
						recurseFavouriteGroupVMOrder((FavouriteGroupVM)childNode);
					}
				}
				UpdateCache("Favourites", favData);
				ProcessCallbacks(LocalServiceCallbackSubscribers, delegate(IMessageCallbacks callback)
				{
					callback.PublishFavourites(favData, forceSave);
				});
			});
		}

		/// <summary>
		/// Puts subgroups first and then other items, each sorted by name, working down through all
		/// nested groups.
		/// </summary>
		private void recurseFavouriteGroupVMOrder(FavouriteGroupVM parentFavGroupVM)
		{
			try
			{
				List<TreeItemVM> groups = (from c in parentFavGroupVM.Children
					where c is FavouriteGroupVM
					select c into f
					orderby f.Name
					select f).ToList();
				List<TreeItemVM> items = (from c in parentFavGroupVM.Children
					where !(c is FavouriteGroupVM)
					orderby c.Name
					select c).ToList();
				if (groups == null)
				{
					groups = new List<TreeItemVM>();
				}
				else
				{
					foreach (TreeItemVM item in groups)
					{
						recurseFavouriteGroupVMOrder(item as FavouriteGroupVM);
					}
				}
				if (items == null)
				{
					items = new List<TreeItemVM>();
				}
				groups.AddRange(items);
				// The collection is rebuilt only when the order actually changed, which avoids
				// clearing and re-adding identical children.
				if (!parentFavGroupVM.Children.ToList().SequenceEqual(groups))
				{
					parentFavGroupVM.Children.Clear();
					groups.ForEach(delegate(TreeItemVM c)
					{
						parentFavGroupVM.Children.Add(c);
					});
				}
			}
			catch (Exception)
			{
				// Errors are traced with the group's name and are not rethrown, so the caller goes
				// on to the next node.
				DMFUtilities.Trace.WriteError($"Failed to sort Favourites node {parentFavGroupVM.Name}");
			}
		}

		public void UpdateQat(string state, Guid instanceId)
		{
			Task.Run(delegate
			{
				try
				{
					// A null or empty state removes the cached entry. Subscribers then receive an
					// empty string rather than null.
					if (!string.IsNullOrEmpty(state))
					{
						LocalServiceCache.Default.Set("Qat", state, null);
					}
					else
					{
						state = string.Empty;
						LocalServiceCache.Default.Remove("Qat");
					}
					ProcessCallbacks(LocalServiceCallbackSubscribers, delegate(IMessageCallbacks callback)
					{
						callback.PublishQatUpdated(state, instanceId);
					});
					// Subscribers are notified before the QAT is persisted.
					PersistQAT();
				}
				catch (Exception ex)
				{
					DMFUtilities.Trace.WriteError(ex.ToString());
				}
			});
		}

		public IDMFItemsCollection GetRecycleBinItems(RecycledItemFilter filter)
		{
			return GetRecycleBinItems(filter, "");
		}

		/// <summary>
		/// Reads one page of recycle bin items for the filter's location and returns them, with
		/// paging, date formats and the raw XML, in a new collection.
		/// </summary>
		private IDMFItemsCollection GetRecycleBinItems(RecycledItemFilter filter, string lastchangetoken)
		{
			try
			{
				DMFUtilities.DMFLanguageCentre.SetLanguageForCurrentThread();
				DMFServiceWrapper dmfServiceWrapper = new DMFServiceWrapper(filter.Location.OriginalString);
				IDMFItemsCollection itemsCollection = new DMFItemsCollection();
				string[] changeTokenParts = new string[5] { "1;3;", null, null, null, null };
				Guid siteId = filter.SiteId;
				changeTokenParts[1] = siteId.ToString();
				changeTokenParts[2] = ";";
				changeTokenParts[3] = DateTime.Now.Ticks.ToString();
				changeTokenParts[4] = ";-1";
				// The token is built as "1;3;" + site ID + ";" + current ticks + ";-1". For
				// example, a site with ID g at ticks t gives "1;3;g;t;-1".
				itemsCollection.ChangeToken = string.Concat(changeTokenParts);
				string recycleBinXml = string.Empty;
				filter.PageInfo = filter.PageInfo ?? string.Empty;
				// The location, or WebAppUrl when one is given, must share scheme, host and port
				// with a registered server, ignoring letter case. Otherwise the catch below turns
				// the exception into an InvalidServerFault.
				if (GetServers().Where((Server srv) => srv.path.GetLeftPart(UriPartial.Authority).ToLowerInvariant() == filter.Location.GetLeftPart(UriPartial.Authority).ToLowerInvariant() || (!string.IsNullOrWhiteSpace(filter.WebAppUrl) && srv.path.GetLeftPart(UriPartial.Authority).ToLowerInvariant() == new Uri(filter.WebAppUrl).GetLeftPart(UriPartial.Authority).ToLowerInvariant())).Count() == 0)
				{
					throw new Exception("Server does not exist");
				}
				string recycleBinView = string.Empty;
				// A missing view name or the localized recycle bin name maps to "RecycleBin". Any
				// other name that is not one of the two stage names leaves the view empty.
				if (string.IsNullOrEmpty(filter.ViewName) || filter.ViewName == DMFUtilities.DMFLanguageCentre._RecycleBin())
				{
					recycleBinView = "RecycleBin";
				}
				else if (filter.ViewName == DMFUtilities.DMFLanguageCentre._FirstStageRecycleBinItems())
				{
					recycleBinView = "FirstStageRecycleBin";
				}
				else if (filter.ViewName == DMFUtilities.DMFLanguageCentre._SecondStageRecycleBinItems())
				{
					recycleBinView = "SecondStageRecycleBin";
				}
				// Lite servers get an empty page without any recycle bin call.
				if (RallaVik.DMF.LocalService.Utilities.ServiceUtils.IsLiteServer(DMFUtilities.DMFStringProcessing.GetPathAuthority(filter.WebAppUrl)))
				{
					itemsCollection.ItemsCollection.Clear();
					return itemsCollection;
				}
				recycleBinXml = dmfServiceWrapper.GetRecycleBinItems(filter.Location.OriginalString, filter.PageSize.ToString(), filter.PageInfo.ToString(), filter.OrderBy.ToString(), filter.SortAscending.ToString(), recycleBinView);
				// Threshold messages and the disabled message arrive in the response text and are
				// raised as exceptions carrying that text.
				if (RallaVik.DMF.WPFExtensions.Utilities.StringResourceUtility.IsListViewThresholdException(recycleBinXml))
				{
					throw new Exception(recycleBinXml);
				}
				if (recycleBinXml.Contains("Recycle Bin is disabled"))
				{
					throw new Exception(recycleBinXml);
				}
				// Dates in each item are interpreted with the culture of the location on the
				// server registered for WebAppUrl.
				int lcid = filter.Location.OriginalString.GetCultureInfo(DMFUtilities.ServerCollection.Current[filter.WebAppUrl]).LCID;
				if (!string.IsNullOrEmpty(recycleBinXml))
				{
					new XmlDocument().LoadXml(recycleBinXml);
					new XmlDocument().LoadXml(recycleBinXml);
					XDocument xDocument = XDocument.Parse(recycleBinXml);
					_ = new RecycleBinVM();
					XElement itemsElement = xDocument.Descendants("items").FirstOrDefault();
					foreach (XElement item in itemsElement.Descendants("item"))
					{
						// Every listed attribute of an item is copied under its own name, and the
						// LCID is added as a string.
						RecycledFileItem recycledFileItem = new RecycledFileItem(new Dictionary<string, string>
						{
							{
								"authoremail",
								item.Attribute("authoremail").Value
							},
							{
								"authorname",
								item.Attribute("authorname").Value
							},
							{
								"deletedby",
								item.Attribute("deletedby").Value
							},
							{
								"deletedbyemail",
								item.Attribute("deletedbyemail").Value
							},
							{
								"deletedbyid",
								item.Attribute("deletedbyid").Value
							},
							{
								"deletedbyname",
								item.Attribute("deletedbyname").Value
							},
							{
								"deleteddate",
								item.Attribute("deleteddate").Value
							},
							{
								"dirname",
								item.Attribute("dirname").Value
							},
							{
								"id",
								item.Attribute("id").Value
							},
							{
								"imageurl",
								item.Attribute("imageurl").Value
							},
							{
								"itemstate",
								item.Attribute("itemstate").Value
							},
							{
								"itemtype",
								item.Attribute("itemtype").Value
							},
							{
								"leafname",
								item.Attribute("leafname").Value
							},
							{
								"size",
								item.Attribute("size").Value
							},
							{
								"title",
								item.Attribute("title").Value
							},
							{
								"lcid",
								lcid.ToString()
							}
						}, lcid);
						itemsCollection.ItemsCollection.Add(recycledFileItem);
					}
					if (itemsElement.Attribute("datetimeformat") != null)
					{
						itemsCollection.DateTimeFormat = itemsElement.Attribute("datetimeformat").Value;
					}
					if (itemsElement.Attribute("dateonlyformat") != null)
					{
						itemsCollection.DateOnlyFormat = itemsElement.Attribute("dateonlyformat").Value;
					}
					// An absent or empty next-page attribute becomes an empty string.
					if (itemsElement.Attribute("nextpageinfo") != null && !string.IsNullOrEmpty(itemsElement.Attribute("nextpageinfo").Value))
					{
						itemsCollection.nextPageInfo = itemsElement.Attribute("nextpageinfo").Value;
					}
					else
					{
						itemsCollection.nextPageInfo = string.Empty;
					}
					itemsCollection.ViewName = filter.ViewName;
					itemsCollection.ListSchema = recycleBinXml;
					itemsCollection.CorrelationId = filter.CorrelationId;
					// A non-null token starts PublishRecycleBinItemsAsync without waiting for it.
					// Both branches return the same collection.
					if (lastchangetoken != null)
					{
						_ = PublishRecycleBinItemsAsync(filter, null);
						return itemsCollection;
					}
					return itemsCollection;
				}
				// An empty response gives an empty page.
				itemsCollection.ItemsCollection.Clear();
				return itemsCollection;
			}
			catch (Exception ex)
			{
				// The error balloon is shown for every failure, including the missing-server case.
				LocalServiceApplication.Current.TrayApp.NotifyIcon.ShowBalloonTip(10000, DMFUtilities.DMFLanguageCentre._UnexpectedError(), DMFUtilities.DMFLanguageCentre._UnexpectedErrorOccurred(), System.Windows.Forms.ToolTipIcon.Error);
				if (ex.Message.StartsWith("Server does not exist"))
				{
					// The current UI culture is saved before the localized reason text is created
					// and written back afterwards.
					CultureInfo currentUICulture = Thread.CurrentThread.CurrentUICulture;
					FaultReasonText reason = new FaultReasonText(DMFUtilities.DMFLanguageCentre._ServerNotInRegistry(), Thread.CurrentThread.CurrentUICulture);
					Thread.CurrentThread.CurrentUICulture = currentUICulture;
					// The fault carries the localized message and the authority of the requested
					// location.
					throw new FaultException<InvalidServerFault>(new InvalidServerFault(DMFUtilities.DMFLanguageCentre._ServerNotInRegistry(), DMFUtilities.DMFStringProcessing.GetPathAuthority(filter.Location.OriginalString)), new FaultReason(reason));
				}
				// Any other failure is passed on to the caller after the balloon is shown.
				throw ex;
			}
		}
	}
}
