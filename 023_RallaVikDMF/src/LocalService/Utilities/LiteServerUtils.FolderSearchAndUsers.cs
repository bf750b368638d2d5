/*
 * Provides SharePoint helpers for showing folders and finding people. Tooltip text for folders and
 * document sets comes from description fields on REST or CSOM list items, and a setting can turn
 * it off. Subfolders of a folder come from one of two sources. One is list render data, using a
 * CAML view with extra view fields. The other is a search query whose rows are checked, turned
 * into folder objects, deduplicated and sorted. People lookup runs a people-picker query, matches
 * the results against site users to attach IDs, and builds XML. Further methods ensure users by
 * login name, read an item's average rating and build a search page URL.
 */
using List = Microsoft.SharePoint.Client.List;
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Utilities;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Web;
using System.Xml;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Utilities;
using Microsoft.SharePoint.ApplicationPages.ClientPickerQuery;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Json;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.ServiceTypes.Rest.Rldas;
using RallaVik.DMF.ServiceTypes.Rest.Search;
using Newtonsoft.Json;
using RallaVik.SharePoint.WebServices.Core;

namespace RallaVik.DMF.LocalService.Utilities
{
    public partial class LiteServerUtils
    {
        /// <summary>
        /// REST overload. It returns empty while the tooltip setting is off. For folders it reads
        /// FolderDescription and falls back to Description1 only when that lookup fails; for
        /// document sets it reads DocumentSetDescription. A leading "string;#" prefix is removed,
        /// so "string;#Q3 files" becomes "Q3 files".
        /// </summary>
        private static string GetToolTipDisplayToFolderOrDocumentSet(ServiceTypes.Rest.ListItem restListItem, bool isDocSet)
        {
            if (!DMFUtilities.DMFSettings.Current.EnableToolTipDisplayForFolderDescription.Value)
                return string.Empty;

            // Each lookup assigns this through its out parameter, so the return works on whatever
            // the last attempted lookup produced.
            var folderDescription = String.Empty;
            string fieldType;
            if (!isDocSet)
            {
                if (!ServiceTypes.Rest.Rldas.ItemValues.TryGetFieldStringValue("Text", "FolderDescription", restListItem, out folderDescription, out fieldType))
                    ServiceTypes.Rest.Rldas.ItemValues.TryGetFieldStringValue("Text", "Description1", restListItem, out folderDescription, out fieldType);
            }
            else if(isDocSet)
                ServiceTypes.Rest.Rldas.ItemValues.TryGetFieldStringValue("Text", "DocumentSetDescription", restListItem, out folderDescription, out fieldType);
            
            return folderDescription.StartsWith("string;#") ? folderDescription.Remove(0, "string;#".Length) : folderDescription;
        }

        //wrote the overload with Csom Client Object
        private static string GetToolTipDisplayToFolderOrDocumentSet(Microsoft.SharePoint.Client.ListItem csomListItem, bool isDocSet)
        {
            // 01 Feb 2022: To display the tool tip on any library - DMF CSOM Get Folder Items Does Not display Tool Tip

            try
            {
                // The settings check sits inside the try, so a failure to read the setting is also
                // logged as a warning and returns empty text.
                if (!DMFUtilities.DMFSettings.Current.EnableToolTipDisplayForFolderDescription.Value)
                    return string.Empty;

                // Document sets and folders keep their descriptions in different fields, so each
                // gets its own reader.
                return isDocSet ? GetToolTipDisplayToDocumentSet(csomListItem) : GetToolTipDisplayToFolder(csomListItem);
            }
            catch (System.Exception ex)
            {
                // The tooltip is not essential, so any exception is traced as a warning and the
                // caller gets empty text instead of an error.
                DMFUtilities.Trace.WriteWarning(ex.ToString());
            }
            return String.Empty;
        }

