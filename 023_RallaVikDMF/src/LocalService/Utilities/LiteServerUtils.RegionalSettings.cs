/*
 * Reads SharePoint data through client contexts and REST JSON requests and turns it into the
 * shapes the local service returns: recycle bin contents as an XML string, a list looked up by
 * URL, version history added to a FileListItem, and the regional settings and current user for a
 * web. GetRegionalSettingsData drives the regional path. It checks the cache for a per-web result,
 * then for per-server personal settings read from the user profile (by REST on 365, by
 * PeopleManager on-premises). It falls back to the web's own RegionalSettings when the profile
 * says to follow the web or gives no locale. Results and the current user are kept in
 * LocalServiceCache with sliding expirations, and the on-premises path reuses GetCurrentUser.
 */
using Web = Microsoft.SharePoint.Client.Web;
using List = Microsoft.SharePoint.Client.List;
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Exceptions;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.Types;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.Types.Utilities;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.UserProfiles;
using PersonProperties = Microsoft.SharePoint.Client.UserProfiles.PersonProperties;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Linq.Expressions;
using System.Net;
using System.Runtime.Caching;
using System.Security.Cryptography;
using System.Threading.Tasks;
using System.Web;
using System.Web.UI;
using System.Windows;
using System.Xml;
using System.Xml.Linq;
using RallaVik.DMF.Cache;
using RallaVik.SharePoint.WebServices.Core;

