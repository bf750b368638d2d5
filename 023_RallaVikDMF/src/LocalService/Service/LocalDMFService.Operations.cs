using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml;
using System.Xml.Linq;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.LocalService.Utilities;
using ConfigurationUtility = RallaVik.DMF.WPFExtensions.Utilities.ConfigurationUtility;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.DataContracts;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Search;
using RallaVik.DMF.WPFExtensions.TreeView;
using Trace = DMFUtilities.Trace;

namespace RallaVik.DMF.LocalService.Service
{
    /// <summary>
    /// The contract operations of ILocalDMFServiceNoCallBack that no other piece holds: licences and plug-ins, the tree
    /// cache, settings kept for the clients, and thin calls into the SharePoint helpers (LiteServerUtils, SharePointRESTData,
    /// DMFService, ChangeLogUtility).
    /// </summary>
    public partial class LocalDMFService
    {
        private const string PefLicenceDetailsKey = "PEFLicenceDetails";

        public bool IsServiceRunning() => true;

        #region Licences and plug-ins

        public bool IsExtensionLicensed(string assemblyQualifiedExtensionTypeName) =>
            LicenceManager.ExtensionLicensing.IsExtensionLicensed(assemblyQualifiedExtensionTypeName);

        public bool HasFirstRunExperience() =>
            LocalServiceApplication.Current.TrayApp?.Extensions.FirstRunExperiences.Any() == true;

        /// <summary>True when a server's farm licence holds a valid DMF product.</summary>
        public bool DoesValidCorporateEmailFilingLicenseExist() =>
            GetServers().Any(s => LicenceManager.GetLicence(s, DMFApplication.GetValidLicenceCodes(), false)?
                .GetValidProducts(DMFApplication.GetValidLicenceCodes()).Any() == true);

        /// <summary>The farm id of the item's server from its farm licence, kept on the server (its registry key).</summary>
        public void SetCurrentFarmId(SPFileItem item, out Guid farmId)
        {
            var server = DMFUtilities.ServerCollection.Current[item.WebAppURL];
            farmId = LicenceManager.GetLicence(server, DMFApplication.GetValidLicenceCodes(), false)?.FarmId ?? Guid.Empty;
            if (farmId == Guid.Empty)
                return;
            server.FarmId = farmId;
            ServersRegistry.saveServer(server);
            PublishLatestServers();
        }

        public XmlDocumentData CheckPefLicense() => GetPEFLicenseDetails();

        public string GetPEFLicenceDetails() => GetPEFLicenseDetails().Xml;

        /// <summary>
        /// The predictive email filing server's licence as a Licence element (HasLicence, LicenceStatus, LicenceExpiryDate,
        /// ServerName), asked of the server once and then kept in the cache.
        /// </summary>
        public XmlDocumentData GetPEFLicenseDetails()
        {
            var cached = GetShellCacheItem(PefLicenceDetailsKey);
            if (cached != null)
                return cached;

            var server = PEFService.GetPredictiveEmailFilingServer();
            var status = Extensibility.PEF.LicenceStatus.NotFound.ToString();
            var expiry = DateTime.MinValue;
            var hasLicence = false;
            try
            {
                if (!string.IsNullOrEmpty(server))
                {
                    var reply = PEFService.Current.GetSuggestedLocations(server, "<Items />");
                    hasLicence = PEFService.Current.HasPEFLicence(reply, out status, out expiry);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"No PEF licence from {server}: {ex.Message}");
                status = Extensibility.PEF.LicenceStatus.Unknown.ToString();
            }

            var doc = new XmlDocument();
            var licence = doc.CreateElement("Licence");
            licence.SetAttribute("HasLicence", hasLicence.ToString());
            licence.SetAttribute("LicenceStatus", status);
            licence.SetAttribute("LicenceExpiryDate", expiry.ToShortDateString());
            licence.SetAttribute("ServerName", server ?? string.Empty);
            doc.AppendChild(licence);
            return LocalServiceCache.Default.Set(PefLicenceDetailsKey, doc);
        }

        /// <summary>Drops the cached server details (PEF licence), so the next request asks the servers again.</summary>
        public void ApplyServerDetails()
        {
            LocalServiceCache.Default.Remove(PefLicenceDetailsKey);
            PublishLatestServers();
        }

        public XmlDocument GetShellCacheItem(string key) => LocalServiceCache.Default.Get<XmlDocument>(key);

        #endregion

        #region Settings and local files