        /// <summary>
        /// The field's presence is checked in FieldValues, but its text is taken from
        /// FieldValuesAsText, so the result is the formatted text form. FolderDescription wins when
        /// both fields exist.
        /// </summary>
        private static string GetToolTipDisplayToFolder(Microsoft.SharePoint.Client.ListItem item)
        {
            var folderDescription = String.Empty;
            if (item.FieldValues.ContainsKey("FolderDescription"))
                folderDescription = item.FieldValuesAsText["FolderDescription"];
            else if (item.FieldValues.ContainsKey("Description1"))
                folderDescription = item.FieldValuesAsText["Description1"];

            // FieldValuesAsText may give null, and StartsWith below needs a non-null string.
            folderDescription = folderDescription ?? string.Empty;

            return folderDescription.StartsWith("string;#") ? folderDescription.Remove(0, "string;#".Length) : folderDescription;
        }

        //Wrote for DocumentSet
        private static string GetToolTipDisplayToDocumentSet(Microsoft.SharePoint.Client.ListItem item)
        {
            // A missing key means the field was not loaded or does not exist on the item, so there
            // is no tooltip.
            if (!item.FieldValues.ContainsKey("DocumentSetDescription"))
                return string.Empty;

            var documentSetDescription = item.FieldValuesAsText["DocumentSetDescription"] ?? string.Empty;

            return documentSetDescription.StartsWith("string;#") ? documentSetDescription.Remove(0, "string;#".Length) : documentSetDescription;
        }

        /// <summary>
        /// Returns true only when the render call yields at least one row. On the early exit and on
        /// failure, listItems is an empty list; when the response carries no rows, it can be left
        /// null while false is returned.
        /// </summary>
        private static bool TryGetFolderListItemsUsingRenderListData(
            string webUrl,
            string listServerRelativeUrl,
            string folderServerRelativeUrl,
            IList<string> filters,
            out IList<ServiceTypes.Rest.ListItem> listItems)
        {
            // This id is written to every trace line of this call so its log entries can be
            // correlated.
            var requestId = Guid.NewGuid();
            try
            {
                listItems = new List<ServiceTypes.Rest.ListItem>();

                // On servers without path-selector support the method gives up at once, returning
                // false and an empty list.
                if (!DMFUtilities.ServerUtils.ServerSupportsPathSelector(webUrl))
                    return false;

                DMFUtilities.Trace.WriteInformation($"RequestId:{requestId}");

                // Tags are kept as list entries and joined with no separator below to form one
                // ViewFields element.
                var viewFields = new List<string>
                {
                    "<ViewFields>"
                    ,"<FieldRef Name=\"ID\" />"
                    ,"<FieldRef Name=\"ContentType\" />"
                    ,"<FieldRef Name=\"ContentTypeId\" />"
                    ,"<FieldRef Name=\"UniqueId\" />"
                    ,"<FieldRef Name=\"FileLeafRef\" />"
                    ,"<FieldRef Name=\"FileRef\" />"
                    ,"<FieldRef Name=\"FolderChildCount\" />"
                };

                // The description columns are requested only when tooltips are on, matching the
                // check in the tooltip readers, so they are fetched only when they will be read.
                if (DMFUtilities.DMFSettings.Current.EnableToolTipDisplayForFolderDescription.Value)
                {
                    viewFields.Add("<FieldRef Name=\"FolderDescription\" />");
                    viewFields.Add("<FieldRef Name=\"Description1\" />");
                    viewFields.Add("<FieldRef Name=\"DocumentSetDescription\" />");
                }
                
                viewFields.Add("</ViewFields>");

                // Builds a folder view limited to 5000 rows with the given filters. The
                // replacements then add Scope="Default" and insert ViewFields before the closing
                // tag. For example, "<View><Query/></View>" becomes "<View
                // Scope=\"Default\"><Query/><ViewFields>…</ViewFields></View>". Default scope
                // limits the rows to the folder's direct contents.
                var viewXml = ViewQueryHelper.GetViewXmlForFolders(5000, filters);
                viewXml = viewXml
                    .Replace("<View>", "<View Scope=\"Default\">")
                    .Replace("</View>", String.Join(String.Empty, viewFields) + "</View>");

                var results = GetListData(webUrl, listServerRelativeUrl, viewXml, folderServerRelativeUrl, String.Empty, requestId);
                // Missing results, list data or rows give null here, and the method then returns
                // false.
                listItems = results?.ListData?.Row;
                return listItems != null && listItems.Count > 0;
            }
            catch (System.Exception ex)
            {
                DMFUtilities.Trace.WriteWarning($"{ex} RequestId:{requestId}");
                // in this case, return an empty list
                listItems = new List<ServiceTypes.Rest.ListItem>();
                return false;
            }
        }