namespace RallaVik.DMF.LocalService.Utilities
{
    public partial class LiteServerUtils
    {
        /// <summary>
        /// Builds an items element from the site collection recycle bin, filtered by view, and
        /// returns its OuterXml with summary attributes. It returns an empty string both when the
        /// recycle bin is disabled on the web and when any step throws, so callers cannot tell
        /// these cases apart.
        /// </summary>
        public static string GetRecycleBinItems(string webUrl, string pageSize, string pagingInfo, string orderBy, string sortAscending, string view)
        {
            try
            {
                // The context is disposed when the method returns, so every value read below must
                // be loaded and executed inside this block.
                using (var mvCtx = new miveRenClientContext(webUrl, false))
                {
                    var site = mvCtx.Web;
                    var collSite = mvCtx.Site;
                    // The current user and the enabled flag come from the Web, while the items
                    // come from the Site, that is, the site collection's recycle bin. Both are
                    // fetched in the single ExecuteQuery that follows, before the loop can
                    // enumerate items.
                    mvCtx.Load(site, w => w.CurrentUser, w => w.RecycleBinEnabled);
                    mvCtx.Load(collSite, s => s.RecycleBin);
                    mvCtx.ExecuteQuery();
                    XmlDocument doc = new XmlDocument();
                    XmlElement root = doc.CreateElement("items");
                    doc.AppendChild(root);
                    foreach (RecycleBinItem recycleBinItem in collSite.RecycleBin)
                    {
                        // Each item's author and deleted-by fields are requested separately, with
                        // one round trip per item, because AddRecycleBinItemToCollection reads
                        // them and an unloaded property would throw when accessed.
                        mvCtx.Load(recycleBinItem,
                                   i => i.Author.Title,
                                   i => i.Author.LoginName,
                                   i => i.Author.Email,
                                   i => i.DeletedBy.LoginName,
                                   i => i.DeletedBy.Email,
                                   i => i.DeletedBy.Id,
                                   i => i.DeletedBy.Title,
                                   i => i.DirName,
                                   i => i.DeletedDate,
                                   i => i.Size);
                        mvCtx.ExecuteQuery();
                        // The view string picks the filter. "RecycleBin" keeps first-stage items
                        // whose DeletedBy email equals the current user's. The enum names
                        // "FirstStageRecycleBin" and "SecondStageRecycleBin" keep all items of
                        // that stage. Any other view adds no items, but the root and its
                        // attributes are still returned.
                        if (view == "RecycleBin" && recycleBinItem.ItemState == RecycleBinItemState.FirstStageRecycleBin &&
                            site.CurrentUser.Email == recycleBinItem.DeletedBy.Email)
                            AddRecycleBinItemToCollection(doc, root, recycleBinItem);
                        else if (view == RecycleBinItemState.FirstStageRecycleBin.ToString() &&
                                 recycleBinItem.ItemState == RecycleBinItemState.FirstStageRecycleBin)
                            AddRecycleBinItemToCollection(doc, root, recycleBinItem);
                        else if (view == RecycleBinItemState.SecondStageRecycleBin.ToString() &&
                                 recycleBinItem.ItemState == RecycleBinItemState.SecondStageRecycleBin)
                            AddRecycleBinItemToCollection(doc, root, recycleBinItem);
                    }

                    // The retention period is a fixed string, written as-is into the
                    // recyclebinretentionperiod attribute; it is not read from the server.
                    string cleanUpDays =
                        "31";

                    // The attributes and the XML are produced only inside this branch, so a
                    // disabled recycle bin yields an empty string even if items were found above.
                    if (site.RecycleBinEnabled)
                    {
                        bool recycleBinCleanupEnabled = true;

                        BasePermissions permissions = new BasePermissions();
                        permissions.Set(PermissionKind.ManagePermissions);
                        bool hasFullControl = false;
                        // Managing permissions is taken as the admin flag written below;
                        // DoesUserHavePermissions is resolved by its own request before the value
                        // is read.
                        var hasPermissionsResult = site.DoesUserHavePermissions(permissions);
                        mvCtx.ExecuteQuery();
                        if (Convert.ToBoolean(hasPermissionsResult
                                                  .Value)) hasFullControl = true;

                        // Boolean values are written with bool.ToString, so the attributes hold
                        // "True" or "False". For example, the root could read items
                        // recyclebinenabled="True" recyclebinretentionperiod="31"
                        // recyclebincleanupenabled="True" isusersitecollectionadmin="False".
                        XmlAttribute recycleBinEnabledAttribute = root.OwnerDocument.CreateAttribute("recyclebinenabled");
                        recycleBinEnabledAttribute.Value = site.RecycleBinEnabled.ToString();
                        root.Attributes.Append(recycleBinEnabledAttribute);

                        XmlAttribute recycleBinRetentionPeriodAttribute =
                            root.OwnerDocument.CreateAttribute("recyclebinretentionperiod");
                        recycleBinRetentionPeriodAttribute.Value = cleanUpDays;
                        root.Attributes.Append(recycleBinRetentionPeriodAttribute);

                        XmlAttribute recycleBinCleanupEnabledAttribute =
                            root.OwnerDocument.CreateAttribute("recyclebincleanupenabled");
                        recycleBinCleanupEnabledAttribute.Value = recycleBinCleanupEnabled.ToString();
                        root.Attributes.Append(recycleBinCleanupEnabledAttribute);

                        XmlAttribute isSiteCollectionAdminAttribute =
                            root.OwnerDocument.CreateAttribute("isusersitecollectionadmin");
                        isSiteCollectionAdminAttribute.Value = hasFullControl.ToString();
                        root.Attributes.Append(isSiteCollectionAdminAttribute);
                        return doc.DocumentElement.OuterXml;
                    }

                    return string.Empty;
                }
            }
            catch (Exception ex)
            {
                // The failure is logged with the web URL and the full exception text, and the
                // caller receives the same empty string as for a disabled recycle bin.
                DMFUtilities.Trace.WriteError(
                    "Error getting Recycle Bin Items for " + webUrl + Environment.NewLine + ex.ToString());
                return string.Empty;
            }
        }

