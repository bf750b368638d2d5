/*
 * Decides which content-approval commands a file supports and carries out the cancel/un-publish
 * action against SharePoint. Each Can* check resolves the site URL and server-relative file URL
 * from the file item, then gets a FileProperties object from a static cache keyed by the full file
 * path. A cache miss builds that object and calls LoadProperties on it. Later checks on the same
 * path reuse the cached result until InvalidateCache removes it, and the view models call
 * InvalidateCache after they change a file so the next check reads fresh state.
 */
using System;
using System.Runtime.Caching;
using System.Threading.Tasks;
using RallaVik.DMF.CommandExtensions.ContentApproval.Internal;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Cache;
using RallaVik.DMF.Interop.Utilities;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.CommandExtensions.ContentApproval.Utilities
{
    internal static class CommandUtility
    {
        /// <summary>
        /// Shared by every check and keyed by the full file path, so all checks on one file read
        /// the same loaded properties until InvalidateCache removes the entry.
        /// </summary>
        private static readonly DMFCache s_filePropertiesCache = new DMFCache();

        internal static bool CanApproveContent(IDMFFileListItem fileListItem)
        {
            if (!TryGetUrlsFromFileListItem(fileListItem, out var webUrl, out var serverRelativeFileUrl))
            {
                return false;
            }

            // A null item never gets here, because TryGetUrlsFromFileListItem has already returned
            // false for it.
            var fileProperties = GetFileProperties(fileListItem.FullFilePath, webUrl, serverRelativeFileUrl);

            // A user with contribute but no approve rights on a library with major versions is
            // refused outright. For example, approve=false, majorVersions=true, contribute=true
            // returns false even when approval is enabled.
            if (!fileProperties.HasApprovePermissions && fileProperties.IsMajorVersionEnabled && fileProperties.HasContributePermissions)
            {
                return false;
            }

            // Otherwise approval must be switched on for the library and the file must not be
            // checked out.
            return fileProperties.IsContentApprovalEnabled && !fileProperties.IsFileCheckedOut;
        }

        internal static bool CanPublish(IDMFFileListItem fileListItem)
        {
            if (!TryGetUrlsFromFileListItem(fileListItem, out var webUrl, out var serverRelativeFileUrl))
            {
                return false;
            }

            var fileProperties = GetFileProperties(fileListItem.FullFilePath, webUrl, serverRelativeFileUrl);

            // Publishing here only applies to libraries with minor versions. Without them the
            // remaining flags are not checked.
            if (!fileProperties.IsMinorVersionEnabled)
            {
                return false;
            }

            // Only a minor draft or rejected version can be published, and either approve or
            // contribute rights are enough.
            return fileProperties.HasApproveOrContributePermissions && fileProperties.IsDraftOrRejected && fileProperties.IsMinorVersion;
        }

        internal static bool CanApprove(IDMFFileListItem fileListItem)
        {
            if (!TryGetUrlsFromFileListItem(fileListItem, out var webUrl, out var serverRelativeFileUrl))
            {
                return false;
            }

            var fileProperties = GetFileProperties(fileListItem.FullFilePath, webUrl, serverRelativeFileUrl);
            return CanApproveFile(fileProperties);
        }

        internal static bool CanUnpublish(IDMFFileListItem fileListItem)
        {
            if (!TryGetUrlsFromFileListItem(fileListItem, out var webUrl, out var serverRelativeFileUrl))
            {
                return false;
            }

            var fileProperties = GetFileProperties(fileListItem.FullFilePath, webUrl, serverRelativeFileUrl);

            if (!fileProperties.IsMinorVersionEnabled)
            {
                return false;
            }

            // Un-publishing needs approve rights and an approved major version, which is the
            // reverse of CanPublish's minor-version case.
            return fileProperties.HasApprovePermissions && fileProperties.IsApproved && fileProperties.IsMajorVersion;
        }

        internal static bool CanCancel(IDMFFileListItem fileListItem)
        {
            if (!TryGetUrlsFromFileListItem(fileListItem, out var webUrl, out var serverRelativeFileUrl))
            {
                return false;
            }

            var fileProperties = GetFileProperties(fileListItem.FullFilePath, webUrl, serverRelativeFileUrl);

            if (!fileProperties.IsMinorVersionEnabled)
            {
                return false;
            }

            // Cancelling applies to a minor version that is still pending approval.
            return fileProperties.HasApproveOrContributePermissions && fileProperties.IsPending && fileProperties.IsMinorVersion;
        }

        /// <summary>
        /// Errors are logged and swallowed, so callers get a completed task whether or not the
        /// un-publish worked.
        /// </summary>
        internal static async Task CancelApprovalAsync(string webUrl, string fullFilePath)
        {
            try
            {
                var serverRelativeFileUrl = DMFUrlUtility.GetServerRelativeUrl(fullFilePath);

                using (ClientContext context = await AuthenticationManager.GetAuthenticatedContextAsync(webUrl))
                {
                    var file = GetFile(webUrl, context, serverRelativeFileUrl);
                    var listItem = file.ListItemAllFields;
                    context.Load(listItem);
                    // The list item is loaded in a first round trip, and UnPublish is sent in a
                    // second one, with an empty comment.
                    await context.ExecuteQueryAsync();
                    listItem.File.UnPublish(string.Empty);
                    await context.ExecuteQueryAsync();
                    // Reached only when both queries succeed, so a failed un-publish leaves the
                    // cached properties in place.
                    InvalidateCache(fullFilePath);
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(string.Format("Failed to cancel approval/un-publish file '{0}': {1}", fullFilePath, ex));
            }
        }

        internal static File GetFile(string webUrl, ClientContext context, string serverRelativeFileUrl)
        {
            // Sites that support special characters are addressed with the decoded-path API. Other
            // sites fall back to the plain server-relative URL overload.
            return DMFUrlUtility.SupportsSpecialCharactersInPath(webUrl)
                ? context.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(serverRelativeFileUrl))
                : context.Web.GetFileByServerRelativeUrl(serverRelativeFileUrl);
        }

        internal static void InvalidateCache(string fullFilePath)
        {
            try
            {
                if (!string.IsNullOrEmpty(fullFilePath))
                {
                    // A null or empty path is skipped because it can never be a cache key.
                    s_filePropertiesCache.Remove(fullFilePath);
                }
            }
            catch (Exception ex) 
            {
                Logging.LogError(string.Format("Failed to invalidate cache for file '{0}': {1}", fullFilePath, ex));
            }
        }

        private static FileProperties GetFileProperties(string fullFilePath, string webUrl, string serverRelativeFileUrl)
        {
            // The factory runs only on a cache miss, so LoadProperties is called once per path
            // between invalidations. The null policy leaves expiry to the cache's own default.
            return s_filePropertiesCache.AddOrGetExisting(fullFilePath, () =>
            {
                var fileProperties = new FileProperties(webUrl, serverRelativeFileUrl);
                fileProperties.LoadProperties();
                return fileProperties;
            }, (CacheItemPolicy)null);
        }

        private static bool TryGetUrlsFromFileListItem(IDMFFileListItem fileListItem, out string webUrl, out string serverRelativeFileUrl)
        {
            webUrl = string.Empty;
            serverRelativeFileUrl = string.Empty;

            // On a null item both out values stay empty strings and every Can* check returns
            // false.
            if (fileListItem == null)
            {
                return false;
            }

            webUrl = fileListItem.SitePath;
            serverRelativeFileUrl = DMFUrlUtility.GetServerRelativeUrl(fileListItem.FullFilePath);
            return true;
        }

        private static bool CanApproveFile(FileProperties fileProperties)
        {
            // With minor versions on, approving requires a pending minor version as well as
            // approve rights. Without them, approve rights alone are enough.
            if (fileProperties.IsMinorVersionEnabled)
            {
                if (fileProperties.HasApprovePermissions && fileProperties.IsPending && fileProperties.IsMinorVersion)
                {
                    return true;
                }
            }
            else if (fileProperties.HasApprovePermissions)
            {
                return true;
            }

            return false;
        }
    }
}
