/*
 * CSOM extension helpers: one checks the current user's effective permissions on the context's
 * web, and the other maps a folder URL to its list item.
 */
using System;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.Interop.Utilities;

namespace RallaVik.DMF.CommandExtensions.Internal
{
    internal static class CommonCsomExtensions
    {
        internal static bool HasEffectivePermission(this ClientContext context, PermissionKind permissionKind)
        {
            try
            {
                var web = context.Web;
                context.Load(web, s => s.EffectiveBasePermissions);
                // One round trip loads only EffectiveBasePermissions, and any failure yields
                // false.
                context.ExecuteQuery();

                return web.EffectiveBasePermissions.Has(permissionKind);
            }
            catch (Exception)
            {
                return false;
            }
        }

        internal static ListItem GetFolderListItemByUrl(this string docSetUrl, ClientContext context)
        {
            var docSetUrlWithWeb = DMFUrlUtility.GetServerRelativeUrl(docSetUrl);
            // Picks the path-based API when the URL allows special characters. No query is
            // executed here, so callers must load the returned item themselves.
            var folder = DMFUrlUtility.SupportsSpecialCharactersInPath(docSetUrl) ? context.Web.GetFolderByServerRelativePath(ResourcePath.FromDecodedUrl(docSetUrlWithWeb)) : context.Web.GetFolderByServerRelativeUrl(docSetUrlWithWeb);
            return folder.ListItemAllFields;
        }
    }
}