        public string GetCorporateEmailFilingConfig()
        {
            var path = Path.Combine(ConfigurationUtility.GetCentralConfigurationLocation() ?? DMFUtilities.WindowsUtils.StoreLocation(), "Config", "CorporateEmailFiling.xml");
            return File.Exists(path) ? File.ReadAllText(path) : string.Empty;
        }

        public bool DoesFileExistInCentralConfiguration(string fileName)
        {
            var location = ConfigurationUtility.GetCentralConfigurationLocation();
            return !string.IsNullOrEmpty(location) && File.Exists(Path.Combine(location, fileName));
        }

        public string GetPredictedFilingRuleFilePath(string machineName) =>
            Path.Combine(DMFUtilities.WindowsUtils.StoreLocation(), "PredictedFilingRules_" + machineName + ".xml");

        public string GetNewEmailIdentifier() => Guid.NewGuid().ToString("N");

        public string GetClientExactFileName() => DMFUtilities.DMFRegistryInterface.GetPreferencesRegistryKeyValue("ExactFileName");

        public double GetProfilingControlContentMaxHeight() => DMFUtilities.DMFRegistryInterface.GetProfilingControlContentMaxHeight();

        public string GetFilename(string fullUrl) => DMFUtilities.UrlUtility.GetLeafName(fullUrl);

        public Dictionary<string, string> GetExcludedServers(string serverPath) => ServerUtils.GetExcludedServers(serverPath);

        public void SetExcludedServers(string serverPath, string servers, string message) => ServerUtils.SetExcludedServers(serverPath, servers, message);

        public List<string> GetExcludedSiteCollections(string serverPath) => ServerUtils.GetExcludedSiteCollections(serverPath);

        public void SetExcludedSiteCollections(string serverPath, string sites) => ServerUtils.SetExcludedSiteCollections(serverPath, sites);

        public XElement GetServerCultureInfo(string path) => ServerUtils.GetServerCultureInfo(path);

        /// <summary>The search masks the server's DMF web service holds (one mask element each).</summary>
        public List<SearchMask> GetSearchMasks(string servername, Server server)
        {
            var masks = new DMFServiceWrapper(servername, server).GetSearchMasks();
            return masks == null ? new List<SearchMask>() : XElement.Parse(masks.OuterXml).Elements()
                .Select(m => new SearchMask(m, servername, server?.IsLiteServer == true, false)).ToList();
        }

        public SearchMask GetSearchMaskByName(string servername, string maskName)
        {
            var server = ServiceUtils.GetServerFromUrl(servername);
            var mask = new DMFServiceWrapper(servername, server).GetSearchMaskByName(maskName);
            return mask == null ? null : new SearchMask(XElement.Parse(mask.OuterXml), servername, server?.IsLiteServer == true, false);
        }

        #endregion

        #region Tree cache

        public ServersVM GetSharePointTree() => LocalServiceTray.GetCachedTree();

        public void SaveSharePointTree(ServersVM tree, bool saveToMemoryCache, bool saveToFileCache)
        {
            if (saveToMemoryCache)
                LocalServiceCache.Default.Set("Tree", tree);
            if (saveToFileCache)
                LocalServiceTray.SaveTreeFromMemoryCacheToFile();
        }

        #endregion

        #region SharePoint

        public SPFileItem CreateFromFileName(Guid listid, string filename, string weburl, string serverRelativeUrl, Server server) =>
            SPFileItem.CreateFromFileName(filename, weburl, serverRelativeUrl, listid, server);

        public string RestoreFiles(string url, string[] filePaths) => DMFService.Current.RestoreFiles(url, filePaths);

        public string RestoreRecycleBinItems(string url, string[] ids, string pageSize, string pagingInfo, string orderBy, string sortAscending, string view) =>
            DMFService.Current.RestoreRecycleBinItems(url, ids, pageSize, pagingInfo, orderBy, sortAscending, view);

        public string DeleteRecycleBinItems(string url, string[] ids, string pageSize, string pagingInfo, string orderBy, string sortAscending, string view) =>
            DMFService.Current.DeleteRecycleBinItems(url, ids, pageSize, pagingInfo, orderBy, sortAscending, view);

        public byte[] DownloadData(string fileUrl)
        {
            using (var client = new WebClient { UseDefaultCredentials = true })
                return client.DownloadData(fileUrl);
        }

        public void DownloadFileSync(string filePath, string localpath, Guid id) => DMFServiceAsync.Current.DownloadFile(filePath, localpath, id).Wait();

