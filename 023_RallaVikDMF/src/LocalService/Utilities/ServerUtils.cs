/*
 * Finds a server in the list from LocalServiceTray.GetServers by URL, title or host and port, and
 * stores per-server settings in dictionaries kept under fixed keys in LocalServiceCache.Default.
 * Uri lookups are cached under a key built from "WebAppVMServer" and the path. When no single
 * server matches, the cached tree of web apps is searched for one holding the path as a child
 * site. Each Set method creates its dictionary on first use and overwrites the entry for a path.
 * The Get methods return null or an empty collection when nothing was stored.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using RallaVik.DMF.WPFExtensions.Models;
using DMFUtilities;
using RallaVik.DMF.ServiceTypes;
using System.Globalization;

namespace RallaVik.DMF.LocalService.Utilities
{
    public class ServerUtils
    {
        /// <summary>
        /// Input starting with "http" in any case, which includes "https", is parsed as a Uri and
        /// may also match on host and port. Any other input matches only on path or title. A string
        /// that starts with "http" but is not a valid absolute URI makes the Uri constructor throw,
        /// and nothing here catches it.
        /// </summary>
        public static Server GetServer(string pathortitle)
        {
            List<Server> servers = LocalServiceTray.GetServers();

            IEnumerable<Server> server;
            if (pathortitle.ToLowerInvariant().StartsWith("http"))
            {
                var targetUri = new Uri(pathortitle);
                // Test on path or title first;
                server = from p in servers
                         where p.path.ToString().Trim(new[] { '/' }).ToLowerInvariant() == pathortitle.Trim(new[] { '/' }).ToLowerInvariant() ||
                                       p.Title.ToString().ToLowerInvariant() == pathortitle.ToLowerInvariant() ||
                                       (p.path.Host.ToLowerInvariant() == targetUri.Host.ToLowerInvariant() && p.path.Port == targetUri.Port)
                         select p;

                // A match must be unique: if two servers share a host and port, or one server's
                // title equals another's path, the result is null rather than either server.
                if (server.Count() == 1)
                {
                    return server.First();
                }

                return null;
            }

            // There is no host and port test here because the input is not parsed as a Uri.
            server = from p in servers
                     where p.path.ToString().Trim(new[] { '/' }).ToLowerInvariant() == pathortitle.Trim(new[] { '/' }).ToLowerInvariant() ||
                                   p.Title.ToString().ToLowerInvariant() == pathortitle.ToLowerInvariant()
                     select p;

            if (server.Count() == 1)
            {
                return server.First();
            }

            return null;
        }

        public static Server GetServer(Uri path)
        {
            // A cache hit returns at once without reading the server list again.
            string key = LocalServiceCache.BuildCacheKey("WebAppVMServer", path.ToString());
            if (LocalServiceCache.Default.TryGetValue(key, out Server server))
                return server;

            var servers = from p in LocalServiceTray.GetServers()
                          where p.path.ToString().Trim(new[] { '/' }).ToLowerInvariant() == path.ToString().Trim(new[] { '/' }).ToLowerInvariant() ||
                                p.path.Host.ToLowerInvariant() == path.Host.ToLowerInvariant() && p.path.Port == path.Port
                          select p;

            if (servers.Count() == 1)
            {
                Server w = servers.First();
                // Only a unique match is cached here.
                LocalServiceCache.Default.Set(key, w, (System.Runtime.Caching.CacheItemPolicy)null);
                return w;
            }

            // Zero or several matches fall through to the parent lookup, which uses the same cache
            // key.
            return GetParentServerFromPath(path);
        }

        static Server GetParentServerFromPath(Uri path)
        {
            try
            {
                string cachekey = LocalServiceCache.BuildCacheKey("WebAppVMServer", path.ToString());

                if (LocalServiceCache.Default.TryGetValue(cachekey, out Server cachedserver))
                    return cachedserver;

                // Only the first web app whose ChildSiteExists accepts the path is used. Its
                // server is resolved through the string overload, so that lookup's uniqueness rule
                // also applies here.
                foreach (WebAppVM webAppVm in LocalServiceTray.GetCachedTree().WebApps.Where(p => p.ChildSiteExists(path.OriginalString)))
                {
                    Server w = GetServer(webAppVm.Server.Path.OriginalString);
                    LocalServiceCache.Default.Set(cachekey, w, (System.Runtime.Caching.CacheItemPolicy)null);
                    return w;
                }
                Trace.WriteError(String.Format(CultureInfo.CurrentCulture, "Server {0} does not exist in your server list", path));
                return null;
            }
            catch (Exception)
            {
                // Any exception is logged with the same message as a miss and gives null.
                Trace.WriteError(String.Format(CultureInfo.CurrentCulture, "Server {0} does not exist in your server list", path));
                return null;
            }
        }

        public static void SetSearchSiteTreeConfig(string serverPath, XDocument configdata)
        {
            const string cachekey = "SearchSiteTreeConfig";
            // The dictionary ignores case in its keys and is changed in place, so
            // GetSearchSiteTreeConfig sees the new entry without storing the cache item again.
            var cacheobject = LocalServiceCache.Default.AddOrGetExisting(cachekey, () => new Dictionary<string, XDocument>(StringComparer.OrdinalIgnoreCase), null);
            cacheobject[serverPath] = configdata;
        }

        public static XDocument GetSearchSiteTreeConfig(string serverPath)
        {
            const string cachekey = "SearchSiteTreeConfig";

            if (LocalServiceCache.Default.TryGetValue(cachekey, out Dictionary<string, XDocument> cachedobject))
            {
                if (cachedobject.TryGetValue(serverPath, out XDocument value))
                    return value;
            }

            return null;
        }

        public static void SetExcludedSiteCollections(string serverPath, string sites)
        {
            const string cachekey = "ExcludedSiteCollections";
            var cacheobject = LocalServiceCache.Default.AddOrGetExisting(cachekey, () => new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase), null);
            // For example, "a;;b" gives ["a","b"]. Null or empty input stores an empty list,
            // replacing any earlier entry.
            cacheobject[serverPath] = !String.IsNullOrEmpty(sites) ? new List<string>(sites.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)) : new List<string>();
        }

        public static List<string> GetExcludedSiteCollections(string serverPath)
        {
            const string cachekey = "ExcludedSiteCollections";

            if (LocalServiceCache.Default.TryGetValue(cachekey, out Dictionary<string, List<string>> cachedobject))
            {
                if (cachedobject.TryGetValue(serverPath, out List<string> value))
                    return value;
            }

            // A new empty list is returned on each miss and is not stored in the cache.
            return new List<string>();
        }

        public static void SetExcludedServers(string serverPath, string servers, string serverMessage)
        {
            try
            {
                const string cachekey = "ExcludedServers";
                var cacheobject = LocalServiceCache.Default.AddOrGetExisting(cachekey, () => new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase), null);

                List<string> listserver = !String.IsNullOrEmpty(servers) ? new List<string>(servers.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)) : new List<string>();

                var dictionarymatchinglistserver = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

                foreach (var s in listserver)
                {
                    // Every listed server maps to the same message, and names that differ only in
                    // case collapse into a single entry.
                    dictionarymatchinglistserver[s] = serverMessage;
                }

                cacheobject[serverPath.Trim(new[] { '/' })] = dictionarymatchinglistserver;
            }
            catch (Exception ex)
            {
                // Failures are logged and not rethrown; for example, a null serverPath throws in
                // Trim and ends here.
                Trace.WriteError(ex.ToString());
            }
        }

        public static Dictionary<string, string> GetExcludedServers(string serverPath)
        {
            const string cachekey = "ExcludedServers";

            if (LocalServiceCache.Default.TryGetValue(cachekey, out Dictionary<string, Dictionary<string, string>> cachedobject))
            {
                // A null or empty path returns an empty dictionary instead of being looked up.
                if (!String.IsNullOrEmpty(serverPath) && cachedobject.TryGetValue(serverPath.Trim(new[] { '/' }), out Dictionary<string, string> value))
                    return value;
            }

            return new Dictionary<string, string>();
        }

        public static void ReloadServers()
        {
            // The returned list is discarded.
            LocalServiceTray.GetServers();
        }

        public static XElement GetServerCultureInfo(string webUrl)
        {
            if (String.IsNullOrEmpty(webUrl))
            {
                // The LCID is already an int, and Convert.ToInt32 only passes it through. Passing
                // false as useUserOverride gives the culture's default date and time patterns, not
                // the user's custom ones.
                var culture = new CultureInfo(Convert.ToInt32(CultureInfo.CurrentCulture.LCID), false);
                return new XElement("server",
                    new XAttribute("lcid", Convert.ToInt32(CultureInfo.CurrentCulture.LCID)),
                    new XAttribute("dateonlyformat", culture.DateTimeFormat.ShortDatePattern),
                    new XAttribute("timeformat", culture.DateTimeFormat.ShortTimePattern)
                    );
            }

            try
            {
                // The URL's authority selects the entry in ServerCollection.Current that is passed
                // with the URL. The element is built from the returned locale id.
                var regionalsettings = LiteServerUtils.GetRegionalSettingsData(webUrl, ServerCollection.Current[DMFStringProcessing.GetPathAuthority(webUrl)]);
                var culture = new CultureInfo(regionalsettings.LocaleId, false);
                return new XElement("server",
                    new XAttribute("lcid", regionalsettings.LocaleId),
                    new XAttribute("dateonlyformat", culture.DateTimeFormat.ShortDatePattern),
                    new XAttribute("timeformat", culture.DateTimeFormat.ShortTimePattern)
                    );
            }
            catch (Exception)
            {
                // Any failure gives the same current-culture element as an empty URL.
                var culture = new CultureInfo(Convert.ToInt32(CultureInfo.CurrentCulture.LCID), false);
                return new XElement("server",
                    new XAttribute("lcid", Convert.ToInt32(CultureInfo.CurrentCulture.LCID)),
                    new XAttribute("dateonlyformat", culture.DateTimeFormat.ShortDatePattern),
                    new XAttribute("timeformat", culture.DateTimeFormat.ShortTimePattern)
                    );
            }

        }

    }
}