        /// <summary>
        /// Finds the direct subfolders of a folder through SharePoint search using a KQL query.
        /// Failures are traced and give an empty list, so callers never see an exception from here.
        /// </summary>
        private static List<miveRenFolder> GetFoldersUsingSearch(
            string webUrl,
            string folderServerRelativeUrl,
            IList<string> filters,
            List list,
            Guid siteId,
            Guid webId,
            IDictionary<string, string> defaultViewTitles)
        {
            var requestId = Guid.NewGuid();
            try
            {
                DMFUtilities.Trace.WriteInformation($"RequestId:{requestId}");

                var serverUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(webUrl);
                var listRootFolderUrl = serverUrl + list.RootFolder.ServerRelativeUrl;
                var fullFolderPath = serverUrl + folderServerRelativeUrl.TrimEnd('/');

                // Restricts hits to list items that are containers and lie anywhere below the
                // folder. Direct children are narrowed further by ParentLink here and by the
                // container check in TryGetFolderFromSearchRow.
                var criteriaList = new List<string>
                {
                    "contentclass:STS_ListItem_*",
                    "IsContainer:true",
                    $"Path:\"{fullFolderPath}/*\"",
                };

                // Only at the library root is ParentLink also accepted when it starts with the
                // root's Forms path; below the root, ParentLink must equal the folder exactly.
                if (fullFolderPath.Equals(listRootFolderUrl, System.StringComparison.OrdinalIgnoreCase))
                    criteriaList.Add($"(ParentLink=\"{listRootFolderUrl}\" OR ParentLink:\"{listRootFolderUrl}/Forms/*\")");
                else
                    criteriaList.Add($"ParentLink=\"{fullFolderPath}\"");

                // Blank filters are dropped and each remaining one becomes a Filename clause. For
                // example, {"A", "", "B"} gives (Filename:"A" OR Filename:"B"), which is ANDed
                // with the rest.
                var filterList = filters
                    .Where(f => !String.IsNullOrWhiteSpace(f))
                    .Select(f => $"Filename:\"{f}\"")
                    .ToList();

                if (filterList.Any())
                    criteriaList.Add($"({String.Join(" OR ", filterList)})");

                var queryText = String.Join(" AND ", criteriaList);

                // A single request is made with at most 500 rows and no paging. TrimDuplicates is
                // off so that items with similar content are not collapsed into one.
                var request = new SearchRequestUrl(webUrl)
                {
                    QueryText = queryText,
                    Path = serverUrl + "/*",
                    SelectProperties = "ListItemID,ContentTypeId,Path,DefaultEncodingURL,ItemPath,UniqueId",
                    RowLimit = 500,
                    TrimDuplicates = false,
                    // This prevents SharePoint from applying search result types and rank models. These searches are being performed to return all items in a folder, and
                    // therefore all rows are required.
                    AllowCustomResultSources = false
                };

                var odJson = RequestHelper.GetJsonRequestData<SearchResults>(request.ToString(), webUrl, false, requestId);
                return GetFoldersFromSearchResults(odJson, webUrl, folderServerRelativeUrl, list, siteId, webId, defaultViewTitles);
            }
            catch (System.Exception ex)
            {
                DMFUtilities.Trace.WriteWarning($"{ex} RequestId:{requestId}");
                return new List<miveRenFolder>();
            }
        }