        /// <summary>
        /// Appends one item element to root, with one attribute per recycle bin property and the
        /// title repeated as inner text. The caller must have loaded the Author and DeletedBy
        /// fields, DirName, DeletedDate and Size on the item first.
        /// </summary>
        private static void AddRecycleBinItemToCollection(XmlDocument doc, XmlElement root, RecycleBinItem item)
        {
            XmlElement node = doc.CreateElement("item");
            node.SetAttribute("author", item.Author.LoginName.ToString());
            node.SetAttribute("authoremail", item.Author.Email);
            node.SetAttribute("authorname", item.Author.Title);
            node.SetAttribute("deletedby", item.DeletedBy.LoginName);
            node.SetAttribute("deletedbyemail", item.DeletedBy.Email);
            node.SetAttribute("deletedbyid", item.DeletedBy.Id.ToString());
            node.SetAttribute("deletedbyname", item.DeletedBy.Title);
            // DeletedDate is shifted to local time before formatting, so the sortable ISO 8601
            // string reflects the service machine's time zone.
            node.SetAttribute("deleteddate",
                              DateTimeUtility.ToSortableISO8601String(item.DeletedDate.ToLocalTime()));
            node.SetAttribute("dirname", item.DirName);
            node.SetAttribute("id", item.Id.ToString());
            // The imageurl attribute is always written empty, so consumers get the attribute
            // without a value.
            node.SetAttribute("imageurl", string.Empty);
            node.SetAttribute("itemstate", item.ItemState.ToString());
            node.SetAttribute("itemtype", item.ItemType.ToString());
            node.SetAttribute("leafname", item.LeafName);
            node.SetAttribute("size", item.Size.ToString());
            node.SetAttribute("title", item.Title);
            node.InnerText = item.Title;
            root.AppendChild(node);
        }

        /// <summary>
        /// Resolves a list from a full URL by converting it to a server-relative URL and calling
        /// Web.GetList. It returns the list with its root folder, schema, title, fields and content
        /// types loaded.
        /// </summary>
        private static List GetLiteListFromPath(miveRenClientContext context, Web web, string webUrl, string url)
        {
            try
            {
                string serverRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(url);

                List list = web.GetList(serverRelativeUrl);
                // Load with no expressions requests the list's default properties, and the second
                // Load adds the named ones; both are sent in the one ExecuteQuery below.
                context.Load(list);
                context.Load(list,
                             l => l.RootFolder,
                             l => l.SchemaXml,
                             l => l.Title,
                             l => l.Fields,
                             l => l.ContentTypes,
                             l => l.RootFolder.ServerRelativeUrl);

                context.ExecuteQuery();

                return list;
            }
            catch (Exception ex)
            {
                // Any failure, including a URL that does not point at a list, is logged as a
                // warning, and the lookup is handed to GetLiteListFromFilePath with the same
                // arguments; that method's result is returned unchanged.
                DMFUtilities.Trace.WriteWarning("Error in GetLiteListFromPath. " + ex.Message + ". " + ex.ToString());
                return GetLiteListFromFilePath(context, web, webUrl, url);
            }
        }