        public byte[] GetFile(FileListItem currentItem) => DownloadData(currentItem.FullFilePath);

        public string GetAlternateURLList(string siteURL) => DMFService.Current.GetAlternateURLList(siteURL);

        public bool FileExists(string webUrl, string url) => LiteServerUtils.FileExists(webUrl, url);

        public bool FileOrFolderExists(string webUrl, string url, bool isFolder) => LiteServerUtils.FileOrFolderExists(webUrl, url, isFolder);

        public int GetServerMajorVersion(string path) => LiteServerUtils.GetServerMajorVersion(path);

        public Guid GetTenantId(string tenantUrl) => RallaVik.SharePoint.WebServices.Core.AadProvider.GetTenantIdAsync(tenantUrl).Result;

        public bool HasChanges(string sitepath, Guid siteid, Guid webid, string lastchangetoken) =>
            ChangeLogUtility.HasSiteCollectionChanges(sitepath, siteid, webid, lastchangetoken, lastchangetoken);

        public bool SiteCollectionHasChanges(string sitepath, Guid siteid, Guid webid, string lastchangetoken, string rootwebtoken) =>
            ChangeLogUtility.HasSiteCollectionChanges(sitepath, siteid, webid, lastchangetoken, rootwebtoken);

        public bool ListHasFolderChanges(string sitepath, Guid siteid, Guid webid, Guid listid, string lastchangetoken) =>
            ChangeLogUtility.HaveFoldersBeenAddedToList(sitepath, listid, lastchangetoken);

        public TreeItemChangeResult FolderHasFolderChanges(string sitepath, Guid siteid, Guid webid, Guid listid, string lastchangetoken, string folderurl, bool checkChildren) =>
            ChangeLogUtility.GetSubfolderChangesForSelectedFolder(sitepath, listid, lastchangetoken, folderurl);

        public string CreateSharingLink(string url, string itemId, string listId, SharingOptions sharingOptions, string peoplePickerInput) =>
            SharePointRESTData.GetSharingLink(url, itemId, listId, sharingOptions, peoplePickerInput);

        public bool DeleteSharingLink(string url, string itemId, string listId, int linkKind, string shareId) =>
            SharePointRESTData.UnshareLink(url, itemId, listId, linkKind, shareId);

        /// <summary>The item's own (not inherited) sharing links with a URL and a known kind.</summary>
        public List<SharingLink> GetSharingLinks(string url, string itemId, string listId)
        {
            var webUrl = LiteServerUtils.GetWebUrlFromUrl(url);
            var requestUrl = webUrl + "/_api/Web/Lists(@a1)/GetItemById(@a2)/GetSharingInformation/permissionsInformation/links?@a1='{" + listId + "}'&@a2='" + itemId + "'";
            var results = RequestHelper.GetJsonPostRequestData<ServiceTypes.Rest.Results<ServiceTypes.Rest.Sharing.LinkInfo>>(requestUrl, webUrl, string.Empty, false, Guid.NewGuid());
            return results?.results?.Where(link => !link.isInherited && !string.IsNullOrWhiteSpace(link.linkDetails?.Url)).Select(link => new SharingLink
            {
                Url = link.linkDetails.Url,
                ShareId = link.linkDetails.ShareId,
                LinkKind = (int)link.linkDetails.LinkKind,
                IsEditLink = link.linkDetails.IsEditLink,
                IsReviewLink = link.linkDetails.IsReviewLink,
                BlocksDownload = link.linkDetails.BlocksDownload,
                AllowsAnonymousAccess = link.linkDetails.AllowsAnonymousAccess,
                RestrictedShareMembership = link.linkDetails.RestrictedShareMembership,
                Expiration = link.linkDetails.Expiration,
                MemberNames = (link.linkMembers?.results ?? new List<ServiceTypes.Rest.Sharing.ShareUser>())
                    .Select(member => string.IsNullOrWhiteSpace(member.name) ? member.email : member.name).Where(name => !string.IsNullOrWhiteSpace(name)).ToList()
            }).ToList() ?? new List<SharingLink>();
        }

        public SharingCapabilities GetSharingCapabilitiesForSite(string url, string itemId, string listId) =>
            SharePointRESTData.GetSharingInformationForSite(url, itemId, listId)?.SharingCapabilities;

        public string GetWopiFrameUrl(string webUrl, string serverRelativeFilePath) =>
            SharePointRESTData.GetFileByServerRelativeUrlWopiFrame(webUrl, serverRelativeFilePath);