        /// <summary>
        /// Turns search rows into folders. Rows that fail validation are skipped, parent properties
        /// and the default view are filled in, duplicate paths are dropped case-insensitively with
        /// the first kept, and the result is sorted by display text.
        /// </summary>
        private static List<miveRenFolder> GetFoldersFromSearchResults(
            SearchResults searchResults,
            string webUrl,
            string folderServerRelativeUrl,
            List list,
            Guid siteId,
            Guid webId,
            IDictionary<string, string> defaultViewTitles)
        {
            // A null at any level of the response, or zero rows, yields an empty list.
            var rows = searchResults?.query?.PrimaryQueryResult?.RelevantResults?.Table?.Rows?.results;
            if (rows == null || rows.Count <= 0)
                return new List<miveRenFolder>();

            var folders = new List<miveRenFolder>();
            foreach (var row in rows)
            {
                miveRenFolder folder;
                if (!TryGetFolderFromSearchRow(row, folderServerRelativeUrl, webUrl, out folder))
                    continue;

                AddParentPropertiesToFolder(list, folder, siteId, webId);

                // The lookup key is the content type ID in upper case, so the dictionary's keys
                // must be stored that way to match. An unmatched type gets an empty default view.
                folder.DefaultView = defaultViewTitles.TryGetValue(folder.ContentTypeId.ToUpperInvariant(), out var defaultViewTitle)
                    ? defaultViewTitle
                    : String.Empty;

                var url = folder.FullPathString;
                // The duplicate check scans the folders already added, so the cost grows with the
                // square of the row count.
                if (!String.IsNullOrWhiteSpace(url) && !folders.Any(f => f.FullPathString.Equals(url, System.StringComparison.OrdinalIgnoreCase)))
                    folders.Add(folder);
            }

            return folders.OrderBy(f => f.DisplayText).ToList();
        }

        /// <summary>
        /// Validates one search row and builds a folder from it. Each failed check returns false
        /// with folder null, and the caller then skips the row.
        /// </summary>
        private static bool TryGetFolderFromSearchRow(
            Row row,
            string parentFolderServerRelativeUrl,
            string webUrl,
            out miveRenFolder folder)
        {
            folder = null;

            // Null cell values become empty strings. A duplicate cell key would make ToDictionary
            // throw; that exception reaches GetFoldersUsingSearch, which then returns an empty
            // list.
            var cells = ((Results<KeyValue>)row.Cells).results.ToDictionary(c => c.Key, c => c.Value ?? string.Empty);

            string folderItemUrl;
            if (!TryGetSearchItemUrl(cells, out folderItemUrl))
                return false;

            var folderServerRelativeUrl = DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(folderItemUrl);
            // The search path matches all descendants, so only rows whose container equals the
            // requested folder, compared case-insensitively, are kept as direct children.
            if (!DMFUtilities.UrlUtility.GetContainerUrl(folderServerRelativeUrl).Equals(parentFolderServerRelativeUrl, System.StringComparison.OrdinalIgnoreCase))
                return false;

            string listItemId;
            if (!cells.TryGetValue("ListItemID", out listItemId) || string.IsNullOrEmpty(listItemId))
                return false;

            string contentTypeId;
            if (!cells.TryGetValue("ContentTypeId", out contentTypeId) || string.IsNullOrEmpty(contentTypeId))
                return false;

            // Only content types derived from the SharePoint folder type, whose IDs begin 0x0120,
            // are accepted. IDs that also begin 0x0120D5 are document sets and set ISDocSet below.
            if (!contentTypeId.StartsWith("0x0120", StringComparison.OrdinalIgnoreCase))
                return false;

            string folderUniqueId;
            // UniqueId is optional. Surrounding braces are stripped before parsing, and a missing
            // or unparsable value leaves ID as Guid.Empty.
            cells.TryGetValue("UniqueId", out folderUniqueId);
            if (!String.IsNullOrEmpty(folderUniqueId))
                folderUniqueId = folderUniqueId.Trim('{', '}');

            var isDocSet = contentTypeId.StartsWith("0x0120d5", StringComparison.OrdinalIgnoreCase);

            var serverUrl = DMFUtilities.UrlUtility.GetServerUrlFromUrl(webUrl);

            Guid itemId;

            // Children is fixed at 1 for every row, because the row carries no child count.
            folder = new miveRenFolder
            {
                SiteUrl = webUrl,
                DisplayText = DMFUtilities.UrlUtility.GetLeafName(folderServerRelativeUrl),
                ISDocSet = isDocSet,
                ID = Guid.TryParse(folderUniqueId, out itemId) ? itemId : Guid.Empty,
                ItemId = listItemId,
                FullPathString = serverUrl + folderServerRelativeUrl,
                Children = 1,
                // If search does not return the row, we assume the user actually had permissions to search the row. The row does not return base permissions, but we need to send something back in the event permission trimming is enabled.
                EffectiveBasePermissions = SPBasePermissions.None,
                ContentTypeId = contentTypeId
            };

            return true;
        }

