using System;
using System.Linq;
using System.Reflection;

namespace RallaVik.DMF.PnpCore.Helpers
{
    public static class UrlHelper
    {
        /// <summary>
        /// Get the parent url.
        /// </summary>
        /// <param name="path">Path in the URL format. Must be at least 2 segments. 
        /// For example: https://{tenant}.sharepoint.com/sites/site-name.</param>
        /// <returns>
        /// Parent URL. For example given a url
        /// https://{tenant}.sharepoint.com/sites/site-name
        /// will return
        /// https://{tenant}.sharepoint.com/sites
        ///</returns>
        /// <exception cref="ArgumentNullException"></exception>
        /// <exception cref="ArgumentException"></exception>
        public static string GetParentUrl(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                throw new ArgumentNullException(nameof(path), $"The {nameof(path)} parameter has not been specified.");
            }

            var pathTrimmed = path.TrimEnd(new[] { '/' });

            var uri = new Uri(pathTrimmed);
            if (uri.Segments.Count() > 1)
            {
                return pathTrimmed.Substring(0, pathTrimmed.LastIndexOf('/')).TrimEnd('/');
            }

            throw new ArgumentException($"{MethodBase.GetCurrentMethod().Name} received invalid path '{path}'.");
        }

        /// <summary>
        /// Get the last segment of a url.
        /// </summary>
        /// <param name="path">Path in the URL format. Must be at least 2 segments. 
        /// For example: https://{tenant}.sharepoint.com/sites/site-name.</param>
        /// <returns>
        /// Last segment of description. For example given a url
        /// https://{tenant}.sharepoint.com/sites/site-name
        /// will return
        /// site-name
        ///</returns>
        /// <exception cref="ArgumentNullException"></exception>
        /// <exception cref="ArgumentException"></exception>
        public static string GetLastSegment(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                throw new ArgumentNullException(nameof(path), $"The {nameof(path)} parameter has not been specified.");
            }

            var pathTrimmed = path.TrimEnd(new[] { '/' });

            if (pathTrimmed.LastIndexOf('/') < 0)
            {
                throw new ArgumentException($"{MethodBase.GetCurrentMethod().Name} received invalid path '{path}'.");
            }

            // Get the last segment of the URL.
            var lastSegment = pathTrimmed
                .Substring(pathTrimmed.LastIndexOf('/')).TrimStart('/');

            if (string.IsNullOrWhiteSpace(lastSegment))
            {
                throw new ArgumentException($"{MethodBase.GetCurrentMethod().Name} received invalid path '{path}'.");
            }
            return lastSegment;
        }

        /// <summary>
        /// Get the web application url which will be of the form:
        /// https://{tenant}.{personal/}sharepoint.com
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static string GetWebAppUrl(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                throw new ArgumentNullException(nameof(path), $"The {nameof(path)} parameter has not been specified.");
            }
            var uri = new Uri(path);
            return uri.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped)
                .TrimEnd('/');
        }

        public static string DecodeUrl(string url)
        {
            return System.Web.HttpUtility.UrlDecode(url.Replace("+", "%2B"));
        }

        /// <summary>
        /// Returns the combined web application and server relative path
        /// whereby the format of the basePath is:
        /// https://{tenant}.{personal/}sharepoint.com[/server relative path]
        /// and the format of serverRelativePath is:
        /// /server relative path
        /// </summary>
        /// <param name="basePath"></param>
        /// <param name="serverRelativePath"></param>
        /// <returns></returns>
        public static string MakeFullUrl(string basePath, string serverRelativePath)
        {
            var uri = new Uri(basePath);
            return uri.GetLeftPart(UriPartial.Authority) + '/' + serverRelativePath.Trim('/');
        }

        /// <summary>
        /// Returns the server relative path given the full url.
        /// </summary>
        /// <param name="fullUrl"></param>
        /// <returns></returns>
        public static string MakeServerRelativeUrl(string fullUrl)
        {
            var uri = new Uri(fullUrl);
            var authority = uri.GetLeftPart(UriPartial.Authority);
            return fullUrl.Substring(authority.Length);
        }
    }
}
