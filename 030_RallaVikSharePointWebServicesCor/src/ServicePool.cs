/*
 * Caches SOAP client objects process-wide and remembers which web URL each server path resolves
 * to. Clients are keyed by URL, compared without regard to case, together with their client type,
 * so one URL can hold one client per service type. A client drops out of the cache when it is
 * disposed. Both maps are concurrent dictionaries, so lookups and inserts may run on many threads.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Web;
using System.Web.Services.Protocols;

namespace RallaVik.SharePoint.WebServices.Core
{
    public static class ServicePool
    {
        private static ConcurrentDictionary<Tuple<string, Type>, SoapHttpClientProtocol> s_webServices = new ConcurrentDictionary<Tuple<string, Type>, SoapHttpClientProtocol>(ServicePoolEqualityComparer.Default);
        private static ConcurrentDictionary<string, string> s_webPathMap = new ConcurrentDictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public static void EnsurePath(ServiceAuthenticator wsa)
        {
            var path = UrlUtility.TrimSlashes(wsa.Path.ToString());
            // Lazy defers the GetWebUrl call until GetOrAdd finds the path unmapped, and a path
            // already flagged as a web path maps to its own untrimmed text. An existing mapping is
            // never replaced.
            var webUrl = new Lazy<string>(() => !wsa.PathIsWebPath ? wsa.GetWebUrl() : wsa.Path.ToString());

            s_webPathMap.GetOrAdd(path, key => webUrl.Value);
        }

        public static string MapPath(string path)
        {
            path = UrlUtility.TrimSlashes(path, true);
            if (!s_webPathMap.TryGetValue(path, out string webPath))
            {
                // A path never registered by EnsurePath comes back trimmed but otherwise
                // unchanged.
                return path;
            }

            return webPath;
        }

        public static T GetService<T>(string url) where T : SoapHttpClientProtocol, IServiceClient
        {
            if (!s_webServices.TryGetValue(new Tuple<string, Type>(url, typeof(T)), out SoapHttpClientProtocol service))
            {
                return null;
            }

            return (T)service;
        }

        public static void ClearServices()
        {
            s_webServices.Clear();
        }

        public static void EnsureService<T>(T service) where T : SoapHttpClientProtocol, IServiceClient
        {
            // A second client for the same URL and type replaces the first. The Disposed handler
            // removes the entry stored under the client's Url at the time it is disposed.
            s_webServices.AddOrUpdate(new Tuple<string, Type>(service.Url, typeof(T)), service, (key, existingService) => service);
            service.Disposed += (sender, e) => RemoveService(sender as T);
        }

        public static void RemoveService<T>(T service) where T : SoapHttpClientProtocol, IServiceClient
        {
            s_webServices.TryRemove(new Tuple<string, Type>(service.Url, typeof(T)), out SoapHttpClientProtocol serviceRemoved);
        }
    }

    internal class ServicePoolEqualityComparer : IEqualityComparer<Tuple<string, Type>>
    {
        public static ServicePoolEqualityComparer Default { get; } = new ServicePoolEqualityComparer();

        public bool Equals(Tuple<string, Type> x, Tuple<string, Type> y)
        {
            return StringComparer.OrdinalIgnoreCase.Equals(x.Item1, y.Item1) &&
                   x.Item2 == y.Item2;
        }

        public int GetHashCode(Tuple<string, Type> obj)
        {
            // Combines the case-insensitive URL hash and the type hash with XOR, so keys that
            // Equals treats as equal always get the same hash.
            return StringComparer.OrdinalIgnoreCase.GetHashCode(obj.Item1) ^ obj.Item2.GetHashCode();
        }
    }
}
