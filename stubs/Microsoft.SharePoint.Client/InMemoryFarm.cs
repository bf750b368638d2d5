// Part of the stand-in for SharePoint CSOM (not served here): the stand-in keeps its object model in memory.
// A test (or a host) adds site collections to this farm; a ClientContext whose URL lies in a site collection
// of the farm works against it. For any other URL the context reads the server's site collections into the
// same object model and sends back what it changed (ServerFarm).
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint.Client.Taxonomy;

namespace Microsoft.SharePoint.Client
{
    public static class InMemoryFarm
    {
        private static readonly List<Site> s_sites = new List<Site>();
        private static readonly Dictionary<string, TermStore> s_termStores = new Dictionary<string, TermStore>(StringComparer.OrdinalIgnoreCase);

        /// <summary>The failure to report at the next query, per logical flow of control (it follows ExecuteQueryAsync's task).</summary>
        private static readonly System.Threading.AsyncLocal<System.Runtime.CompilerServices.StrongBox<Exception>> s_pending =
            new System.Threading.AsyncLocal<System.Runtime.CompilerServices.StrongBox<Exception>>();

        /// <summary>The version the farm reports as ClientRuntimeContext.ServerLibraryVersion.</summary>
        public static Version ServerLibraryVersion { get; set; } = new Version(16, 0, 10337, 12109);

        /// <summary>The login name of the user the farm serves (ClientContext has no other identity here).</summary>
        public static string CurrentUserLoginName { get; set; } = "i:0#.w|domain\\user";

        /// <summary>The permissions the current user has on every web.</summary>
        public static BasePermissions CurrentUserPermissions { get; set; } = BasePermissions.Full();

        public static IReadOnlyList<Site> Sites => s_sites;

        /// <summary>Adds a site collection whose root web uses the given template, e.g. "STS#3".</summary>
        public static Site AddSite(string url, string title, string webTemplateAndConfiguration, int language = 1033)
        {
            url = Normalise(url);
            ClientContext context = new ClientContext(url);
            Site site = new Site(context) { Id = Guid.NewGuid(), Url = url };
            site.RootWeb = Web.Create(context, site, null, url, title, webTemplateAndConfiguration, language);
            s_sites.Add(site);
            return site;
        }

        public static void Clear()
        {
            s_sites.Clear();
            s_termStores.Clear();
            s_pending.Value = null;
        }

        internal static string Normalise(string url) => url?.TrimEnd('/');

        internal static Site FindSite(string url)
        {
            url = Normalise(url);
            return url == null ? null : s_sites.Where(s => url.Equals(s.Url, StringComparison.OrdinalIgnoreCase) || url.StartsWith(s.Url + "/", StringComparison.OrdinalIgnoreCase))
                .OrderByDescending(s => s.Url.Length).FirstOrDefault();
        }

        /// <summary>The site collection holding the context's URL: of this farm, else of the server the context reads.</summary>
        internal static Site SiteOf(ClientRuntimeContext context) => FindSite(context.Url) ?? (context as ClientContext)?.Server?.FindSite(context.Url);

        /// <summary>The site collections a context works on: this farm's, or those of the server the context reads.</summary>
        internal static IReadOnlyList<Site> SitesOf(ClientRuntimeContext context) => Holds(context.Url) ? s_sites : (context as ClientContext)?.Server?.Sites ?? new List<Site>();

        internal static Web FindWeb(string url)
        {
            url = Normalise(url);
            return FindSite(url)?.AllWebs().FirstOrDefault(w => w.Url.Equals(url, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>True for a URL the farm answers: a site collection's URL, a URL below one, or the tenant admin site.</summary>
        internal static bool Holds(string url)
        {
            return FindSite(url) != null || (IsAdminUrl(url) && s_sites.Any(s => HostOf(s.Url).Equals(HostOf(url).Replace("-admin.", "."), StringComparison.OrdinalIgnoreCase)));
        }

        internal static bool IsAdminUrl(string url) => HostOf(url).Contains("-admin.");

        internal static string HostOf(string url) => Uri.TryCreate(url, UriKind.Absolute, out Uri uri) ? uri.Host : string.Empty;

        internal static TermStore GetTermStore(ClientRuntimeContext context)
        {
            string host = HostOf(context.Url).Replace("-admin.", ".");
            if (!s_termStores.TryGetValue(host, out TermStore store))
            {
                store = new TermStore(context) { Id = Guid.NewGuid(), Name = "Managed Metadata Service" };
                s_termStores.Add(host, store);
            }
            return store;
        }

        /// <summary>Records a failure the server reports when the current query is executed.</summary>
        internal static void Fail(string message, string serverErrorTypeName = "System.ArgumentException")
        {
            if (s_pending.Value == null)
            {
                s_pending.Value = new System.Runtime.CompilerServices.StrongBox<Exception>();
            }
            if (s_pending.Value.Value == null)
            {
                s_pending.Value.Value = new ServerException(message, serverErrorTypeName);
            }
        }

        /// <summary>Executes the query: throws the first failure recorded since the last query.</summary>
        internal static void Execute()
        {
            Exception pending = s_pending.Value?.Value;
            if (pending != null)
            {
                s_pending.Value.Value = null;
            }
            if (pending != null)
            {
                throw pending;
            }
        }
    }
}
