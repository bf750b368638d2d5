/*
 * Provides URL helpers: joining and trimming slashes with optional unescaping, telling whether a
 * URL is SharePoint Online by matching its host suffix against SPOAuthorities to get the cloud
 * instance, and recognising AAD login URLs by matching their prefix against AADLoginEndpoints.
 * Both lookup tables are read-only dictionaries built once.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace RallaVik.SharePoint.WebServices.Core
{
    public static class UrlUtility
    {
        internal static string Combine(string baseUrl, string relativeUrl, bool urlDecode)
        {
            var url = $"{baseUrl.TrimEnd('/')}/{relativeUrl.TrimStart('/')}";
            // Unescaping applies to the whole combined URL, including the base part.
            return urlDecode ? Uri.UnescapeDataString(url) : url;
        }

        internal static string Combine(string baseUrl, string relativeUrl)
        {
            return Combine(baseUrl, relativeUrl, urlDecode: false);
        }

        internal static string TrimSlashes(string url, bool urlDecode)
        {
            if (url is null)
            {
                return null;
            }
            // Removes every leading and trailing slash. For example, "//sites/x/" becomes
            // "sites/x". Null in gives null out.
            var decoded = url.Trim('/');
            return urlDecode ? Uri.UnescapeDataString(decoded) : decoded;
        }

        internal static string TrimSlashes(string url)
        {
            return TrimSlashes(url, urlDecode: false);
        }

        public static bool IsSharePointOnline(string path)
        {
            return IsSharePointOnline(path, out _);
        }

        public static bool IsSharePointOnline(string path, out AzureCloudInstance cloudInstance)
        {
            // Relative or malformed strings report false with AzureCloudInstance.None instead of
            // throwing.
            if (!Uri.TryCreate(path, UriKind.Absolute, out var rootUrl))
            {
                cloudInstance = AzureCloudInstance.None;
                return false;
            }
            return IsSharePointOnline(rootUrl, out cloudInstance);
        }

        public static bool IsSharePointOnline(Uri path)
        {
            return IsSharePointOnline(path, out _);
        }

        public static bool IsSharePointOnline(Uri path, out AzureCloudInstance cloudInstance)
        {
            cloudInstance = AzureCloudInstance.None;
            var rootHost = path.GetLeftPart(UriPartial.Authority);
            // SingleOrDefault throws if two keys match, so any new suffix must not be an ending of
            // another key.
            var spoAuthority = SPOAuthorities.Keys.SingleOrDefault(x => rootHost.EndsWith(x, StringComparison.OrdinalIgnoreCase));
            var result = !string.IsNullOrWhiteSpace(spoAuthority);
            if (result)
            {
                cloudInstance = SPOAuthorities[spoAuthority];
            }
            return result;
        }

        public static bool IsAadLoginEndpoint(string path)
        {
            // The comparison is a case-insensitive prefix test on the whole URL. Null or
            // whitespace returns false. None and Public share one URL, so that URL appears twice
            // in the values.
            return !string.IsNullOrWhiteSpace(path)
                && AADLoginEndpoints.Values.Any(x => path.StartsWith(x, StringComparison.OrdinalIgnoreCase));
        }

        public static ReadOnlyDictionary<AzureCloudInstance, string> AADLoginEndpoints { get; } = new(new Dictionary<AzureCloudInstance, string>()
        {
            { AzureCloudInstance.None, "https://login.microsoftonline.com" },
            { AzureCloudInstance.Public, "https://login.microsoftonline.com" },
            { AzureCloudInstance.China, "https://login.chinacloudapi.cn" },
            { AzureCloudInstance.Germany, "https://login.microsoftonline.de" },
            { AzureCloudInstance.USGovernment, "https://login.microsoftonline.us" },
        });

        // https://docs.microsoft.com/en-us/sharepoint/dev/spfx/unique-urls-and-endpoints-for-azure-ad-app-registration#office-365-mt-and-spo-endpoints
        public static ReadOnlyDictionary<string, AzureCloudInstance> SPOAuthorities { get; } = new(new Dictionary<string, AzureCloudInstance>(StringComparer.OrdinalIgnoreCase)
        {
            { "sharepoint.com", AzureCloudInstance.Public },
            { "sharepoint.cn", AzureCloudInstance.China },
            { "sharepoint.de", AzureCloudInstance.Germany },
            { "sharepoint.us", AzureCloudInstance.USGovernment },
            { "sharepoint-mil.us", AzureCloudInstance.USGovernment }
        });
    }
}