        /// <summary>
        /// Picks the first non-blank URL in this order: DefaultEncodingURL, ItemPath, Path. It
        /// returns false with an empty url when none has a value.
        /// </summary>
        private static bool TryGetSearchItemUrl(IDictionary<string, string> cells, out string url)
        {
            string itemPath;
            if (cells.TryGetValue("DefaultEncodingURL", out itemPath) && !String.IsNullOrWhiteSpace(itemPath))
            {
                // This has encoding, so it needs to be decoded and trimmed
                url = DMFUtilities.UrlUtility.DecodeAndTrim(itemPath);
                return true;
            }

            if (cells.TryGetValue("ItemPath", out itemPath) && !String.IsNullOrWhiteSpace(itemPath))
            {
                // This does not have encoding, so it needs to only be trimmed
                url = itemPath.TrimEnd('/');
                return true;
            }

            if (cells.TryGetValue("Path", out itemPath) && !String.IsNullOrWhiteSpace(itemPath))
            {
                // Only these two escapes are undone, in this order, plus trailing slashes. For
                // example, "…/Q%231/" becomes "…/Q#1".
                url = itemPath
                    .Replace("%25", "%")
                    .Replace("%23", "#")
                    .TrimEnd('/');

                return true;
            }

            url = String.Empty;
            return false;
        }

        /// <summary>
        /// Returns a &lt;results&gt;&lt;users/&gt;&lt;/results&gt; element with one User element
        /// for each picker match. With no matches the users element stays empty. On an exception it
        /// returns the DocumentElement of a fresh XmlDocument, which is null.
        /// </summary>
        public static System.Xml.XmlElement FindUsers(string webUrl, string filter, int principalType, int groupId)
        {
            var requestId = Guid.NewGuid();
            try
            {
                DMFUtilities.Trace.WriteInformation($"Searching for users WebUrl:{webUrl} Filter:{filter} RequestId:{requestId}");

                var xmlResults = new XmlDocument();
                var xmlResultsNode = xmlResults.CreateElement("results");
                xmlResults.AppendChild(xmlResultsNode);
                var xmlUsersNode = xmlResults.CreateElement("users");
                xmlResultsNode.AppendChild(xmlUsersNode);
                // Prevents a double slash in the _api URL built below.
                webUrl = webUrl.TrimEnd('/');

                var users = FindUsersUsingCsomSearch(webUrl, filter, principalType, groupId);

                if (!users.Any())
                    return xmlResults.DocumentElement;

                // Let us get the listof users so as to populate the ID of TaskUser
                var users2 = RequestHelper.GetJsonRequestData<ServiceTypes.Rest.Users>($"{webUrl}/_api/web/SiteUsers?$select=Id,LoginName", webUrl, true, requestId);
                var userList = users2?.results ?? new List<ServiceTypes.Rest.User>();


                foreach (var user in users)
                {
                    // Results with an empty key are skipped. A user with no site-user match gets
                    // ID 0, and the ID attribute is then left out.
                    if (!String.IsNullOrEmpty(user?.Key))
                    {
                        var taskUser = userList.FirstOrDefault(u => u != null && !String.IsNullOrEmpty(u.LoginName) && u.LoginName.Equals(user.Key));
                        var userId = taskUser?.Id ?? 0;
                        AddUserToXmlCollection(xmlResults, xmlUsersNode, user, userId);
                    }
                }

                return xmlResults.DocumentElement;
            }
            catch (System.Exception e)
            {
                DMFUtilities.Trace.WriteError($"RequestId:{requestId} Exception:{e}");
                return new XmlDocument().DocumentElement;
            }
        }

