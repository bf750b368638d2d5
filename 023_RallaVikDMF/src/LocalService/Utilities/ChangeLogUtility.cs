/*
 * Answers, for a tree view of SharePoint content, whether new folders, subsites or libraries have
 * appeared since a saved change token. Each entry point opens a client context and builds a
 * ChangeQuery limited to additions (plus renames for list items) starting from the token. It runs
 * the query, then loads every changed object in one more batched request and tests its location
 * against a folder or web URL. When the caller has no token, GetOrCreateLastChangeToken makes one
 * covering the last hour. Exceptions while processing loaded changes answer true so a refresh is
 * shown; exceptions while fetching answer false, except in the library check, which answers true.
 */
using Trace = DMFUtilities.Trace;
using RallaVik.DMF.WPFExtensions.TreeView;
using RallaVik.SharePoint.WebServices.Core;
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RallaVik.DMF.LocalService.Utilities
{
    internal class ChangeLogUtility
    {
        /// <summary>
        /// Cast to int, these values become the scope field of tokens built by
        /// GetOrCreateLastChangeToken, so their order sets the number: ContentDb 0, Site 1, Web 2,
        /// List 3.
        /// </summary>
        private enum ChangeTokenScope
        {
            ContentDb,
            Site,
            Web,
            List
        }
        /// <param name="selectedFolderUrl">Folder whose subfolders should be checked for changes</param>
        internal static TreeItemChangeResult GetSubfolderChangesForSelectedFolder(string webUrl, Guid listId, string lastChangeToken, string selectedFolderUrl)
        {
            try
            {
                // When the setting is off no request is made, and the result has no
                // LastChangeToken set.
                if (!IsRefreshIndicatorEnabled())
                {
                    return new TreeItemChangeResult() { HasChanges = false };
                }

                using (var clientContext = new miveRenClientContext(webUrl, false))
                {
                    var list = clientContext.Web.Lists.GetById(listId);
                    // Queuing this load before GetListChanges lets the ExecuteQuery there fetch
                    // the current token in the same round trip; ProcessFolderChanges hands it back
                    // as the next token.
                    clientContext.Load(list, l => l.CurrentChangeToken);
                    var changes = GetListChanges(clientContext, listId, list, lastChangeToken);

                    return ProcessFolderChanges(clientContext, changes, list, selectedFolderUrl);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Failed to get folder changes for selected folder '{selectedFolderUrl}' using webUrl '{webUrl}': {ex}");
            }
            return new TreeItemChangeResult() { HasChanges = false };
        }

        internal static bool HaveFoldersBeenAddedToList(string webUrl, Guid listId, string lastChangeToken)
        {
            try
            {
                if (!IsRefreshIndicatorEnabled())
                {
                    return false;
                }

                using (var clientContext = new miveRenClientContext(webUrl, false))
                {
                    var list = clientContext.Web.Lists.GetById(listId);
                    // ProcessListChanges compares against RootFolder.ServerRelativeUrl to
                    // recognise folders created directly under the list root.
                    clientContext.Load(list,
                        l => l.CurrentChangeToken,
                        l => l.RootFolder.ServerRelativeUrl);
                    var changes = GetListChanges(clientContext, listId, list, lastChangeToken);

                    return ProcessListChanges(clientContext, changes, list);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Failed to get list changes for list with id '{listId}' using webUrl '{webUrl}': {ex}");
            }
            return false;
        }

        internal static bool HasSiteCollectionChanges(string webUrl, Guid siteId, Guid webId, string lastChangeToken, string rootWebToken)
        {
            if (!IsRefreshIndicatorEnabled())
            {
                return false;
            }

            // Unlike the other entry points there is no try here, so an exception from creating
            // the context reaches the caller.
            using (var clientContext = new miveRenClientContext(webUrl, false))
            {
                // The || short-circuits, so once a new subsite is found the library query is
                // skipped; lastChangeToken is used at site scope and rootWebToken at web scope.
                return HaveWebsBeenAddedToSite(clientContext, webUrl, siteId, lastChangeToken) || HaveLibrariesBeenAddedToWeb(clientContext, webUrl, webId, rootWebToken);
            }
        }

        private static ChangeCollection GetListChanges(ClientRuntimeContext clientContext, Guid listId, List list, string lastChangeToken)
        {
            // Only item additions and renames are requested; updates, deletes and moves are off,
            // so a deleted or moved folder is not reported.
            var query = new ChangeQuery(false, false)
            {
                Add = true,
                Item = true,
                Update = false,
                DeleteObject = false,
                Move = false,
                Rename = true,
                ChangeTokenStart = new ChangeToken()
                {
                    StringValue = GetOrCreateLastChangeToken(ChangeTokenScope.List, listId, lastChangeToken)
                }
            };
            // GetChanges only queues the call; nothing is fetched until ExecuteQuery, which also
            // runs any loads the caller queued earlier.
            var changes = list.GetChanges(query);

            clientContext.Load(changes);
            clientContext.ExecuteQuery();
            return changes;
        }

        private static TreeItemChangeResult ProcessFolderChanges(ClientRuntimeContext clientContext, ChangeCollection changes, List list, string selectedFolderUrl)
        {
            // With no changes the current token is still returned, so the next check starts from
            // now instead of re-reading the same range.
            if (IsChangeCollectionEmpty(changes))
            {
                return new TreeItemChangeResult() { LastChangeToken = list.CurrentChangeToken.StringValue, HasChanges = false };
            }
            try
            {
                // Load all changed items once using the full set of fields required for filtering down
                // to direct subfolder changes of the selected folder.
                var allChanges = new List<ListItem>();
                // Each change is cast to ChangeItem, matching a query that selects only item
                // changes; the loads are queued in the loop and sent in the single ExecuteQuery
                // below.
                foreach (Change change in changes)
                {
                    var item = (ChangeItem)change;
                    var listItem = list.GetItemById(item.ItemId);
                    clientContext.Load(listItem,
                        l => l.FileSystemObjectType,
                        l => l.Folder.ParentFolder.ServerRelativeUrl);
                    allChanges.Add(listItem);
                }
                clientContext.ExecuteQuery();

                var hasChanges = allChanges.Any(x => x.FileSystemObjectType == FileSystemObjectType.Folder && selectedFolderUrl.EndsWith(x.Folder.ParentFolder.ServerRelativeUrl, StringComparison.OrdinalIgnoreCase));

                return new TreeItemChangeResult() { LastChangeToken = list.CurrentChangeToken.StringValue, HasChanges = hasChanges };
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Exception occurred when processing folder changes for folder '{selectedFolderUrl}'. Returning true to trigger refresh: {ex}");

                return new TreeItemChangeResult() { HasChanges = true };
            }
        }

        private static bool ProcessListChanges(ClientRuntimeContext clientContext, ChangeCollection changes, List list)
        {
            if (IsChangeCollectionEmpty(changes))
            {
                // Empty changes answer false; only a bool is returned here, so no token is passed
                // back.
                return default;
            }
            try
            {
                var allChanges = new List<ListItem>();
                foreach (Change change in changes)
                {
                    var item = (ChangeItem)change;
                    var listItem = list.GetItemById(item.ItemId);
                    clientContext.Load(listItem,
                        l => l.FileSystemObjectType,
                        l => l.ParentList.RootFolder.ServerRelativeUrl,
                        l => l.Folder.ParentFolder.ServerRelativeUrl);
                    allChanges.Add(listItem);
                }
                clientContext.ExecuteQuery();
                // A folder counts only when its parent equals the list root, so new top-level
                // folders give true and deeper ones do not; e.g. parent "/sites/a/Docs" against
                // root "/sites/a/Docs" matches.
                return allChanges.Any(x => x.FileSystemObjectType == FileSystemObjectType.Folder && x.Folder.ParentFolder.ServerRelativeUrl.Equals(list.RootFolder.ServerRelativeUrl, StringComparison.OrdinalIgnoreCase));
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Exception occurred when processing list changes. Returning true to trigger refresh: {ex}");
                return true;
            }
        }

        private static bool HaveWebsBeenAddedToSite(ClientContext context, string webUrl, Guid siteId, string lastChangeToken)
        {
            try
            {
                var site = context.Site;
                context.Load(site, s => s.RootWeb.Id);
                // Scoped to web additions across the site collection, starting from
                // lastChangeToken or, without one, a Site-scope token for the last hour.
                var query = new ChangeQuery(false, false)
                {
                    Add = true,
                    Web = true,
                    Update = false,
                    DeleteObject = false,
                    Move = false,
                    ChangeTokenStart = new ChangeToken()
                    {
                        StringValue = GetOrCreateLastChangeToken(ChangeTokenScope.Site, siteId, lastChangeToken)
                    }
                };

                var changes = site.GetChanges(query);
                context.Load(changes);
                context.ExecuteQuery();
                return ProcessSiteChanges(context, changes, webUrl, site);
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Exception occurred while trying to get site collection changes for site with id '{siteId}': {ex}");
            }
            // Reached only after an exception; HasSiteCollectionChanges still goes on to the
            // library check.
            return default;
        }

        private static bool ProcessSiteChanges(ClientRuntimeContext context, ChangeCollection changes, string webUrl, Site site)
        {
            if (IsChangeCollectionEmpty(changes))
            {
                return default;
            }
            try
            {
                var allChanges = new List<Web>();
                foreach (Change change in changes)
                {
                    // The query selects only web changes, so each change is cast to ChangeWeb and
                    // opened by id; all webs load in one ExecuteQuery.
                    var item = (ChangeWeb)change;
                    var web = site.OpenWebById(item.WebId);
                    context.Load(web, l => l.ServerRelativeUrl);
                    allChanges.Add(web);
                }
                context.ExecuteQuery();
                return allChanges.Any(x => webUrl.Trim('/').EndsWith(x.ServerRelativeUrl.Substring(0, x.ServerRelativeUrl.LastIndexOf('/'))));
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Exception occurred while processing site collection changes. Returning true to trigger refresh: {ex}");
                return true;
            }
        }

        private static bool HaveLibrariesBeenAddedToWeb(ClientContext context, string webUrl, Guid webId, string rootWebToken)
        {
            try
            {
                var web = context.Site.OpenWebById(webId);
                context.Load(web);
                var query = new ChangeQuery(false, false)
                {
                    Add = true,
                    List = true,
                    Update = false,
                    DeleteObject = false,
                    Move = false,
                    ChangeTokenStart = new ChangeToken()
                    {
                        StringValue = GetOrCreateLastChangeToken(ChangeTokenScope.Web, webId, rootWebToken)
                    }
                };

                var changes = web.GetChanges(query);
                context.Load(changes);
                context.ExecuteQuery();
                return ProcessWebChanges(context, changes, webUrl, web);
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Exception occurred while trying to get web changes for web with id '{webId}': {ex}");
            }
            // Reached only after an exception; unlike the site check this answers true, so a
            // failed library query shows a refresh.
            return true;
        }

        private static bool ProcessWebChanges(ClientRuntimeContext context, ChangeCollection changes, string webUrl, Web web)
        {
            if (IsChangeCollectionEmpty(changes))
            {
                return default;
            }
            try
            {
                var lists = new List<List>();
                foreach (Change change in changes)
                {
                    var item = (ChangeList)change;
                    var list = web.Lists.GetById(item.ListId);
                    context.Load(list, l => l.RootFolder.ServerRelativeUrl);
                    lists.Add(list);
                }
                context.ExecuteQuery();
                return lists.Any(x => webUrl.Trim('/').EndsWith(x.RootFolder.ServerRelativeUrl.Substring(0, x.RootFolder.ServerRelativeUrl.LastIndexOf('/')), StringComparison.OrdinalIgnoreCase));
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Exception occurred while processing web changes. Returning true to trigger refresh: {ex}");
                return true;
            }
        }

        private static bool IsRefreshIndicatorEnabled()
        {
            return DMFUtilities.DMFSettings.Current.ShowRefreshIndicatorForSharePointOnline.Value;
        }

        private static bool IsChangeCollectionEmpty(ChangeCollection changeCollection)
        {
            // A null collection and an empty one are treated alike, as no changes.
            return changeCollection == null || !changeCollection.Any();
        }

        private static string GetOrCreateLastChangeToken(ChangeTokenScope scope, Guid id, string lastChangeToken)
        {
            // A null or empty token is replaced by one built from the scope number, the object id
            // and the UTC ticks of one hour ago, so a first check reports only the last hour's
            // changes; List scope puts 3 in the second field.
            if (string.IsNullOrEmpty(lastChangeToken))
            {
                return string.Format("1;{0};{1};{2};-1", (int)scope, id, DateTime.Now.AddHours(-1).ToUniversalTime().Ticks);//reopening sp site many seconds may persist, 1 hour is enough
            }
            return lastChangeToken;
        }
    }
}