        /// <summary>
        /// Adds human-readable version descriptions and a label-keyed map of miveRenFileVersion
        /// objects to item, taken from the version XML. Both collections are created on first use,
        /// so repeated calls append to what is already there.
        /// </summary>
        public static void AddVersions(string webUrl, string fileUrl, FileListItem item, XDocument versionData)
        {
            if (item.DetailedVersionDescriptions == null)
            {
                item.DetailedVersionDescriptions = new List<string>();
            }
            if (item.VersionHistoryURL == null)
            {
                item.VersionHistoryURL = new SerializableDictionary<string, miveRenFileVersion>();
            }
            // Only link elements whose title attribute is "Versions" are processed. A document
            // without such a link leaves item with its collections created but empty.
            foreach (XElement xLink in versionData.Descendants(atom + "link").Where(l => l.Attribute("title") != null && l.Attribute("title").Value == "Versions").Select(p => p))
            {
                try
                {

                    // When the Versions link has entries, the first Created, VersionLabel, Title,
                    // IsCurrentVersion and related values inside that link are used. Each Versions
                    // link therefore produces at most one description and one map entry.
                    if (xLink.Descendants(atom + "entry").Any())
                    {
                        DateTime esdt = DateTimeUtility.ParseISO8601String(xLink.Descendants(d + "Created").FirstOrDefault().Value).ToLocalTime();
                        // Today's versions show only the time; older ones show the full date. For
                        // example, 14:05 today renders as "2:05 PM", and the same time a week
                        // earlier renders as "dd/MM/yyyy 2:05 PM" with that day's date.
                        string versiondt = (esdt.Date == DateTime.Now.Date) ? $"{esdt:h:mm tt}" : $"{esdt:dd/MM/yyyy h:mm tt}";

                        string description = string.Empty;
                        // The current version gets the language centre's _Current text appended in
                        // parentheses, for example "3.0 Name 2:05 PM (text)"; other versions omit
                        // the suffix.
                        if (bool.Parse(xLink.Descendants(d + "IsCurrentVersion").FirstOrDefault().Value))
                        {
                            description = xLink.Descendants(d + "VersionLabel").FirstOrDefault().Value + " " + xLink.Descendants(d + "Title").FirstOrDefault().Value + " " + versiondt + " (" + DMFUtilities.DMFLanguageCentre._Current() + ")";
                        }
                        else
                        {
                            description = xLink.Descendants(d + "VersionLabel").FirstOrDefault().Value + " " + xLink.Descendants(d + "Title").FirstOrDefault().Value + " " + versiondt;
                        }
                        // The description is added before the dictionary entry. If the Add below
                        // throws, for instance on a version label already in VersionHistoryURL,
                        // the description stays and only the map entry is skipped and logged.
                        item.DetailedVersionDescriptions.Add(description);

                        string checkincomments = xLink.Descendants(d + "CheckInComment").FirstOrDefault() != null ? xLink.Descendants(d + "CheckInComment").FirstOrDefault().Value : string.Empty;

                        // Every version's URL is the web's authority joined to the document-level
                        // ServerRelativeUrl, not a per-version path. The Created value is passed
                        // in both date positions.
                        item.VersionHistoryURL.Add(xLink.Descendants(d + "VersionLabel").FirstOrDefault().Value,
                           new miveRenFileVersion(xLink.Descendants(d + "VersionLabel").FirstOrDefault().Value, DMFUtilities.DMFStringProcessing.GetPathAuthority(webUrl.TrimEnd('/')) + versionData.Descendants(d + "ServerRelativeUrl").FirstOrDefault().Value, xLink.Descendants(d + "Created").FirstOrDefault().Value,
                           xLink.Descendants(d + "Created").FirstOrDefault().Value, xLink.Descendants(d + "Title").FirstOrDefault().Value, xLink.Descendants(d + "LoginName").FirstOrDefault().Value, checkincomments, xLink.Descendants(d + "Size").FirstOrDefault().Value,
                           bool.Parse(xLink.Descendants(d + "IsCurrentVersion").FirstOrDefault().Value)));
                    }
                    else
                    {
                        // Without entries, the file-level TimeCreated, UIVersionLabel and Length
                        // describe a single version, which is always flagged as current and always
                        // gets the _Current suffix.
                        DateTime esdt = DateTimeUtility.ParseISO8601String(versionData.Descendants(d + "TimeCreated").FirstOrDefault().Value).ToLocalTime();
                        string versiondt = (esdt.Date == DateTime.Now.Date) ? $"{esdt:h:mm tt}" : $"{esdt:dd/MM/yyyy h:mm tt}";

                        string modifiedbyvalue = string.Empty;
                        string modifiedbyemailvalue = string.Empty;

                        // The modified-by name and login come from a ModifiedBy link when one
                        // exists. Otherwise they stay empty, and the description then has two
                        // spaces around the missing name.
                        if (versionData.Descendants(atom + "link").Where(l => l.Attribute("title") != null && l.Attribute("title").Value == "ModifiedBy").Any())
                        {
                            modifiedbyvalue = versionData.Descendants(atom + "link").Where(l => l.Attribute("title") != null && l.Attribute("title").Value == "ModifiedBy").Descendants(d + "Title").FirstOrDefault().Value;
                            modifiedbyemailvalue = versionData.Descendants(atom + "link").Where(l => l.Attribute("title") != null && l.Attribute("title").Value == "ModifiedBy").Descendants(d + "LoginName").FirstOrDefault().Value;
                        }

                        string description = string.Empty;
                        description = versionData.Descendants(d + "UIVersionLabel").FirstOrDefault().Value + " " + modifiedbyvalue + " " + versiondt + " (" + DMFUtilities.DMFLanguageCentre._Current() + ")";

                        item.DetailedVersionDescriptions.Add(description);
                        string checkincomments = versionData.Descendants(d + "CheckInComment").FirstOrDefault() != null ? versionData.Descendants(d + "CheckInComment").FirstOrDefault().Value : string.Empty;

                        item.VersionHistoryURL.Add(versionData.Descendants(d + "UIVersionLabel").FirstOrDefault().Value,
                          new miveRenFileVersion(versionData.Descendants(d + "UIVersionLabel").FirstOrDefault().Value, DMFUtilities.DMFStringProcessing.GetPathAuthority(webUrl.TrimEnd('/')) + versionData.Descendants(d + "ServerRelativeUrl").FirstOrDefault().Value, versionData.Descendants(d + "TimeCreated").FirstOrDefault().Value,
                          versionData.Descendants(d + "TimeCreated").FirstOrDefault().Value, modifiedbyvalue, modifiedbyemailvalue, checkincomments, versionData.Descendants(d + "Length").FirstOrDefault().Value,
                          true));
                    }

                }
                catch (Exception ex)
                {
                    // A malformed link, such as a missing element causing a null Value access or a
                    // non-boolean IsCurrentVersion, is logged, and processing moves to the next
                    // Versions link.
                    DMFUtilities.Trace.WriteError( "Error getting version details. " + ex.ToString() );
                }

            }
        }