        /// <summary>
        /// Runs one people-picker query in a single round trip. A positive principalType is cast
        /// directly to the enum; zero or a negative value searches users, security groups and
        /// SharePoint groups together. Up to 50 suggestions come back, narrowed by the given
        /// SharePoint group ID.
        /// </summary>
        private static IList<CsomPeoplePickerUserResult> FindUsersUsingCsomSearch(string webUrl, string filter, int principalType, int groupId)
        {
            using (var context = new miveRenClientContext(webUrl, false))
            {
                var principalTypeEnum = principalType > 0
                    ? (PrincipalType)principalType
                    : PrincipalType.User | PrincipalType.SecurityGroup | PrincipalType.SharePointGroup;
                var queryParams = new ClientPeoplePickerQueryParameters()
                {
                    AllowEmailAddresses = false,
                    AllowMultipleEntities = false,
                    AllowOnlyEmailAddresses = false,
                    AllUrlZones = false,
                    MaximumEntitySuggestions = 50,
                    PrincipalType = principalTypeEnum,
                    PrincipalSource = PrincipalSource.All,
                    QueryString = filter,
                    WebApplicationID = Guid.Empty,
                    SharePointGroupID = groupId,
                    UrlZone = UrlZone.Default,
                    UrlZoneSpecified = false
                };
  
                // passing in any valid ClientRuntimeContext instance to construct the ClientPeoplePickerWebServiceInterface object.
                var searchResults = ClientPeoplePickerWebServiceInterface.ClientPeoplePickerSearchUser(context, queryParams);

                // The search result has no value until the queued request is executed, so Value
                // can only be read after this call.
                context.ExecuteQuery();

                // The resut of the call is a list of JSON objects that we can use to generate our XML object
                return
                    (searchResults.Value != null && !string.IsNullOrEmpty(searchResults.Value))
                        ? JsonConvert.DeserializeObject<List<CsomPeoplePickerUserResult>>(searchResults.Value)
                        : new List<CsomPeoplePickerUserResult>();
            }
        }

        /// <summary>
        /// Name, LoginName and IsGroup are always written. Email, JobTitle and Department are
        /// written only when non-empty, and ID only when positive.
        /// </summary>
        private static void AddUserToXmlCollection(XmlDocument xmlResults, XmlElement xmlUsersNode, CsomPeoplePickerUserResult user, int userId)
        {
            if (user == null)
                return;

            XmlNode xmlUserNode = xmlResults.CreateElement("User");
            var nameAttribute = xmlResults.CreateAttribute("Name");
            nameAttribute.Value = user.DisplayText;
            if (xmlUserNode.Attributes == null)
                return;

            xmlUserNode.Attributes.Append(nameAttribute);

            var loginNameAttribute = xmlResults.CreateAttribute("LoginName");
            loginNameAttribute.Value = user.Key;
            xmlUserNode.Attributes.Append(loginNameAttribute);

            if (!String.IsNullOrEmpty(user.EntityData?.Email))
            {
                var emailAttribute = xmlResults.CreateAttribute("Email");
                emailAttribute.Value = user.EntityData.Email;
                xmlUserNode.Attributes.Append(emailAttribute);
            }

            var isGroupAttribute = xmlResults.CreateAttribute("IsGroup");
            // Only the exact EntityType "User" counts as a person; any other value, including
            // null, marks the entry as a group.
            isGroupAttribute.Value = user.EntityType == "User" ? "false" : "true";
            xmlUserNode.Attributes.Append(isGroupAttribute);

            if (!String.IsNullOrEmpty(user.EntityData?.Title))
            {
                var jobTitleAttribute = xmlResults.CreateAttribute("JobTitle");
                jobTitleAttribute.Value = user.EntityData.Title;
                xmlUserNode.Attributes.Append(jobTitleAttribute);
            }

            if (!String.IsNullOrEmpty(user.EntityData?.Department))
            {
                var departmentAttribute = xmlResults.CreateAttribute("Department");
                departmentAttribute.Value = user.EntityData.Department;
                xmlUserNode.Attributes.Append(departmentAttribute);
            }

            if (userId > 0)
            {
                var idAttribute = xmlResults.CreateAttribute("ID");
                idAttribute.Value = userId.ToString(CultureInfo.InvariantCulture);
                xmlUserNode.Attributes.Append(idAttribute);
            }

            xmlUsersNode.AppendChild(xmlUserNode);
        }

