/*
 * Loads and stores the user's server connection entries under the current-user Servers key, one
 * subkey per server title, and merges in servers defined under the policy root. getServers is the
 * read path: it builds a title-sorted list from the user key, then calls
 * AddPolicyServersToUsersServers, which overlays or inserts policy servers and drops stale
 * policy-flagged entries. loadServer turns one registry key into a Server object with defaults for
 * every missing value. save is the write path: it deletes user subkeys whose titles are no longer
 * in the list, then rewrites each server through saveServer. The flags saveServer writes as 0/1
 * are the values loadServer compares against "1".
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using DMFUtilities;

namespace RallaVik.DMF.LocalService.Utilities
{
    public class ServersRegistry
    {
        /// <summary>
        /// Every user read and write in this class goes through this one location, relative to
        /// HKCU.
        /// </summary>
        private static readonly string ServersRegistryRootLocation = RegistryLocations.softwareRoot + @"\Servers";

        /// <summary>
        /// Returns user servers plus policy servers, sorted by title; when the user Servers key is
        /// absent, reparentSearchServers creates and saves the key first.
        /// </summary>
        public static List<ServiceTypes.Server> getServers()
        {
            try
            {
                var servers = new List<ServiceTypes.Server>();

                using (var serverKeys = Registry.CurrentUser.OpenSubKey(ServersRegistryRootLocation, false))
                {
                    if (serverKeys == null)
                    {
                        servers = reparentSearchServers();
                        AddPolicyServersToUsersServers(servers); //Need to return results from policy too regardless of HKCU exists or not
                        return servers;
                    }

                    foreach (var serverName in serverKeys.GetSubKeyNames())
                    {
                        try
                        {
                            var serverKey = serverKeys.OpenSubKey(serverName);
                            // A server that fails to load, for example with a missing or empty
                            // Path, is logged and skipped so the other servers still load.
                            var server = loadServer(serverKey, serverName);

                            // The insert position is the number of servers whose title sorts
                            // before the new one, compared case-insensitively in the current UI
                            // culture; the OrderBy does not change that count. Example: with
                            // ["Alpha", "Gamma"] and new title "beta", one title sorts before it,
                            // so it goes in at index 1 and the list stays sorted.
                            int pos = servers.Where(p => string.Compare(p.Title, server.Title, true, Thread.CurrentThread.CurrentUICulture) < 0).OrderBy(p => p.Title).Count();
                            servers.Insert(pos, server);
                        }
                        catch (Exception e)
                        {
                            Trace.WriteError(string.Format("Error adding {0} to server list {1}", serverName, e));
                        }
                    }

                    AddPolicyServersToUsersServers(servers); //Need to return results from policy too regardless of HKCU exists or not
                }
                
                return servers;
            }
            catch (Exception e)
            {
                // Errors outside the per-server loop, such as a failure opening the key, are
                // logged and then rethrown to the caller.
                Trace.WriteError(e);
                throw;
            }
        }

        /// <summary>
        /// Opens the user Servers key, creating it if it is missing, loads each subkey into a
        /// sorted list, marks every entry dirty and writes the list back through save. Unlike
        /// getServers, one bad subkey here makes the whole call fail and rethrow.
        /// </summary>
        public static List<ServiceTypes.Server> reparentSearchServers()
        {
            try
            {
                var servers = new List<ServiceTypes.Server>();
                var parentKey = Registry.CurrentUser.OpenSubKey(ServersRegistryRootLocation, false) ?? Registry.CurrentUser.CreateSubKey(ServersRegistryRootLocation);

                // CreateSubKey can still give null, so an empty list is returned rather than
                // continuing without a key.
                if (parentKey == null)
                {
                    Trace.WriteError("Could not re-parent Search Servers. parentKey returned null reference. at location " + ServersRegistryRootLocation);
                    return servers;
                }

                using (parentKey)
                {
                    foreach (var serverName in parentKey.GetSubKeyNames())
                    {
                        var serverKey = parentKey.OpenSubKey(serverName);
                        var server = loadServer(serverKey, serverName);

                        int pos = servers.Where(p => string.Compare(p.Title, server.Title, true, Thread.CurrentThread.CurrentUICulture) < 0).OrderBy(p => p.Title).Count();
                        servers.Insert(pos, server);

                        // flag server as dirty so that it will be saved when the restructuring process re-saves the list of servers
                        server.dirty = true;
                    }
                }

                // Saving removes subkeys not in the list and rewrites every server in it.
                save(servers);
                return servers;
            }
            catch (Exception e)
            {
                Trace.WriteError(e);
                throw;
            }
        }

        /// <summary>
        /// Reads servers defined under the policy root; each subkey must carry non-empty ServerName
        /// and Path values or it is skipped. Any exception is logged and the servers collected so
        /// far are returned, so the result may be partial but is never null.
        /// </summary>
        public static List<ServiceTypes.Server> getServersFromPolicy()
        {
            var policyServers = new List<ServiceTypes.Server>();

            try
            {
                var cuKey = Registry.CurrentUser.OpenSubKey(RegistryLocations.policyRoot + "\\Servers");

                if (cuKey == null)
                {
                    return policyServers;
                }

                using (cuKey)
                {
                    foreach (var name in cuKey.GetSubKeyNames())
                    {
                        var serverKey = cuKey.OpenSubKey(name);

                        if (serverKey == null)
                        {
                            Trace.WriteWarning("Could not return RegistryKey for server " + name);
                            continue;
                        }

                        if (serverKey.GetValue("ServerName") == null || string.IsNullOrEmpty(serverKey.GetValue("ServerName").ToString())) continue;
                        if (serverKey.GetValue("Path") == null || string.IsNullOrEmpty(serverKey.GetValue("Path").ToString())) continue;

                        // A policy server's title comes from its ServerName value, not from its
                        // subkey name.
                        var server = loadServer(serverKey, serverKey.GetValue("ServerName").ToString());
                        server.IsFromGroupPolicy = true;
                        policyServers.Add(server);
                    }
                }

                return policyServers;
            }
            catch (Exception e)
            {
                Trace.WriteError(string.Format(
                    "Could not get server information from Policy. Please check that policy server information conforms to the required structure and all relevant keys are defined. {0}",
                    e));
                return policyServers;
            }
        }

        /// <summary>
        /// Builds a Server from one key. Flags are read through Convert.ToString and compared with
        /// "1", so both a DWORD 1 and a string "1" count as true. An absent Path becomes an empty
        /// string, and new Uri then throws. A malformed FarmId also throws, and SiteGroupingOptions
        /// must be stored as a DWORD because it is unboxed directly.
        /// </summary>
        private static ServiceTypes.Server loadServer(RegistryKey serverKey, string serverName)
        {
            // Missing values take defaults here: a 15000 timeout, flags off, and the local results
            // source as the browse source.
            var server = new ServiceTypes.Server
            {
                Title = serverName,
                originalName = serverName,
                path = new Uri((string)serverKey.GetValue("Path", "")),
                timeout = Convert.ToInt32(serverKey.GetValue("TimeOut", 15000)),
                formAuthentication = Convert.ToString(serverKey.GetValue("FormsAuth", "0")) == "1",
                search = Convert.ToString(serverKey.GetValue("AllowSearch", "0")) == "1",
                EnableTracking = Convert.ToString(serverKey.GetValue("EnableTracking", "0")) == "1",
                EnablePrivateGroups = Convert.ToString(serverKey.GetValue("EnablePrivateGroups", "0")) == "1",
                BrowseResultSource = Convert.ToString(serverKey.GetValue("BrowseResultSource", LocalService.Service.SearchRequestUrl.LocalResultsSourceId))
            };

            server.CustomResultSourceRelativeSitePath = serverKey.GetValue("CustomResultSourceRelativeSitePath", string.Empty)?.ToString() ?? string.Empty;
            server.AssignPredictiveEmailFilingTags = Convert.ToString(serverKey.GetValue("AssignPredictiveEmailFilingTags", "0")) == "1";
            server.hideInTreeView = Convert.ToString(serverKey.GetValue("DontShowInTree", "0")) == "1";
            server.authenticationMethod = (string)serverKey.GetValue("AuthenticationMethod", "");
            server.compression = Convert.ToString(serverKey.GetValue("Compression", "0")) == "1";
            server.gatewayFormsAuth = Convert.ToString(serverKey.GetValue("GatewayFormsAuth", "0")) == "1";
            server.Subscriptions = Convert.ToString(serverKey.GetValue("SubscriptionsEnabled", "0")) == "1";
            server.SubscriptionsServerRelativePath = Convert.ToString(serverKey.GetValue("SubscriptionsServerRelativePath", ""));
            server.IsFromGroupPolicy = Convert.ToString(serverKey.GetValue("IsFromGroupPolicy", "0")) == "1";
            server.SiteGroupingOptions = (ServiceTypes.SiteGrouping)serverKey.GetValue("SiteGroupingOptions", 3);
            server.SiteGroupsToIgnoreText = (string)serverKey.GetValue("SiteGroupsToIgnore", string.Empty);
            server.ListsBaseTemplatesText = serverKey.GetValue("ListsBaseTemplates")?.ToString();

            server.SupportsCompliance = Convert.ToString(serverKey.GetValue("SupportsCompliance", "0")) == "1";
            
            server.AllowAuditAccessAllUsers = Convert.ToString(serverKey.GetValue("AllowAuditAccessAllUsers", "0")) == "1";
            
            server.SupportsMetadataNavigation = Convert.ToString(serverKey.GetValue("SupportsMetaDataNavigation", "0")) == "1";
            server.SupportsKeyFilters = Convert.ToString(serverKey.GetValue("SupportsKeyFilters", "0")) == "1";

            // A blank FarmId maps to Guid.Empty rather than failing.
            server.FarmId = !string.IsNullOrWhiteSpace((string)serverKey.GetValue("FarmId", ""))
                ? new Guid((string)serverKey.GetValue("FarmId", "")) : Guid.Empty;

            server.webServicePath = Convert.ToString(serverKey.GetValue("WebServicePath"));

            // -1 marks an absent ServerType, which selects the default type.
            var serverTypeId = Convert.ToInt32(serverKey.GetValue("ServerType", -1));
            server.ServerType = serverTypeId != -1 ? ServiceTypes.ServerType.GetServerType(serverTypeId) : ServiceTypes.ServerType.DefaultType();

            // An empty service path falls back to the server type's own default path.
            if (string.IsNullOrEmpty(server.webServicePath))
            {
                server.webServicePath = server.ServerType.defaultServicePath;
            }

            // The type's flags only give defaults; explicit IsMoss, IsServer2010,
            // IsFoundation2010, IsLite or Is365 values in the key override them.
            var defaultIsMoss = server.ServerType.IsMoss ? "1" : "0";
            var defaultIsServer2010 = server.ServerType.IsServer2010 ? "1" : "0";
            var defaultIsFoundation2010 = server.ServerType.IsFoundation2010 ? "1" : "0";
            var defaultIsLite = server.ServerType.IsLite ? "1" : "0";
            var defaultIs365 = server.ServerType.Is365 ? "1" : "0";
            // When ServerUtils.Is365 returns true for the original path text, IsLite and Is365 are
            // forced on whatever the registry says.
            bool isLiteUrl = DMFUtilities.ServerUtils.Is365(server.path.OriginalString);

            server.isMOSS = Convert.ToString(serverKey.GetValue("IsMoss", defaultIsMoss)) == "1";
            server.isFoundation2010 = Convert.ToString(serverKey.GetValue("IsFoundation2010", defaultIsFoundation2010)) == "1";
            server.isServer2010 = Convert.ToString(serverKey.GetValue("IsServer2010", defaultIsServer2010)) == "1";
            server.IsLite = isLiteUrl || Convert.ToString(serverKey.GetValue("IsLite", defaultIsLite)) == "1";
            server.Is365 = isLiteUrl || Convert.ToString(serverKey.GetValue("Is365", defaultIs365)) == "1";

            return server;
        }

        /// <summary>
        /// Writes one server to the subkey named by its Title, creating the parent key and the
        /// subkey as needed. Booleans are written as bool.GetHashCode(), which is 1 for true and 0
        /// for false, so the DWORD 0/1 reads back correctly through loadServer.
        /// </summary>
        public static void saveServer(ServiceTypes.Server s)
        {
            Trace.WriteInformation($"Saving Server to registry Title:{s.Title} Path:{s.path}");
            var parentKey = Registry.CurrentUser.OpenSubKey(ServersRegistryRootLocation, true) ?? Registry.CurrentUser.CreateSubKey(ServersRegistryRootLocation, RegistryKeyPermissionCheck.ReadWriteSubTree);

            if (parentKey == null)
            {
                throw new Exception("Unable to create registry key HKCU\\" + ServersRegistryRootLocation);
            }              
            
            // A backslash is the registry path separator and would make the title create a nested
            // key, so such titles are rejected.
            if (s.Title.Contains(@"\"))
                throw new Exception("Server name " + s.Title + @" contains illegal character '\'");

            var serverKey = parentKey.OpenSubKey(s.Title, true) ?? parentKey.CreateSubKey(s.Title);
            if (serverKey == null)
            {
                Trace.WriteError("Server Key returned null reference. Cannot Save Server \"" + s.Title + "\".");
                return;
            }

            // The Uri is not an int, so SetValue stores it as a string through ToString.
            serverKey.SetValue("Path", s.path);
            // TimeOut is stored as a string; loadServer reads it back with Convert.ToInt32.
            serverKey.SetValue("TimeOut", Convert.ToString(s.timeout));
            serverKey.SetValue("AllowSearch", s.search.GetHashCode());
            serverKey.SetValue("DontShowInTree", s.hideInTreeView.GetHashCode());
            serverKey.SetValue("ServerType", s.ServerType.Id);
            serverKey.SetValue("EnableTracking", s.EnableTracking.GetHashCode());
            serverKey.SetValue("EnablePrivateGroups", s.EnablePrivateGroups.GetHashCode());
            serverKey.SetValue("BrowseResultSource", s.BrowseResultSource);
            serverKey.SetValue("CustomResultSourceRelativeSitePath", s.CustomResultSourceRelativeSitePath ?? string.Empty);
            serverKey.SetValue("AssignPredictiveEmailFilingTags", s.AssignPredictiveEmailFilingTags.GetHashCode());
            serverKey.SetValue("SubscriptionsEnabled", s.Subscriptions.GetHashCode());
            serverKey.SetValue("SubscriptionsServerRelativePath", s.SubscriptionsServerRelativePath ?? string.Empty);
            serverKey.SetValue("IsFromGroupPolicy", s.IsFromGroupPolicy.GetHashCode());
            serverKey.SetValue("FarmId", s.FarmId.ToString());

            // For Lite servers these connection and capability values are not written, so a reload
            // uses any values already in the key or the defaults in loadServer.
            if (!Convert.ToBoolean(s.IsLite))
            {
                serverKey.SetValue("WebServicePath", s.webServicePath.Trim('/'));
                serverKey.SetValue("FormsAuth", s.formAuthentication.GetHashCode());
                serverKey.SetValue("AuthenticationMethod", s.authenticationMethod ?? string.Empty);
                serverKey.SetValue("GatewayFormsAuth", s.gatewayFormsAuth.GetHashCode());
                serverKey.SetValue("Compression", s.compression.GetHashCode());
                serverKey.SetValue("IsServer2010", s.isServer2010.GetHashCode());
                serverKey.SetValue("IsMoss", s.isMOSS.GetHashCode());
                serverKey.SetValue("IsFoundation2010", s.isFoundation2010.GetHashCode());

                serverKey.SetValue("AllowAuditAccessAllUsers", s.AllowAuditAccessAllUsers.GetHashCode());

                serverKey.SetValue("SupportsMetaDataNavigation", s.SupportsMetadataNavigation.GetHashCode());

                serverKey.SetValue("SupportsKeyFilters", s.SupportsKeyFilters.GetHashCode());
            }

            serverKey.SetValue("SupportsCompliance", s.SupportsCompliance.GetHashCode());
            serverKey.SetValue("SiteGroupingOptions", (int)s.SiteGroupingOptions);
            serverKey.SetValue("SiteGroupsToIgnore", s.SiteGroupsToIgnoreText ?? string.Empty);

            // Only the server subkey is closed here.
            serverKey.Close();
        }

        /// <summary>
        /// Merges policy servers into the user list in place. A policy server with no Matches
        /// counterpart is inserted at its sorted position. A matching user entry has its settings
        /// overwritten by the policy values and is flagged as from policy. Errors are logged and
        /// swallowed, so the list may be left partly merged.
        /// </summary>
        public static void AddPolicyServersToUsersServers(List<ServiceTypes.Server> userServers)
        {
            try 
	        {
                var policyServers = getServersFromPolicy();

                foreach (var p in policyServers)
                {
                    var serverMatch = userServers.FirstOrDefault(u => u.Matches(p));

                    if (serverMatch == null)
                    {
                        int pos = userServers.Where(q => string.Compare(q.Title, p.Title, true, Thread.CurrentThread.CurrentUICulture) < 0).OrderBy(q => q.Title).Count();
                        userServers.Insert(pos, p);
                    }
                    else
                    {
                        // The user entry keeps its own FarmId, IsLite, Is365,
                        // ListsBaseTemplatesText and originalName; every other loaded setting is
                        // taken from policy.
                        serverMatch.Title = p.Title;  
                        serverMatch.search = p.search;
                        serverMatch.authenticationMethod = p.authenticationMethod;
                        serverMatch.compression = p.compression;
                        serverMatch.hideInTreeView = p.hideInTreeView;
                        serverMatch.EnableTracking = p.EnableTracking;
                        serverMatch.EnablePrivateGroups = p.EnablePrivateGroups;
                        serverMatch.BrowseResultSource = p.BrowseResultSource;
                        serverMatch.CustomResultSourceRelativeSitePath = p.CustomResultSourceRelativeSitePath;
                        serverMatch.AssignPredictiveEmailFilingTags = p.AssignPredictiveEmailFilingTags;
                        serverMatch.Subscriptions = p.Subscriptions;
                        serverMatch.SubscriptionsServerRelativePath = p.SubscriptionsServerRelativePath;
                        serverMatch.formAuthentication = p.formAuthentication;
                        serverMatch.gatewayFormsAuth = p.gatewayFormsAuth;
                        serverMatch.IsFromGroupPolicy = true;
                        serverMatch.path = p.path;
                        serverMatch.ServerType = p.ServerType;
                        serverMatch.timeout = p.timeout;
                        serverMatch.webServicePath = p.webServicePath;
                        serverMatch.isServer2010 = p.isServer2010;
                        serverMatch.isMOSS = p.isMOSS;
                        serverMatch.isFoundation2010 = p.isFoundation2010;
                        serverMatch.SupportsCompliance = p.SupportsCompliance;
                        serverMatch.AllowAuditAccessAllUsers = p.AllowAuditAccessAllUsers;
                        serverMatch.SupportsMetadataNavigation = p.SupportsMetadataNavigation;
                        serverMatch.SupportsKeyFilters = p.SupportsKeyFilters;
                        serverMatch.SiteGroupsToIgnoreText = p.SiteGroupsToIgnoreText;
                        serverMatch.SiteGroupingOptions = p.SiteGroupingOptions;
                    }
                }

                // Must run after the merge so that entries just matched or inserted count as
                // present in policy.
                RemoveDisabledPolicyServers(userServers, policyServers);
	        }
	        catch(Exception e)
	        {
                Trace.WriteError(e);
	        }
        }

        /// <summary>
        /// Removes user entries flagged as from group policy that no longer match any current
        /// policy server. That flag is saved to and loaded from the user key, so a server withdrawn
        /// from policy disappears on the next load.
        /// </summary>
        public static void RemoveDisabledPolicyServers(List<ServiceTypes.Server> userServers, List<ServiceTypes.Server> policyServers)
        {
            // ToList is needed so the removals below do not change userServers while the query
            // over it is still being enumerated.
            var serversToRemove = userServers.Where(u => u.IsFromGroupPolicy && policyServers.Count(u.Matches) == 0).ToList();

            if (!serversToRemove.Any())
            {
                return;
            }

            serversToRemove.ForEach(s => userServers.Remove(s));
        }

        /// <summary>
        /// Makes the user Servers key mirror the list: first subkeys with no matching title are
        /// deleted, then each server is written. Errors are logged and rethrown.
        /// </summary>
        public static void save(List<ServiceTypes.Server> sc)
        {
            try
            {
                Trace.WriteInformation("Saving Servers to registry");
                var parentKey = Registry.CurrentUser.OpenSubKey(ServersRegistryRootLocation, true) ?? Registry.CurrentUser.CreateSubKey(ServersRegistryRootLocation, RegistryKeyPermissionCheck.ReadWriteSubTree);

                if (parentKey == null)
                {
                    throw new Exception("Unable to create registry key HKCU\\" + ServersRegistryRootLocation);
                }

                using (parentKey)
                {
                    //first remove servers that are no longer there;                
                    foreach (var existingServer in parentKey.GetSubKeyNames())
                    {
                        // Titles are matched to key names case-insensitively. Example: stored keys
                        // "Intranet" and "Old" with a list holding only "intranet" deletes "Old"
                        // and keeps "Intranet".
                        if (!sc.Any(p => p.Title.ToLowerInvariant() == existingServer.ToLowerInvariant()))
                        {
                            // When the deleted key is the current search server, that setting is
                            // cleared so it does not point at a missing server.
                            if (DMFRegistryInterface.GetSearchServer() == existingServer)
                            {
                                DMFRegistryInterface.SetSearchServer("");
                            }

                            parentKey.DeleteSubKeyTree(existingServer);
                        }
                    }

                    foreach (var s in sc)
                    {
                        // saveServer opens the parent key again by itself for each server.
                        saveServer(s);
                    }
                }
            }
            catch (Exception e)
            {
                Trace.WriteError(e);
                throw;
            }
        }
    }
}
