using System;
using System.Collections.Generic;
using System.Runtime.Caching;
using System.Threading.Tasks;
using System.Xml;
using RallaVik.DMF.Cache;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.Types;
using System.Web;
using System.Linq;

namespace RallaVik.DMF.ServiceProxy.Cache
{
	public class ListItemCache : CacheBase
	{
		public delegate void ItemLoadedEventHandler(object sender, ItemLoadedEventArgs e);

		/// <summary>
		/// Occurs when an item is loaded
		/// </summary>
		public event ItemLoadedEventHandler ItemLoaded;


		#region Construction

		public ListItemCache()
		{
		}

		#endregion

		/// <summary>
		/// No policy is set against the cached item in AddOrGetExisting method
		/// </summary>
		protected override CacheItemPolicy GetDefaultCacheItemPolicy()
		{
			return new CacheItemPolicy() { SlidingExpiration = TimeSpan.FromMinutes(5) };
		}

		/// <summary>
		/// Items are stored under their dictionary keys, which GetListItem later looks up as raw,
		/// decoded or lowercased URIs.
		/// </summary>
		public void AddItems(IDictionary<string, miveRenListItem> items)
		{
			if (items == null)
			{
				return;
			}

			foreach (var item in items)
			{
				Set(item.Key, item.Value, null);
			}
		}

		/// <summary>
		/// The load runs on the thread pool; exceptions surface only through the returned task.
		/// </summary>
		public Task LoadAndAddItemsAsync(string weburl, Dictionary<string, string> files, string listId, Server server)
		{
			return Task.Run(() => LoadListItems(weburl, files, listId, server));
		}

		private void LoadListItems(string weburl, Dictionary<string, string> files, string listId, Server server)
		{
			Dictionary<string, miveRenListItem> items = null;


			// A null IsLite counts as not lite.
			if (server.IsLite ?? false)
			{
				items = GetLiteListItemsByPath(weburl, files, server, new Guid(listId));
			}
			else
				items = GetListItemsByPath(weburl, files, listId, server);


			if (items != null)
			{
				foreach (var listItem in items)
				{
					Set(listItem.Key, listItem.Value, null);
				}
			}
		}

		/// <summary>
		/// Three lookups are tried in order: the URI as given, URL-decoded, then decoded and
		/// lowercased, since items may be stored under any of these forms.
		/// </summary>
		public miveRenListItem GetListItem(string uri)
		{
			miveRenListItem item = Get<miveRenListItem>(uri);
			
			if(item == null) // if not found try again after decoding it (for ? and < in URl)
			{
				item = Get<miveRenListItem>(HttpUtility.UrlDecode(uri));

				if (item == null)	// if no item, try lowercasing the URL as well
				{
					item = Get<miveRenListItem>(HttpUtility.UrlDecode(uri).ToLowerInvariant());
				}
			}


			return item;
		}
		
		/// <summary>
		/// Lite version: retrieves the list items one file at a time, raising ItemLoaded for each file
		/// </summary>
		private Dictionary<string, miveRenListItem> GetLiteListItemsByPath(string weburl, Dictionary<string, string> files, Server server, Guid listid)
		{
			Dictionary<string, miveRenListItem> items = new Dictionary<string, miveRenListItem>();
			
			DMFServiceClient client = new DMFServiceClient(weburl, server);			
			
			// One service call per file; ItemLoaded is raised for every file, even when no item
			// comes back.
			foreach (var doc in files)
			{
				miveRenListItem item =  miveRenListItem.CreateFromLiteValues(client.GetLiteListItemValuesFromPath(weburl, doc.Key, listid)); // this gets a list item from a dendron.webservice if it exists
				ItemLoaded?.Invoke(this, new ItemLoadedEventArgs(doc.Value));

				if (item != null)
				{
					// it's not easy to determine whether this item is content or not, so we'll just
					// look for the full path from the list of docs provided. If found, we'll use it.

					Uri itemUri = new Uri(item.EncodedAbsUrl);

					// The item is keyed by its decoded, lowercased absolute URL, unless a
					// requested file path matches it ignoring case, in which case the caller's
					// spelling is used so lookups by that path succeed.
					string fullFilePath = HttpUtility.UrlDecode(itemUri.OriginalString).ToLowerInvariant();

					if (files.Keys.FirstOrDefault(a => a.ToLowerInvariant() == fullFilePath.ToLowerInvariant()) != null)
					{
						fullFilePath = files.Keys.FirstOrDefault(a => a.ToLowerInvariant() == fullFilePath.ToLowerInvariant());
					}

					// If two items map to the same path, the first one is kept.
					if(!items.ContainsKey(fullFilePath))
						items.Add(fullFilePath, item);
				}
			}

			return items;
		}

