/*
 * Resolves a redirection link for a path, looking up server info by the path's authority; a null
 * or empty path gets null server info.
 */
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.WPFExtensions;

namespace RallaVik.DMF.Interop
{
    public static class DocumentRedirectionResolver
    {
        public static string Resolve(string path)
        {
            var serverInfo = string.IsNullOrEmpty(path) ? null : DMFUtilities.ServerCollection.Current[DMFUtilities.DMFStringProcessing.GetPathAuthority(path)];
            return FilePropertiesHelper.ResolveRedirectionLink(path, serverInfo);
        }
    }
}
