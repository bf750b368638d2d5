using System;
using System.Collections.Concurrent;
using System.Globalization;
using System.Threading;
using System.Xml.Linq;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// The cultures (regional settings) of SharePoint webs, read through the local service once
    /// per URL, and the culture conversions of list values.
    /// </summary>
    public static class CultureInfoUtils
    {
        private static readonly ConcurrentDictionary<string, CultureInfo> s_webCultures =
            new ConcurrentDictionary<string, CultureInfo>(StringComparer.OrdinalIgnoreCase);

        /// <summary>The culture of the web holding the URL (see GetWebsCultureInfo).</summary>
        public static CultureInfo GetCultureInfo(string url, Server server, bool fallBackToCurrentCulture) =>
            GetWebsCultureInfo(url, server, fallBackToCurrentCulture);

        /// <summary>
        /// The culture of the web's regional settings; when it cannot be told (no URL or server,
        /// the service fails) the current culture if fallBackToCurrentCulture, else null.
        /// </summary>
        public static CultureInfo GetWebsCultureInfo(string webUrl, Server server, bool fallBackToCurrentCulture)
        {
            CultureInfo culture = null;
            if (!string.IsNullOrWhiteSpace(webUrl) && server != null)
            {
                try
                {
                    culture = s_webCultures.GetOrAdd(webUrl.Trim().TrimEnd('/'), ReadWebCulture);
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteWarning($"Culture of '{webUrl}' not known: {ex.Message}");
                }
            }

            return culture ?? (fallBackToCurrentCulture ? Thread.CurrentThread.CurrentCulture : null);
        }

        /// <summary>
        /// A date typed in the web's culture (lcid, else the culture of the web at url) as the ISO 8601
        /// value of a CAML query; an empty string when it is no date.
        /// </summary>
        public static string GetServerFormattedDate(string url, string value, int webCultureLcid)
        {
            var culture = webCultureLcid > 0
                ? new CultureInfo(webCultureLcid, false)
                : GetWebsCultureInfo(url, ServerCollectionEntry(url), true);
            return DateTime.TryParse(value, culture, DateTimeStyles.None, out var date)
                ? date.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)
                : string.Empty;
        }

        /// <summary>The culture a currency field shows its values in: the field's LCID, else the UI culture.</summary>
        public static CultureInfo GetCurrencyCultureFromFieldValue(FieldValue fieldValue)
        {
            try
            {
                if (fieldValue?.Field?.LCID is int lcid && lcid > 0) return new CultureInfo(lcid, false);
            }
            catch (CultureNotFoundException)
            {
            }

            return Thread.CurrentThread.CurrentUICulture;
        }

        private static CultureInfo ReadWebCulture(string webUrl)
        {
            XElement info = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => { info = proxy.GetServerCultureInfo(webUrl); });
            var lcid = (int?)info?.Attribute("lcid");
            return lcid > 0 ? new CultureInfo(lcid.Value, false) : null;
        }

        private static Server ServerCollectionEntry(string url) =>
            string.IsNullOrWhiteSpace(url) ? null : DMFUtilities.ServerCollection.Current[DMFUtilities.UrlUtility.GetServerUrlFromUrl(url)];
    }
}