        /// <summary>
        /// Gets regional settings data for current user. 
        /// By getting parameters of the settings from People Manager, 
        /// and applying them if they are set as a preference over current Web's.
        /// </summary>
        /// <param name="webUrl">Url of the web to get regional setings data from.</param>
        /// <param name="server">Server details.</param>
        public static RegionalSettingsInfo GetRegionalSettingsData(string webUrl, Server server)
        {
            // This instance is returned as-is when the personal settings are cached but not used,
            // so the site lookup below decides the result unless it already carries a nonzero
            // LocaleId with FollowWeb false.
            RegionalSettingsInfo regionalSettings = new RegionalSettingsInfo();
            try
            {
                // The web result key uses the trimmed, lowercased web URL, so the same web with or
                // without a trailing slash or in different case shares one entry. The personal key
                // uses the server path, so all webs on one server share the personal settings.
                string regionalSettingsKey = LocalServiceCache.BuildCacheKey("RegionalSettings", webUrl.TrimEnd('/').ToLowerInvariant());
                string personalSettingsKey = LocalServiceCache.BuildCacheKey("PersonalRegionalSettings", server.path.OriginalString.TrimEnd('/').ToLowerInvariant());

                // A cached per-web result is returned at once, before personal settings are
                // consulted again; it already reflects the earlier personal-versus-web choice.
                if (LocalServiceCache.Default.TryGetValue(regionalSettingsKey, out RegionalSettingsInfo regionalSettingsInfo))
                {
                    return regionalSettingsInfo;
                }

                if (LocalServiceCache.Default.TryGetValue(personalSettingsKey, out RegionalSettingsInfo personalRegionalSettings))
                {
                    // Cached personal settings win only when they name a locale and do not follow
                    // the web. Otherwise execution falls through to the web lookup without
                    // refetching the profile.
                    if (personalRegionalSettings.LocaleId != 0 && personalRegionalSettings.FollowWeb == false)
                    {
                        return personalRegionalSettings;
                    }
                }
                else
                {
                    // The personal settings are cached whatever they contain, including the
                    // FollowWeb fallback, so for one minute of sliding expiration the profile is
                    // not queried again for this server.
                    regionalSettings = GetPersonalRegionalSettings(webUrl, server);
                    var cachePolicy = new CacheItemPolicy
                    {
                        SlidingExpiration = new TimeSpan(0, 1, 0)
                    };
                    LocalServiceCache.Default.Set(personalSettingsKey, regionalSettings, cachePolicy.WithUserDataInvalidationChangeMonitor());
                }

                // A zero LocaleId or FollowWeb true means the user has no usable preference, so
                // the web's own locale and 24-hour flag replace the personal result.
                if (regionalSettings.LocaleId == 0 || regionalSettings.FollowWeb == true)
                {
                    regionalSettings = GetRegionalSettingsDataFromSite(webUrl);
                }
                var regionalSettingsPolicy = new CacheItemPolicy
                {
                    SlidingExpiration = new TimeSpan(0, 1, 0)
                };
                // The final choice is cached per web for one minute of sliding expiration, with
                // the same change monitor extension used for the personal entry.
                LocalServiceCache.Default.Set(regionalSettingsKey, regionalSettings, regionalSettingsPolicy.WithUserDataInvalidationChangeMonitor());

            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(
                    $"Falling back to current UI culture due to exception while trying to get regional settings data from server {server?.path}: {ex}");
                // On any failure nothing is cached, and the returned settings keep whatever was
                // set before the throw, with LocaleId replaced by the current UI culture, for
                // example 1033 for en-US.
                regionalSettings.LocaleId = CultureInfo.CurrentUICulture.LCID;
            }
            return regionalSettings;
        }

