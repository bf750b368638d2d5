/*
 * Top of the servers tree: it holds one WebAppVM per configured server and keeps that list in step
 * with a new server list. The bool constructor builds a node for each server in the current
 * ServerCollection, each seeded with a placeholder child, and skips any server that throws.
 * UpdateServersAsync matches existing nodes to the new list by title and scheme plus host. It
 * removes nodes whose server is gone, builds nodes for new servers on a pool thread, then copies
 * settings from the new servers into the current collection's entries. Before disk save, each web
 * app node is prepared.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.Serialization;
using System.Threading.Tasks;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions.Models
{   
    [DataContract]
    public class ServersVM : TreeItemBase
    {
        public string InitialPath { get; set; }

        public ObservableCollection<WebAppVM> WebApps { get; set; }

        // its only around for deserialization
        [Obsolete(@"This constructor should not be used in explicitly, it is only around for serialization.")]
        public ServersVM() { }

        /// <summary>
        /// With false, WebApps stays null, just as with the parameterless constructor.
        /// </summary>
        public ServersVM(bool addWebApps)
        {
            if (!addWebApps)
            {
                return;
            }
            WebApps = new ObservableCollection<WebAppVM>();
            foreach (Server svr in DMFUtilities.ServerCollection.Current)
            {
                try
                {
                    // A server that fails is traced, and the remaining servers still load.
                    AddWebApp(svr);
                }
                catch (Exception e)
                {
                    DMFUtilities.Trace.WriteError($"Error loading server node for {svr.Title}. {e.Message}");
                }
            }
        }

        private void AddWebApp(Server svr)
        {
            // FullPathString takes the path's OriginalString, the URI text as given, whereas
            // AddNewWebAppsAsync uses ToString().
            var newWebApp = new WebAppVM(new miveRenWebApp()
            {
                DisplayText = svr.Title,
                FullPathString = svr.path.OriginalString,
                Children = 0
            });
            newWebApp.Children.Add(new DummyVM()); // add a dummy item
            newWebApp.EnsureChildCount();
            WebApps.Add(newWebApp);
        }

        protected override void PrepForDiskSave()
        {
            // Only the web app nodes are prepared here, and WebApps must not be null.
            foreach (var web in WebApps)
            {
                PrepVmForDiskSave(web);
            }
        }

        public override string SerializeForDiskSave()
        {
            return SerializeForDiskSave(this);
        }

        /// <summary>
        /// A null WebApps gives an empty list, and nodes whose Server is not a Server are left out.
        /// </summary>
        internal IList<Server> GetWebAppServers() => WebApps?.Where(w => w.Server is Server)
                                                           .Select(w => w.Server as Server)
                                                           .ToList() ?? new List<Server>();

        public async Task UpdateServersAsync(IList<Server> newServers)
        {
            try 
            {
                // newServers must not be null; any exception in the update, including one here, is
                // traced and swallowed, so the awaiting caller never sees it.
                DMFUtilities.Trace.WriteInformation($"Updating Tree cache for Servers:{string.Join(";", newServers.Select(s => s.path.ToString()))}");
                // The current collection instance is changed in place, so bindings to WebApps see
                // each add and remove.
                var oldWebApps = WebApps;
                (var webAppsToRemove, var serversToAdd) = GetServerChanges(oldWebApps, newServers);
                // Even with nothing to add or remove, settings from the new list are still applied
                // to the existing servers.
                if (!webAppsToRemove.Any() && !serversToAdd.Any())
                {
                    DMFUtilities.Trace.WriteInformation("No Changes");
                    UpdateServerProperties(newServers, oldWebApps);
                    return;
                }
                // Removals happen before the await and additions after it completes; properties
                // are applied last, so new nodes with a matching path are included.
                RemoveWebApps(webAppsToRemove, oldWebApps);
                await AddNewWebAppsAsync(serversToAdd, oldWebApps);
                UpdateServerProperties(newServers, oldWebApps);
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
            }
        }

        private static (IList<WebAppVM> WebAppsToRemove, IList<Server> ServersToAdd) GetServerChanges(IEnumerable<WebAppVM> oldWebAppsList, IList<Server> newServerList)
        {
            // Matched servers are removed from this copy, leaving the servers that have no node,
            // and the caller's list is left unchanged. For example, old nodes A and B with new
            // servers A and C give remove B and add C.
            var tmpNewServers = new List<Server>(newServerList);
            var toRemove = new List<WebAppVM>();
            foreach (var webApp in oldWebAppsList)
            {
                if (webApp == null)
                {
                    continue;
                }

                // Only the first match is taken off, so two new servers that both match one node
                // leave the second in the add list.
                var exists = newServerList.FirstOrDefault(s => IsMatchingServer(s, webApp));
                if (exists != null)
                {
                    DMFUtilities.Trace.WriteInformation($"Server {exists.Title} exists");
                    tmpNewServers.Remove(exists);
                    continue;
                }

                DMFUtilities.Trace.WriteInformation($"Server {webApp.WebAppUrl} not Found. Possibly removed");
                toRemove.Add(webApp);
            }
            return (toRemove, tmpNewServers);
        }

        private static bool IsMatchingServer(Server server, WebAppVM webApp)
        {
            var oldTitle = webApp?.Name;
            var oldPath = webApp?.Path?.TrimEnd('/');
            if (string.IsNullOrEmpty(oldTitle) || string.IsNullOrEmpty(oldPath))
            {
                return false;
            }

            var newPath = server?.path?.GetLeftPart(UriPartial.Authority).TrimEnd('/') ?? string.Empty;
            var newTitle = server?.Title;
            if (string.IsNullOrEmpty(newTitle) || string.IsNullOrEmpty(newPath))
            {
                return false;
            }

            if (!newTitle.Equals(oldTitle, StringComparison.Ordinal))
            {
                return false;
            }

            if (!newPath.Equals(oldPath, StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }
            return true;
        }       

        private static void RemoveWebApps(IEnumerable<WebAppVM> webAppsToRemove, ICollection<WebAppVM> webAppsCollection)
        {
            foreach (var webApp in webAppsToRemove)
            {
                if (webApp == null)
                {
                    continue;
                }

                // The same instance is preferred; otherwise the first node with an equal,
                // non-blank name (compared ordinally) is removed instead.
                var match = webAppsCollection.Contains(webApp)
                    ? webApp
                    : webAppsCollection.Where(w => !string.IsNullOrWhiteSpace(w?.Name) &&
                                                        w.Name.Equals(webApp.Name, StringComparison.Ordinal))
                                        .FirstOrDefault();
                if (match == null)
                {
                    DMFUtilities.Trace.WriteWarning($"Could not find matching WebApp with Name:{webApp.Name} & Path:{webApp.Path}");
                    continue;
                }
                DMFUtilities.Trace.WriteInformation($"Removing WebApp Name:{match.Name} Path:{match.Path}");

                webAppsCollection.Remove(match);
            }
        }

        private static async Task AddNewWebAppsAsync(IEnumerable<Server> serversToAdd, ICollection<WebAppVM> webAppsCollection)
        {
            // The loop runs on a thread-pool thread; the collection is changed on the calling
            // thread once it completes. One failing server is logged, and the rest are still added, each after
            // Update.
            var newWebApps = new List<WebAppVM>();
            await Task.Run(() => 
            {
                foreach (var server in serversToAdd)
                {
                    try 
                    {
                        DMFUtilities.Trace.WriteInformation($"Adding new Server WebApp Name:{server.Title} Path:{server.path}");
                        var newWebApp = new WebAppVM(new miveRenWebApp()
                        {
                            DisplayText = server.Title,
                            FullPathString = server.path.ToString()
                        });
                        newWebApp.Update();
                        newWebApps.Add(newWebApp);
                    }
                    catch (Exception e)
                    {
                        DMFUtilities.Trace.WriteError(e);
                    }
                }
            });             
            foreach (var newWebApp in newWebApps)
            {
                webAppsCollection.Add(newWebApp);
            }
        }

        private static void UpdateServerProperties(IList<Server> servers, IEnumerable<WebAppVM> webApps)
        {
            foreach (var webApp in webApps)
            {
                // The node path with trailing slashes trimmed is the lookup key, and nodes without
                // a path are skipped.
                var path = webApp?.Path?.TrimEnd('/');
                if (string.IsNullOrEmpty(path))
                {
                    continue;
                }
                var matchingServer = DMFUtilities.ServerUtils.GetMatchingServer(path, servers);
                if (matchingServer != null)
                {
                    // This is taken before the update because it compares the node's IsLite with
                    // the new server's value; when they differ, the node is collapsed and its
                    // children are reset to a single placeholder.
                    var changeLiteChildren = webApp.IsLite != matchingServer.IsLite;
                    UpdateServerProperties(matchingServer);
                    if (changeLiteChildren)
                    {
                        webApp.IsExpanded = false;
                        webApp.Children.Clear();
                        webApp.Children.Add(new DummyVM()); // add a dummy item
                    }
                }
            }
        }

        /// <summary>
        /// Settings are written onto the object the current ServerCollection holds for that path,
        /// so code holding that object sees them. A path that is not in the collection is ignored,
        /// and title and path are not copied.
        /// </summary>
        private static void UpdateServerProperties(Server server)
        {
            var existingServer = DMFUtilities.ServerCollection.Current[server.path];
            if (existingServer == null)
            {
                return;
            }

            existingServer.hideInTreeView = server.hideInTreeView;
            existingServer.EnableTracking = server.EnableTracking;
            existingServer.AssignPredictiveEmailFilingTags = server.AssignPredictiveEmailFilingTags;
            existingServer.Subscriptions = server.Subscriptions;
            existingServer.search = server.search;
            existingServer.timeout = server.timeout;
            existingServer.SiteGroupingOptions = server.SiteGroupingOptions;
            existingServer.SiteGroupsToIgnore = server.SiteGroupsToIgnore;
            existingServer.IsLite = server.IsLite;
        }
    }
}