        /// <summary>
        /// Uses the CSOM EnsureUser to find the user and returns its ID, or -1 on failure
        /// </summary>
        /// <param name="webUrl"></param>       
        /// <param name="userLoginName"></param>
        /// <returns></returns>
        public static int EnsureUser(string webUrl, string userLoginName)
        {
            try
            {
                using (var context = new miveRenClientContext(webUrl, false))
                {
                    var user = context.Site.RootWeb.EnsureUser(userLoginName);
                    context.Load(user);
                    context.ExecuteQuery();
                    return user.Id;
                }
            }
            catch(Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Exception in EnsureUser for user '{userLoginName}' on webUrl '{webUrl}': {ex}");
                return -1;
            }
        }
        /// <summary>
        /// Uses the CSOM EnsureUser to find the user and then assigns it an XmlDocument
        /// </summary>
        /// <param name="webUrl"></param>
        /// <param name="users"></param>
        /// <returns></returns>
        public static XmlDocument EnsureUsers(string webUrl, XmlElement users)
        {
            var result = new XmlDocument();
            // Works on a copy built from the input's XML, so the caller's element is not changed.
            result.LoadXml(users.OuterXml);
            // Matches these elements at any depth. Each one needs LoginName and Id child elements.
            var usersList = result.SelectNodes("//miveRenPersonOrGroup");

            foreach (XmlElement xmlNode in usersList)
            {
                try
                {
                    // A new context and round trip are used for each person. A failure for one
                    // entry, such as a missing LoginName, writes -1 to its Id and the loop moves
                    // on.
                    using (var context = new miveRenClientContext(webUrl, false))
                    {
                       var user = context.Site.RootWeb.EnsureUser(xmlNode.SelectSingleNode("LoginName").InnerText);
                       context.Load(user);
                       context.ExecuteQuery();
                       xmlNode.SelectSingleNode("Id").InnerText = user.Id.ToString();
                    }
                }
                catch (Exception)
                {
                    xmlNode.SelectSingleNode("Id").InnerText = "-1";
                }
            }

            return result;
        }
        /// <summary>
        /// Gets the average rating of the file at a url
        /// </summary>
        /// <param name="fileUrl"></param>
        /// <param name="webUrl"></param>
        /// <returns></returns>
        public static string GetRatingOfUserOnUrl(string fileUrl, string webUrl)
        {
             try
             {
                using (var context = new miveRenClientContext(webUrl, false))
                {
                    var user = context.Web.CurrentUser;
                    context.Load(user, u => u.LoginName);
            
                    var file = context.Web.GetFileByUrl(fileUrl);
                    context.Load(file, f => f.ListItemAllFields);
                    context.ExecuteQuery();     
                    // A missing AverageRating key throws, and like any other failure it makes the
                    // method return null.
                    return file.ListItemAllFields.FieldValues["AverageRating"].ToString();
                }
             }
             catch (Exception)
             {
                 return null;
             }
    
        }
        /// <summary>
        /// Only builds a URL and makes no request. For example, "/sites/a/" becomes
        /// "/sites/a/_layouts/OSSSearchResults.aspx".
        /// </summary>
        public static string GetCustomSearchPage(string webUrl)
        {
            return webUrl.TrimEnd('/') + "/_layouts/OSSSearchResults.aspx";
        }
    }
}