        private static RegionalSettingsInfo GetPersonalRegionalSettings(string webUrl, Server server)
        {
            // A null Is365 is treated as false, so only an explicit true selects the PeopleManager
            // REST call; otherwise the on-premises client object model path is used.
            RegionalSettingsInfo personalRegionalSettings = (server.Is365 != null && (bool)server.Is365) ? GetPersonalSettingsFromPeopleManager(webUrl) : GetPersonalSettingsFromOnPremisesServer(webUrl);
            return personalRegionalSettings;
        }
        private static RegionalSettingsInfo GetRegionalSettingsDataFromSite(string webUrl)
        {
            webUrl = webUrl.TrimEnd('/');
            // Only localeId and Time24 are selected from the web's RegionalSettings endpoint, so
            // TimeZoneName and FollowWeb on the returned object stay as constructed. A null
            // response would throw here and reach the caller's catch.
            RallaVik.DMF.ServiceTypes.Rest.RegionalSettings settings = RequestHelper.GetJsonRequestData<RallaVik.DMF.ServiceTypes.Rest.RegionalSettings>($"{webUrl}/_api/web/RegionalSettings?$select=localeId,Time24", webUrl, false, Guid.NewGuid());

            return new RegionalSettingsInfo()
            {
                LocaleId = settings.LocaleId,
                Time24 = settings.Time24
            };
        }