        public byte[] GetThumbnail(string weburl, string filepath) =>
            DownloadData(weburl.TrimEnd('/') + "/_layouts/15/getpreview.ashx?path=" + Uri.EscapeDataString(filepath));

        public bool WebExists(string url)
        {
            try
            {
                return !string.IsNullOrEmpty(LiteServerUtils.GetWebUrlFromUrl(url));
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Web {url} not found: {ex.Message}");
                return false;
            }
        }

        public XElement GetWebsCultureInfo(string weburl) => ServerUtils.GetServerCultureInfo(weburl);

        public bool? GetUserHasFilingPermissions(string listUrl)
        {
            var webUrl = LiteServerUtils.GetWebUrlFromUrl(listUrl);
            return LiteServerUtils.HasFilingPermissions(webUrl, listUrl, null, null, false);
        }

        public int GetListChildCount(ListVM currentlist) => GetList(currentlist.WebUrl, currentlist.ID, Guid.Empty, CachingEnabled, true)?.ItemCount ?? 0;

        public XmlElement GetLiteListItemFromFolderPath(string url, string sFolderUrl, string folderName, string listId) =>
            LiteServerUtils.GetMetadataNavigationNodesFromURL(sFolderUrl.TrimEnd('/') + "/" + folderName, listId);

        /// <summary>The list's navigation hierarchy fields; their term sets, choices and content types are not read yet (empty lists).</summary>
        public MetadataNavigationFields GetMetadataNavigationFields(ImvSPList list) =>
            new MetadataNavigationFields(new List<miveRenTermSet>(), new List<miveRenChoice>(), new List<RallaVik.SharePoint.Types.miveRenContentType>());

        /// <summary>Null when the list has no metadata navigation settings.</summary>
        public TreeViewMetadataNavigationSettings LiteListHasMetadataNavigation(ImvSPList list) =>
            LiteServerUtils.GetMetadataNavigationNodesFromURL(list.FullPathString, list.ID.ToString()) == null ? null : new TreeViewMetadataNavigationSettings();

        /// <summary>Reads the recycle bin again and publishes the items to the subscribers, in the background.</summary>
        private System.Threading.Tasks.Task PublishRecycleBinItemsAsync(RecycledItemFilter filter, List<Guid> itemsToUpdate) =>
            System.Threading.Tasks.Task.Run(() => GetRecycleBinItems(filter, itemsToUpdate));

        /// <summary>The site's current change token, as a "changes" element with a changetoken attribute; null when not read.</summary>
        private static XElement GetWebChanges(string webUrl, Guid siteId, Guid webId)
        {
            var token = RequestHelper.GetJsonRequestData<ServiceTypes.Rest.ItemProperties>(
                $"{webUrl.TrimEnd('/')}/_api/site?$select=CurrentChangeToken", webUrl, true, Guid.NewGuid())?.TryGetSPPropertyValue("CurrentChangeToken/StringValue") as string;
            return token == null ? null : new XElement("changes", new XAttribute("changetoken", token));
        }

        /// <summary>Marks the items of the view query that have their own permissions.</summary>
        private static void SetHasUniqueRoleAssignments(string webUrl, Guid listId, string viewQuery, string baseUrl, IList<FileListItem> items)
        {
            using (var context = new RallaVik.SharePoint.WebServices.Core.miveRenClientContext(webUrl, false))
            {
                var listItems = context.Web.Lists.GetById(listId).GetItems(new Microsoft.SharePoint.Client.CamlQuery { ViewXml = viewQuery });
                context.Load(listItems, c => c.Include(i => i.Id, i => i.HasUniqueRoleAssignments));
                context.ExecuteQuery();
                foreach (var item in items.OfType<SPFileItem>())
                    if (listItems.Any(l => l.HasUniqueRoleAssignments && l.Id.ToString(System.Globalization.CultureInfo.InvariantCulture) == item.ItemID))
                        item.HasUniquePermissions = true;
            }
        }

        public List<TaxonomyTerm> GetExistingTerms(string listpath, string listid, int itemid, string fieldname) =>
            LiteServerUtils.GetExistingTerms(listpath, listid, itemid, fieldname);

        /// <summary>The followed sites of the user on the server (SharePoint's social following).</summary>
        public List<miveRenSite> GetFavoriteSites(string webAppUrl) => LiteServerUtils.GetFollowedSites(webAppUrl);

        #endregion
    }
}