		private static Dictionary<string, miveRenListItem> GetListItemsByPath(string weburl, Dictionary<string, string> files, string listId, Server server)
		{
			return GetListItemsFromService(new DMFServiceClient(weburl, server), weburl, files, listId, server);
		}

		/// <summary>
		/// Retrieves list items from a Service
		/// </summary>
		public static Dictionary<string, miveRenListItem> GetListItemsFromService(DMFServiceClient service, string webUrl,
			Dictionary<string, string> files, string listId, Server server)
		{
			Dictionary<string, miveRenListItem> items = new Dictionary<string, miveRenListItem>();
			XmlNode listItemsNode = null;

			if (server.IsLite ?? false)
			{
				var liteValues = service.GetLiteListItemsValuesFromPath(webUrl, files, listId);

				foreach (var doc in liteValues)
				{
					miveRenListItem item = miveRenListItem.CreateFromLiteValues(doc); // this gets a list item from a dendron.webservice if it exists

					if (item != null)
					{
						// it's not easy to determine whether this item is content or not, so we'll just
						// look for the full path from the list of docs provided. If found, we'll use it.

						Uri itemUri = new Uri(item.EncodedAbsUrl);

						string fullFilePath = HttpUtility.UrlDecode(itemUri.OriginalString).ToLowerInvariant();

						if (files.Keys.FirstOrDefault(a => a.ToLowerInvariant() == fullFilePath.ToLowerInvariant()) != null)
						{
							fullFilePath = files.Keys.FirstOrDefault(a => a.ToLowerInvariant() == fullFilePath.ToLowerInvariant());
						}

						if (!items.ContainsKey(fullFilePath))
							items.Add(fullFilePath, item);
					}
				}


				return items;
					
			}

			try
			{
				listItemsNode = service.GetListItemsFromPath(webUrl, files, listId);
			}
			catch
			{
				// A service failure or a "not found" reply returns null, which makes LoadListItems
				// add nothing.
				return null;
			}
			
			if (listItemsNode == null || (listItemsNode.OuterXml.StartsWith("<notfound") && listItemsNode.OuterXml.Contains("not found")))
			{
				return null;
			}

			foreach (XmlNode listItemNode in listItemsNode.ChildNodes)
			{
				// Notfound and error child nodes are skipped one at a time, so the remaining
				// items are still returned.
				if (listItemNode != null &&
					!listItemNode.OuterXml.StartsWith("<notfound") && !listItemNode.OuterXml.StartsWith("<error"))
				{
					miveRenListItem item = miveRenListItem.CreateFromXML(listItemNode);

					if (item != null)
					{
						// it's not easy to determine whether this item is content or not, so we'll just
						// look for the full path from the list of docs provided. If found, we'll use it.

						Uri itemUri = new Uri(item.EncodedAbsUrl);

						string fullFilePath = HttpUtility.UrlDecode(itemUri.OriginalString).ToLowerInvariant();

						if (files.Keys.FirstOrDefault(a => a.ToLowerInvariant() == fullFilePath.ToLowerInvariant()) != null)
						{
							fullFilePath = files.Keys.FirstOrDefault(a => a.ToLowerInvariant() == fullFilePath.ToLowerInvariant());
						}

						if (!items.ContainsKey(fullFilePath))
							items.Add(fullFilePath, item);
					}
				}
			}
			return items;
		}
	}

	public class ItemLoadedEventArgs : EventArgs
	{
		public string FileName { get; set; }

		public ItemLoadedEventArgs(string filename)
		{
			FileName = filename;
		}
	}
}
