/*
 * Turns a search hit or a visited URL into a tree view-model for the favourites tree or the
 * recent-locations list. Both paths fetch list details for the URL, from a lite server through
 * LiteServerUtils or from other servers through DMFServiceWrapper. They parse the XML `list`
 * element into miveRen list, folder or web artifacts and wrap those in ListVM, FolderVM,
 * DocumentSetVM or WebVM objects. AddRecentLocation inserts its result at the head of the recent
 * locations and then notifies every subscribed callback. UpdateCache stores or evicts a view-model
 * in LocalServiceCache under a caller-chosen key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.ServiceModel;
using System.IO;
using System.Diagnostics;
using System.Globalization;
using System.Net;
using System.Net.NetworkInformation;
using System.Runtime.Serialization.Json;
using System.Web;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.ServiceTypes.Exceptions;

using System.Runtime.Caching;
using System.Collections.Concurrent;
using System.Windows;
using System.Linq.Expressions;
using System.ComponentModel;
using System.Xml.Linq;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
using RallaVik.DMF.Outlook.Rules;
using System.ServiceModel.Channels;

using System.Net.Http.Headers;

namespace RallaVik.DMF.LocalService.Service
{
	public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
	{
		/// <summary>
		/// Chooses a branch on the result type and returns the built item, or null when the type
		/// matches no branch (for example a Web result on a 2010 server) or when any step throws.
		/// Errors are logged and never passed to the caller.
		/// </summary>
		public TreeItemVM CreateSearchSiteTreeFavouriteItemVM(SiteSearchResult siteSearchResult, string site, Server currentServer)
		{
			TreeItemVM treeItemVM = null;
			XmlNode node = null;
			SiteVM parent = null;
			try
			{
				string siteSearchResultUrl = siteSearchResult.URL;
				// webURL is used both to pick the lite or server route and as the web address of
				// every artifact built below.
				string webURL = GetWebUrlFromUrl(siteSearchResultUrl);
				if (siteSearchResult.Type == ResultType.List)
				{
					// This inner try only protects building the parent SiteVM. If the web lookup
					// fails, the list is still built without a parent, but if fetching node
					// failed, the reads of node below throw and the outer catch returns null.
					try
					{
						if (!string.IsNullOrEmpty(webURL) && Convert.ToBoolean(currentServer.IsLite))
						{
							node = LiteServerUtils.GetListDetailsFromLiteURL(webURL, siteSearchResultUrl);
						}
						else
						{
							node = new DMFServiceWrapper(webURL, currentServer, 1).GetListDetailsFromURL(siteSearchResult.URL);
						}
						WebAppVM webAppVM = new WebAppVM(new miveRenWebApp()
						{
							DisplayText = webURL,
							FullPathString = currentServer.path.ToString()
						});
						// The web is fetched through the base WebsService type, with slashes
						// trimmed from both ends of webURL, and its Title attribute becomes the
						// parent site's display name.
						XmlNode web = ((RallaVik.SharePoint.WebServices.Core.WebsService)new RallaVik.SharePoint.WebServices.DMF.WebsService(webURL)).GetWeb(webURL?.Trim(new char[1]
					{
						'/'
					}));
						parent = new SiteVM(new miveRenSite(new Uri(webURL), web.Attributes["Title"].Value, 1L, 0, null, null, Convert.ToBoolean(currentServer.IsLite)), webAppVM);
					}
					catch (Exception ex)
					{
						DMFUtilities.Trace.WriteError(ex.ToString());
					}
					// Every list field below comes from the attributes of the first `list` element
					// in the returned XML. The name, id, siteid and webid attributes are required,
					// and a missing one makes the method return null.
					XmlAttributeCollection attributes = node.SelectSingleNode("//list").Attributes;
					miveRenList serverArtifact = (bool)currentServer.IsLite ? (miveRenList)new miveRenLiteList() : new miveRenList();
					serverArtifact.DisplayText = attributes.GetNamedItem("name").Value;
					serverArtifact.Description = (attributes.GetNamedItem("description") != null) ? attributes.GetNamedItem("description").Value : string.Empty;
					serverArtifact.FullPathString = siteSearchResultUrl;
					serverArtifact.ID = new Guid(attributes.GetNamedItem("id").Value);
					serverArtifact.SiteID = new Guid(attributes.GetNamedItem("siteid").Value);
					serverArtifact.WebID = new Guid(attributes.GetNamedItem("webid").Value);
					serverArtifact.WebUrl = webURL;
					// Lite servers never get a change token, even if the attribute is present.
					serverArtifact.ChangeToken = ((!(bool)currentServer.IsLite) && attributes.GetNamedItem("chtoken") != null) ? attributes.GetNamedItem("chtoken").Value : string.Empty;
					// Lite lists with a known web URL report one child without reading the
					// attribute. All other cases parse the `children` attribute as an Int32.
					serverArtifact.Children = (string.IsNullOrEmpty(webURL) || !Convert.ToBoolean(currentServer.IsLite)) ? Convert.ToInt32(node.SelectSingleNode("//list").Attributes.GetNamedItem("children").Value) : 1;
					ItemTypeUtils.SetMetadataNavigationFlags(node, serverArtifact);
					ListVM listVM = new ListVM(serverArtifact);
					listVM.WebUrl = serverArtifact.WebUrl;
					listVM.LastAccessed = DateTime.Now;
					if (parent != null)
					{
						listVM.Parent = parent;
					}
					// Clearing the parent's children and detaching the grandparent leaves the
					// favourite item with a single-level parent chain and no loaded siblings.
					if (listVM.Parent != null)
					{
						listVM.Parent.Children?.Clear();
					}
					if ((listVM.Parent != null) && (listVM.Parent.Parent != null))
					{
						listVM.Parent.Parent = null;
					}
					treeItemVM = listVM;
				}
				else if (siteSearchResult.Type == ResultType.Folder || siteSearchResult.Type == ResultType.DocSet)
				{
					// Folders and document sets share this branch. Both produce a folder artifact
					// plus a ListVM for its containing list, and the ISDocSet flag decides which
					// view-model wraps the folder.
					if (!string.IsNullOrEmpty(webURL) && Convert.ToBoolean(currentServer.IsLite))
					{
						node = LiteServerUtils.GetListDetailsFromLiteURL(webURL, siteSearchResultUrl);
					}
					else
					{
						node = new DMFServiceWrapper(webURL, currentServer, 1).GetListDetailsFromURL(siteSearchResult.URL);
					}
					miveRenFolder miveRenFolder = new miveRenFolder();
					miveRenFolder.WebID = new Guid(node.SelectSingleNode("//list").Attributes.GetNamedItem("webid").Value);
					miveRenFolder.SiteID = new Guid(node.SelectSingleNode("//list").Attributes.GetNamedItem("siteid").Value);
					miveRenFolder.ListID = new Guid(node.SelectSingleNode("//list").Attributes.GetNamedItem("id").Value);
					miveRenFolder.ListName = node.SelectSingleNode("//list").Attributes.GetNamedItem("name").Value;
					miveRenFolder.Description = (node.SelectSingleNode("//list").Attributes.GetNamedItem("description") != null) ? node.SelectSingleNode("//list").Attributes.GetNamedItem("description").Value : string.Empty;
					miveRenFolder.DefaultView = node.SelectSingleNode("//list").Attributes.GetNamedItem("defaultview").Value;
					miveRenFolder.FullPathString = siteSearchResultUrl;
					miveRenFolder.DisplayText = siteSearchResult.Title;
					// A missing hasdocumentsetcontenttype attribute means false. A present value
					// must parse with bool.Parse or the whole method returns null.
					miveRenFolder.HasDocumentSetContentType = ((node.SelectSingleNode("//list").Attributes.GetNamedItem("hasdocumentsetcontenttype") != null) ? bool.Parse(node.SelectSingleNode("//list").Attributes.GetNamedItem("hasdocumentsetcontenttype").Value) : false);
					if (!string.IsNullOrEmpty(webURL) && Convert.ToBoolean(currentServer.IsLite))
					{
						// On the lite route the doc-set flag and both identifiers come from
						// LiteServerUtils.GetFolder, and Children is left unset.
						miveRenFolder liteFolder = LiteServerUtils.GetFolder(webURL, miveRenFolder.ListID, siteSearchResultUrl);
						miveRenFolder.ISDocSet = liteFolder.ISDocSet;
						miveRenFolder.ID = liteFolder.ID;
						miveRenFolder.ItemId = liteFolder.ItemId;
					}
					else
					{
						XmlNode folderItemDetails = new DMFServiceWrapper(webURL, currentServer, 1).GetFolderItemDetails(siteSearchResultUrl);
						// ISDocSet is true only when ows_ContentTypeId begins with this prefix,
						// compared after upper-casing the value.
						miveRenFolder.ISDocSet = ((folderItemDetails.Attributes.GetNamedItem("ows_ContentTypeId") != null && folderItemDetails.Attributes.GetNamedItem("ows_ContentTypeId").Value.ToUpper().StartsWith("0X0120D5")) ? true : false);
						string folderChildCount = (folderItemDetails.Attributes.GetNamedItem("ows_FolderChildCount") != null) ? folderItemDetails.Attributes.GetNamedItem("ows_FolderChildCount").Value : "0";
						// The child count may come as a lookup pair. For example, "1;#4" splits on
						// '#' into "1;" and "4", giving 4. A plain "4" is converted directly, and
						// a missing attribute counts as 0.
						miveRenFolder.Children = (folderChildCount.Contains(";#") ? Convert.ToInt32(folderChildCount.Split('#')[1]) : Convert.ToInt32(folderChildCount));
						if (folderItemDetails.Attributes.GetNamedItem("ows_UniqueId") != null)
						{
							// As with the child count, a "12;#{guid}" value keeps only the text
							// after ";#" before parsing the Guid.
							miveRenFolder.ID = (folderItemDetails.Attributes.GetNamedItem("ows_UniqueId").Value.Contains(";#") ? new Guid(folderItemDetails.Attributes.GetNamedItem("ows_UniqueId").Value.Substring(folderItemDetails.Attributes.GetNamedItem("ows_UniqueId").Value.IndexOf(";#") + 2)) : new Guid(folderItemDetails.Attributes.GetNamedItem("ows_UniqueId").Value));
						}
						if (folderItemDetails.Attributes.GetNamedItem("ows_Id") != null)
						{
							miveRenFolder.ItemId = folderItemDetails.Attributes.GetNamedItem("ows_Id").Value;
						}
					}
					// The containing list is rebuilt from the same `list` attributes so that the
					// folder's parent ListVM carries the list's own identity and path.
					miveRenList folderList = (bool)currentServer.IsLite ? (miveRenList)new miveRenLiteList() : new miveRenList();
					folderList.DisplayText = node.SelectSingleNode("//list").Attributes.GetNamedItem("name").Value;
					folderList.Description = ((node.SelectSingleNode("//list").Attributes.GetNamedItem("description") != null) ? node.SelectSingleNode("//list").Attributes.GetNamedItem("description").Value : string.Empty);
					folderList.FullPathString = siteSearchResultUrl;
					folderList.ID = new Guid(node.SelectSingleNode("//list").Attributes.GetNamedItem("id").Value);
					folderList.SiteID = new Guid(node.SelectSingleNode("//list").Attributes.GetNamedItem("siteid").Value);
					folderList.WebID = new Guid(node.SelectSingleNode("//list").Attributes.GetNamedItem("webid").Value);
					folderList.WebUrl = webURL;
					folderList.Children = ((string.IsNullOrEmpty(webURL) || !Convert.ToBoolean(currentServer.IsLite)) ? Convert.ToInt32(node.SelectSingleNode("//list").Attributes.GetNamedItem("children").Value) : 1);
					ItemTypeUtils.SetMetadataNavigationFlags(node, folderList);
					ListVM folderListVM = new ListVM(folderList);
					folderListVM.LastAccessed = DateTime.Now;
					if (miveRenFolder.ISDocSet)
					{
						DocumentSetVM documentSetVM = new DocumentSetVM(miveRenFolder);
						documentSetVM.LastAccessed = DateTime.Now;
						// Any parent the constructor assigned has its children cleared and its own
						// parent detached before Parent is replaced by folderListVM.
						documentSetVM.Parent?.Children?.Clear();
						if (documentSetVM.Parent?.Parent != null)
						{
							documentSetVM.Parent.Parent = null;
						}
						documentSetVM.List = folderList;
						documentSetVM.Parent = folderListVM;
						treeItemVM = documentSetVM;
					}
					else
					{
						FolderVM folderVM = new FolderVM(miveRenFolder);
						folderVM.LastAccessed = DateTime.Now;
						folderVM.Parent?.Children?.Clear();
						if (folderVM.Parent?.Parent != null)
						{
							folderVM.Parent.Parent = null;
						}
						folderVM.List = folderList;
						folderVM.Parent = folderListVM;
						treeItemVM = folderVM;
					}
				}
				else if ((siteSearchResult.Type == ResultType.Site || siteSearchResult.Type == ResultType.Web) && !Convert.ToBoolean(currentServer.isServer2010))
				{
					// On servers other than 2010, both Site and Web results become a SiteVM built
					// from the URL. On 2010 servers a Site result falls through to the web branch
					// below.
					treeItemVM = SiteVM.CreateSiteVmFromWebUrl(siteSearchResult.URL);
					if (treeItemVM != null)
					{
						// A DummyVM is added as the node's only child. Lite webs and server webs
						// below are given the same placeholder.
						treeItemVM.Children.Add(new DummyVM());
					}
				}
				else if (siteSearchResult.Type == ResultType.Document || (siteSearchResult.Type == ResultType.Site && Convert.ToBoolean(currentServer.isServer2010)))
				{
					if (Convert.ToBoolean(currentServer.IsLite))
					{
						// For lite servers the web is read through the REST endpoint `_api/web`,
						// limited by $select to the fields used below. The response is loaded as
						// an XDocument.
						HttpWebResponse httpWebResponse = (HttpWebResponse)mvWebRequest.CreateGET(GetWebUrlFromUrl(siteSearchResult.URL).TrimEnd('/') + "/_api/web?$select=url,title,id,description,effectivebasepermissions", GetWebUrlFromUrl(siteSearchResult.URL).TrimEnd('/')).GetResponse();
						XDocument data = RequestHelper.LoadResponseXDocument(httpWebResponse.GetResponseStream(), null);
						// Each value is the first matching d-qualified element. If an element is
						// missing, FirstOrDefault yields null and the method returns null.
						string Title = data.Descendants(d + "Title").FirstOrDefault().Value;
						string webId = data.Descendants(d + "Id").FirstOrDefault().Value;
						string description = data.Descendants(d + "Description").FirstOrDefault().Value;
						string fullPath = new Uri(data.Descendants(d + "Url").FirstOrDefault().Value).AbsoluteUri;
						DMFUtilities.DMFStringProcessing.GetPathAuthority(data.Descendants(d + "Url").FirstOrDefault().Value);
						miveRenWeb liteWeb = new miveRenWeb();
						liteWeb.ID = new Guid(webId);
						liteWeb.SiteID = GetSiteCollectionId(fullPath);
						liteWeb.FullPathString = fullPath;
						liteWeb.DisplayText = Title;
						liteWeb.Description = description;
						liteWeb.Children = 1L;
						liteWeb.ChangeToken = string.Empty;
						liteWeb.SiteChangeToken = string.Empty;
						// Lite webs get every bit of the long range below the sign bit as their
						// effective permissions, and a fixed child count of 1.
						liteWeb.EffectiveBasePermissions = (SPBasePermissions)long.MaxValue;
						liteWeb.IsLite = true;
						WebVM webVM = new WebVM(liteWeb);
						webVM.Children.Add(new DummyVM());
						treeItemVM = webVM;
					}
					else
					{
						// Non-lite web details are requested through a wrapper rooted at the
						// server path, not at the web URL.
						XmlNode webDetailsFromURL = new DMFServiceWrapper(currentServer.path.OriginalString, currentServer, 1).GetWebDetailsFromURL(siteSearchResult.URL);
						long children = 0L;
						string changeToken = string.Empty;
						string siteChangeToken = string.Empty;
						SPBasePermissions effectivePermissions = 0L;
						string description = string.Empty;
						// Each optional attribute keeps its default (0 or empty) when it is absent
						// or empty. The webid, externalsiteid and nicesitename attributes are
						// required.
						if (webDetailsFromURL.Attributes.GetNamedItem("children") != null && webDetailsFromURL.Attributes.GetNamedItem("children").Value != "")
						{
							// The child count is parsed with the current culture's number format.
							children = long.Parse(webDetailsFromURL.Attributes.GetNamedItem("children").Value, NumberFormatInfo.CurrentInfo);
						}
						if (webDetailsFromURL.Attributes.GetNamedItem("chtoken") != null && webDetailsFromURL.Attributes.GetNamedItem("chtoken").Value != "")
						{
							changeToken = webDetailsFromURL.Attributes.GetNamedItem("chtoken").Value;
						}
						if (webDetailsFromURL.Attributes.GetNamedItem("sitecollectionchtoken") != null && webDetailsFromURL.Attributes.GetNamedItem("sitecollectionchtoken").Value != "")
						{
							siteChangeToken = webDetailsFromURL.Attributes.GetNamedItem("sitecollectionchtoken").Value;
						}
						if (webDetailsFromURL.Attributes.GetNamedItem("effectivepermissions") != null && webDetailsFromURL.Attributes.GetNamedItem("effectivepermissions").Value != "")
						{
							// The mask is parsed as an unsigned 64-bit value so the full range is
							// accepted, then reinterpreted as a long for the enum.
							effectivePermissions = (SPBasePermissions)(long)Convert.ToUInt64(webDetailsFromURL.Attributes.GetNamedItem("effectivepermissions").Value);
						}
						if (webDetailsFromURL.Attributes.GetNamedItem("description") != null && webDetailsFromURL.Attributes.GetNamedItem("description").Value != "")
						{
							description = webDetailsFromURL.Attributes.GetNamedItem("description").Value;
						}
						miveRenWeb serverWeb = new miveRenWeb();
						serverWeb.ID = new Guid(webDetailsFromURL.Attributes.GetNamedItem("webid").Value);
						serverWeb.SiteID = new Guid(webDetailsFromURL.Attributes.GetNamedItem("externalsiteid").Value);
						serverWeb.FullPathString = new Uri(siteSearchResult.URL).AbsoluteUri;
						serverWeb.DisplayText = webDetailsFromURL.Attributes.GetNamedItem("nicesitename").Value;
						serverWeb.Description = description;
						serverWeb.Children = children;
						serverWeb.ChangeToken = changeToken;
						serverWeb.SiteChangeToken = siteChangeToken;
						serverWeb.EffectiveBasePermissions = effectivePermissions;
						serverWeb.IsLite = Convert.ToBoolean(currentServer.IsLite);
						WebVM serverWebVM = new WebVM(serverWeb);
						serverWebVM.Children.Add(new DummyVM());
						treeItemVM = serverWebVM;
					}
				}
			}
			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError(ex.ToString());
				return null;
			}
			return treeItemVM;
		}

		/// <summary>
		/// A null view-model evicts the key instead of caching null, so readers never get a cached
		/// null entry. Non-null values are stored with no cache policy.
		/// </summary>
		private void UpdateCache(string key, TreeItemVM recData)
		{
			if (recData != null)
			{
				LocalServiceCache.Default.Set(key, recData, (CacheItemPolicy)null);
			}
			else
			{
				LocalServiceCache.Default.Remove(key);
			}
		}
		/// <summary>
		/// Names a recent location "&lt;list title&gt; - &lt;leaf&gt;", unless the URL lies below a
		/// first-level folder that is a document set. In that case that folder's name replaces the
		/// list title. For example, list "/sites/a/Docs" and URL "/sites/a/Docs/SetA/Sub" give
		/// "SetA - Sub" when SetA is a document set, else "&lt;title&gt; - Sub".
		/// </summary>
		public string GenerateRecentLocationName(string webUrl, string listUrl, string listTitle, string fullUrl)
		{
			var result = GetFirstLevelFolderName(listUrl, fullUrl);
			bool isSubFolder = result.isSubFolder;
			string firstLevelFolderName = result.firstLevelFolderName;
			string firstLevelFolderUrl = result.firstLevelFolderUrl;
			string leafName = DMFUtilities.UrlUtility.GetLeafName(fullUrl);
			string recentLocationName = listTitle + " - " + leafName;
			// The document-set check is a REST request, so it runs only when the URL is at least
			// two levels below the list.
			if (isSubFolder && SharePointRESTData.FolderIsDocumentSet(webUrl, firstLevelFolderUrl))
			{
				recentLocationName = firstLevelFolderName + " - " + leafName;
			}
			return recentLocationName;
		}

		/// <summary>
		/// Builds a list, folder or document-set view-model for fullUrl and puts it first in the
		/// recent locations. When loc is null, the collection from GetRecents is used. The recents
		/// root is read even when loc is supplied.
		/// </summary>
		public void AddRecentLocation(string fullUrl, string siteUrl, string serverUrl, DateTime lastAccessed, string folderName, Server currentServer, RecentLocationsVM loc = null)
		{
			RecentRootVM recentRootVM = this.GetRecents();
			RecentLocationsVM recentLocations = loc ?? recentRootVM.GetRecentLocationsVM();
			XmlNode listData = null;
			// The method does nothing when no server is known for the location (none of the user's
			// servers matched), when no web URL can be derived or, below, when the list details
			// cannot be fetched.
			if (currentServer == null) return;
			string webUrl = GetWebUrlFromUrl(fullUrl);
			if (string.IsNullOrEmpty(webUrl)) return;
			bool isLiteServer = currentServer.IsLiteServer;
			if (isLiteServer)
			{
				listData = LiteServerUtils.GetListDetailsFromLiteURL(webUrl, fullUrl);
			}
			else
			{
				listData = new DMFServiceWrapper(webUrl, currentServer, 1).GetListDetailsFromURL(fullUrl);
			}

			// The lite and server routes both give back list XML that is parsed the same way
			// below.
			if (listData == null) return;

			miveRenList miveRenList = this.GetmvSPListFromListData(serverUrl, isLiteServer, webUrl, listData);
			ItemTypeUtils.SetMetadataNavigationFlags(listData, miveRenList);

			TreeItemVM newRecentLocationVM = null;

			// The URL-decoded, lower-cased address is compared with the list's own path. Equal
			// means the list itself was visited, and anything else is treated as a folder or
			// document set inside it.
			if (HttpUtility.UrlDecode(fullUrl.ToLowerInvariant()) != miveRenList.FullPathString.ToLowerInvariant())
			{

				miveRenFolder miveRenFolder = this.GetmvSPFolderFromListData(currentServer, miveRenList, fullUrl);

				// WebUrl is replaced with siteUrl only after the folder was built. The folder's
				// display name was therefore generated with the web URL derived from fullUrl.
				miveRenList.WebUrl = siteUrl;
				ListVM parentListVM = new ListVM(miveRenList) { LastAccessed = lastAccessed };

				if (!miveRenFolder.ISDocSet)
				{
					newRecentLocationVM = GetNewRecentLocationFolderVM(miveRenFolder, parentListVM, miveRenList, lastAccessed);
				}
				else
				{
					newRecentLocationVM = GetNewRecentLocationDocumentSetVM(miveRenFolder, parentListVM, miveRenList);
				}
			}
			else
			{
				newRecentLocationVM = GetNewRecentLocationListVM(currentServer, siteUrl, miveRenList, lastAccessed);
			}

			// The Get-NewRecentLocation helpers may return null, in which case nothing is inserted
			// and no callback is raised.
			if (newRecentLocationVM == null) return;

			// Inserting at index 0 keeps the most recent location first.
			recentLocations.RecentLocations.Insert(0, newRecentLocationVM);

			//Publish Callbacks
			ProcessCallbacks(LocalDMFService.LocalServiceCallbackSubscribers,
				(callback) =>
				{
					// Each subscribed callback receives the same view-model instance that was
					// inserted.
					callback.PublishNewRecentLocation(newRecentLocationVM);
				}
			);
		}

		/// <summary>
		/// Always creates a plain miveRenList, even for lite servers, from the attributes of the
		/// first `list` element. The name, id, siteid and webid attributes are required, and
		/// `children` is also required when the server is not lite.
		/// </summary>
		private miveRenList GetmvSPListFromListData(string serverUrl, bool isLiteServer, string webUrl, XmlNode listData)
		{
			var result = new miveRenList();

			XmlAttributeCollection listAttributes = listData.SelectSingleNode("//list").Attributes;
			result.WebUrl = webUrl;
			result.DisplayText = listAttributes.GetNamedItem("name").Value;

			result.Description = string.Empty;
			XmlNode descriptionNode = listAttributes.GetNamedItem("description");
			if (descriptionNode != null)
			{
				result.Description = descriptionNode.Value;
			}

			XmlNode defaultViewNode = listAttributes.GetNamedItem("defaultview");
			if (defaultViewNode != null)
			{
				result.DefaultViewTitle = defaultViewNode.Value;
			}

			XmlNode hasDocumentSetContentTypeNode = listAttributes.GetNamedItem("hasdocumentsetcontenttype");
			if (hasDocumentSetContentTypeNode != null)
			{
				bool hasDocumentSetContentType;
				// An unparsable hasdocumentsetcontenttype value is ignored, leaving the property
				// at its default.
				if (bool.TryParse(hasDocumentSetContentTypeNode.Value, out hasDocumentSetContentType))
				{
					result.HasDocumentSetContentType = hasDocumentSetContentType;
				}
			}

			XmlNode serverRelativeUrlNode = listAttributes.GetNamedItem("serverrelativeurl");
			if (serverRelativeUrlNode != null && !string.IsNullOrEmpty(serverRelativeUrlNode.Value))
			{
				// The full path joins the server URL and the server-relative URL with exactly one
				// slash. For example, "…/" and "/sites/a/Docs" give "…/sites/a/Docs". Without that
				// attribute the path falls back to the web URL plus the list's display name.
				var convertedServerUrl = serverUrl.TrimEnd('/');
				var relativeServerRelativeUrl = serverRelativeUrlNode.Value.TrimStart('/');
				var updateServerUrl = convertedServerUrl + "/" + relativeServerRelativeUrl;
				result.FullPathString = updateServerUrl;
			}
			else
			{
				var updateServerUrl = webUrl + "/" + result.DisplayText;
				result.FullPathString = updateServerUrl;
			}

			result.ID = new Guid(listAttributes.GetNamedItem("id").Value);
			result.SiteID = new Guid(listAttributes.GetNamedItem("siteid").Value);
			result.WebID = new Guid(listAttributes.GetNamedItem("webid").Value);

			var canSaveNode = listAttributes.GetNamedItem("cansave");
			// A cansave value of "true", in any letter case, adds AddListItems to the permissions
			// already on the list.
			if (canSaveNode != null && !string.IsNullOrEmpty(canSaveNode.Value) && canSaveNode.Value.ToUpperInvariant() == "TRUE")
			{
				result.EffectiveBasePermissions = result.EffectiveBasePermissions | SPBasePermissions.AddListItems;
			}

			if (isLiteServer)
			{
				result.Children = 1L;
			}
			else
			{
				result.Children = Convert.ToInt32(listAttributes.GetNamedItem("children").Value);
			}

			return result;
		}

		/// <summary>
		/// Splits both server-relative paths on '/' and takes the segment just past the list's
		/// segments as the first-level folder. Paths outside the list, or items directly in its
		/// root (a difference of at most one segment), report no subfolder with empty strings.
		/// </summary>
		private static (bool isSubFolder, string firstLevelFolderName, string firstLevelFolderUrl) GetFirstLevelFolderName(string listUrl, string folderUrl)
		{
			string listPath = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(listUrl);
			string folderPath = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(folderUrl);

			string[] doclistParts = listPath.Split(new string[] { "/" }, StringSplitOptions.None);
			string[] doclistFolderParts = folderPath.Split(new string[] { "/" }, StringSplitOptions.None);

			if (!folderPath.StartsWith(listPath, StringComparison.OrdinalIgnoreCase))
			{
				return (false, string.Empty, string.Empty);
			}

			if (doclistFolderParts.Length < doclistParts.Length)
			{
				return (false, string.Empty, string.Empty);
			}

			if (doclistFolderParts.Length - doclistParts.Length <= 1)
			{
				return (false, string.Empty, string.Empty); // File is in the root of the list or DocumentLibrary
			}

			// For example, "/sites/a/Docs" splits into 4 parts and "/sites/a/Docs/SetA/Sub" into
			// 6. The difference is 2, so index 4 gives "SetA" and the returned path is
			// "/sites/a/Docs/SetA".
			string firstLevelFolderName = doclistFolderParts[doclistParts.Length];

			string firstLevelFolderPath = listPath + "/" + firstLevelFolderName;
			return (true, firstLevelFolderName, firstLevelFolderPath);
		}

		/// <summary>
		/// Copies list identity, name, description and default view into a new folder, names it
		/// with GenerateRecentLocationName, and lets SetMiveRenFolderAttributes fill in the rest.
		/// </summary>
		private miveRenFolder GetmvSPFolderFromListData(Server currentServer, miveRenList miveRenList, string fullUrl)
		{
			var result = new miveRenFolder();

			// Each Guid is rebuilt from its string form, so the folder gets Guid values equal to
			// the list's.
			result.WebID = new Guid(miveRenList.WebID.ToString());
			result.SiteID = new Guid(miveRenList.SiteID.ToString());
			result.ListID = new Guid(miveRenList.ID.ToString());
			result.ListName = miveRenList.DisplayText;
			result.Description = miveRenList.Description;
			result.DefaultView = miveRenList.DefaultViewTitle;

			result.FullPathString = fullUrl;
			// The name is generated from the list's WebUrl at this point, before AddRecentLocation
			// overwrites it. This may make a REST call to test for a document set.
			result.DisplayText = GenerateRecentLocationName(miveRenList.WebUrl, miveRenList.FullPathString, miveRenList.DisplayText, fullUrl);

			result.HasDocumentSetContentType = miveRenList.HasDocumentSetContentType;
			// SetMiveRenFolderAttributes returns the folder that is used from here on, which may not
			// be the same object passed in.
			result = SetMiveRenFolderAttributes(result, miveRenList, currentServer, fullUrl);

			return result;
		}
	}
}