        /// <summary>
        /// Reads the current user's profile properties by REST. The result counts as personal only
        /// if FollowWeb is not true and all three of locale, 24-hour flag and time zone are
        /// present.
        /// </summary>
        private static RegionalSettingsInfo GetPersonalSettingsFromPeopleManager(string webUrl)
        {
            var personalRegionalSettings = new RegionalSettingsInfo();
            Guid requestId = Guid.NewGuid();
            bool failed = false;
            // Counts the non-empty SPS-TimeZone, SPS-Time24 and SPS-Locale properties found; fewer
            // than three triggers the reset below.
            int partsOfPersonalSettingsFoundCount = 0;
            try
            {
                    webUrl = webUrl.TrimEnd('/');
                    var userProfileProperties = RequestHelper.GetJsonRequestData<PropertyValue<UserProfileProperties>>(
                        $"{webUrl}/_api/SP.UserProfiles.PeopleManager/getMyProperties/UserProfileProperties", webUrl, false, requestId).value;
                    if (userProfileProperties != null)
                    {
                        foreach (var item in userProfileProperties.results)
                        {
                            // Stop once the personal settings are known to follow the web.
                            if (failed == true)
                            {
                                break;
                            }

                            switch (item.Key)
                            {
                                case "SPS-RegionalSettings-FollowWeb":
                                    // An empty FollowWeb value is treated as true. A value other
                                    // than a boolean string makes Convert.ToBoolean throw, which
                                    // the catch turns into failed.
                                    failed = string.IsNullOrWhiteSpace(item.Value) ? true : Convert.ToBoolean(item.Value);
                                    personalRegionalSettings.FollowWeb = failed;
                                    break;
                                // Blank values match these guarded cases first, so they are
                                // skipped without being counted. A blank SPS-Locale matches no
                                // case at all and is likewise not counted.
                                case "SPS-TimeZone" when string.IsNullOrWhiteSpace(item.Value):
                                    break;
                                case "SPS-TimeZone":
                                    personalRegionalSettings.TimeZoneName = item.Value;
                                    partsOfPersonalSettingsFoundCount++;
                                    break;
                                case "SPS-Time24" when string.IsNullOrWhiteSpace(item.Value):
                                    break;
                                case "SPS-Time24":
                                    personalRegionalSettings.Time24 = Convert.ToBoolean(item.Value);
                                    partsOfPersonalSettingsFoundCount++;
                                    break;
                                case "SPS-Locale" when string.IsNullOrWhiteSpace(item.Value) == false:
                                    personalRegionalSettings.LocaleId = Convert.ToInt32(item.Value);
                                    partsOfPersonalSettingsFoundCount++;
                                    break;
                            }
                        }
                    }
                    else
                    {
                        failed = true;
                    }
                }
            catch (Exception ex)
            {
                // Count as failed.
                DMFUtilities.Trace.WriteWarning(
                    $"Exception occurred while trying to get personal settings from SharePoint PeopleManager. RequestId:{requestId} Web:{webUrl} Exception Message:{ex.Message}");
                // Any exception, including a non-numeric SPS-Locale in Convert.ToInt32, ends the
                // loop and leads to the reset below.
                failed = true;
            }

            // For example, with Locale 1033 and Time24 "true" but a blank time zone, the count is
            // 2. The settings are then reset to LocaleId 0 and FollowWeb true, which makes
            // GetRegionalSettingsData use the web's settings. Values read before a FollowWeb of
            // true are discarded the same way.
            if (failed || partsOfPersonalSettingsFoundCount < 3)
            {
                personalRegionalSettings.LocaleId = 0;
                personalRegionalSettings.Time24 = false;
                personalRegionalSettings.TimeZoneName = "";
                personalRegionalSettings.FollowWeb = true;
            }
            
            return personalRegionalSettings;
        }

