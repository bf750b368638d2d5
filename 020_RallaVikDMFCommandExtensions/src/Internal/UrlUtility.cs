/*
 * Returns the URL one level up, or null when the trimmed path has no slash.
 */
namespace RallaVik.DMF.CommandExtensions.Internal
{
    internal static class UrlUtility
    {
        public static string GetParentUrl(string path)
        {
            var pathWithoutEndingSlash = path.TrimEnd('/');
            // For example, "a/b/c/" gives "a/b", and "abc" gives null.
            return pathWithoutEndingSlash.Split('/').Length > 1
                ? pathWithoutEndingSlash.Substring(0, pathWithoutEndingSlash.LastIndexOf('/')).TrimEnd('/')
                : null;
        }
    }
}
