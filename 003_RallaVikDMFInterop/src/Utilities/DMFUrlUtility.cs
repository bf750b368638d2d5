using System;
using DMFUtilities;

namespace RallaVik.DMF.Interop.Utilities
{
    public static class DMFUrlUtility
    {
        /// <summary>
        /// Gets the server relative URL given a full URL.
        /// </summary>
        /// <remarks>This method assumes the URL is FQDN by nature.</remarks>
        /// <param name="url">A Url to a SharePoint resource</param>
        /// <returns>Server relative path, i.e., /SiteName/path/to/resource</returns>
        public static string GetServerRelativeUrl(string url)
        {
            return DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(url);
        }

        /// <summary>
        /// Check if a specified SharePoint 2013 on-premises/online site collection is being crawled in a way that special characters in a path are supported so that they can be retrieved in the managed metadata value. 
        /// </summary>
        /// <remarks>
        /// The following special characters are not allowed in a folder name or file name by DMF: "\ * : < > ? / | ( )" unless %5F special escaping is supported in a file path by the Search Server.
        /// </remarks>
        /// <param name="url">The full url to test.</param>
        /// <returns>Whether or not the SharePoint on-premises or online Site Collection supports %5F path selector escaping.</returns>
        public static bool SupportsSpecialCharactersInPath(string url)
        {
            return ServerUtils.ServerSupportsPathSelector(url);
        }

        /// <summary>
        /// Escape single quotes and then URI safe encode all reserved or unsafe characters.
        /// </summary>
        /// <remarks>
        /// This method does the following:
        /// 1. Replaces all single quotes with double single quotes, escaping the character in OData
        /// 2. Percent encoding for unsafe characters in RFC 3986 section 2.1.1: <space> < > # % { } | \ ^ [ ] ` /
        /// 3. Escapes URI reserved characters in RFC 3986 section 2.2.2: : / ? # [ ] @ ! $ & ' ( ) | + , ;
        /// </remarks>
        /// <param name="urlComponent">The component of a URL to be escaped</param>
        /// <returns>The URL component escaped with single quotes (') and URI safe</returns>
        public static string EscapeAndEncodeUrlComponent(string urlComponent)
        {
            // Quotes are doubled before encoding, so "O'Neil" becomes "O''Neil" and then
            // "O%27%27Neil".
            return Uri.EscapeDataString(urlComponent.Replace("'", "''"));
        }

        /// <summary>
        /// Determine if a web address is "Sharepoint 365"
        /// </summary>
        /// <param name="url"></param>
        /// <returns></returns>
        public static bool Is365(string url)
        {
            return ServerUtils.Is365(url);
        }
    }
}