        /// <summary>
        /// Reads the current user's profile through PeopleManager. Settings are filled in only when
        /// SPS-RegionalSettings-FollowWeb is present and parses to false; otherwise the freshly
        /// constructed object is returned untouched.
        /// </summary>
        private static RegionalSettingsInfo GetPersonalSettingsFromOnPremisesServer(string webUrl)
        {
            var personalRegionalSettings = new RegionalSettingsInfo();
            try
            {
                using (var context = new miveRenClientContext(webUrl, false))
                {
                    // The login name comes from GetCurrentUser, which issues its own cached REST
                    // request. If that returns null, reading LoginName throws and the catch below
                    // handles it.
                    var user = GetCurrentUser(webUrl);
                    var peopleManager = new PeopleManager(context);
                    PersonProperties personProperties = peopleManager.GetPropertiesFor(user.LoginName);
                    context.Load(personProperties, p => p.UserProfileProperties);

                    context.ExecuteQuery();

                    // bool.Parse throws on a value that is not "True" or "False" in any case, so
                    // such a profile value ends in the catch rather than being treated as
                    // following the web.
                    if (personProperties?.UserProfileProperties != null &&
                        personProperties.UserProfileProperties.ContainsKey("SPS-RegionalSettings-FollowWeb") &&
                        !string.IsNullOrEmpty(personProperties.UserProfileProperties["SPS-RegionalSettings-FollowWeb"]) &&
                        bool.Parse(personProperties.UserProfileProperties["SPS-RegionalSettings-FollowWeb"]) == false)
                    {
                        // Each property is applied only if present and parseable. A missing or
                        // non-numeric locale leaves LocaleId as constructed, and the caller then
                        // decides whether to fall back to the web.
                        if (personProperties.UserProfileProperties.ContainsKey("SPS-Locale") && int.TryParse(personProperties.UserProfileProperties["SPS-Locale"], out int localeId))
                        {
                            personalRegionalSettings.LocaleId = localeId;
                        }
                        if (personProperties.UserProfileProperties.ContainsKey("SPS-Time24") && bool.TryParse(personProperties.UserProfileProperties["SPS-Time24"], out bool time24))
                        {
                            personalRegionalSettings.Time24 = time24;
                        }
                        if (personProperties.UserProfileProperties.ContainsKey("SPS-TimeZone"))
                        {
                            personalRegionalSettings.TimeZoneName = personProperties.UserProfileProperties["SPS-TimeZone"];
                        }
                        // FollowWeb is set to false only here, after the profile has confirmed the
                        // user does not follow the web.
                        personalRegionalSettings.FollowWeb = false;

                    }
                }
                return personalRegionalSettings;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(
                    $"Exception occurred while trying to get personal settings from SharePoint On-Premises server {webUrl}: {ex}");
                // A zero LocaleId makes GetRegionalSettingsData fall back to the web's regional
                // settings.
                personalRegionalSettings.LocaleId = 0;
                return personalRegionalSettings;
            }
        }

        /// <summary>
        /// Returns the current user for a web, taken from a five-minute sliding cache or from the
        /// currentuser REST endpoint. It returns null on failure, and failures are not cached.
        /// </summary>
        internal static SPLiteUser GetCurrentUser(string webUrl)
        {
            Guid requestId = Guid.NewGuid();
            try
            {
                // The cache key is built before the trailing slash is trimmed, so a web URL with
                // and without a trailing slash gets separate cache entries.
                string cacheKey = LocalServiceCache.BuildCacheKey("CurrentUser", webUrl);
                if (LocalServiceCache.Default.TryGetValue(cacheKey, out SPLiteUser currentUser))
                {
                    return currentUser;
                }

                webUrl = webUrl.TrimEnd('/');
                // Only the fields mapped into SPLiteUser are selected: title, login name, id
                // (stored as a string), email and user principal name.
                RallaVik.DMF.ServiceTypes.Rest.User user = RequestHelper.GetJsonRequestData<RallaVik.DMF.ServiceTypes.Rest.User>($"{webUrl}/_api/web/currentuser?$select=LoginName,Id,Title,Email,UserPrincipalName", webUrl, false, requestId);
                var result = new SPLiteUser(user.Title, user.LoginName, user.Id.ToString())
                {
                    Email = user.Email,
                    UPN = user.UserPrincipalName
                };
                var policy = new CacheItemPolicy
                {
                    SlidingExpiration = new TimeSpan(0, 5, 0)
                };
                LocalServiceCache.Default.Set(cacheKey, result, policy.WithUserDataInvalidationChangeMonitor());
                return result;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(
                    $"An Exception occured while trying to get current user for web \"{webUrl}\" RequestId:{requestId} Exception Message:{ex.Message}");
                // Callers must handle null; GetPersonalSettingsFromOnPremisesServer does so only
                // through its general exception handler.
                return null;
            }
        }
    }
}
