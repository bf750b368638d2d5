/*
 * Finds the web URL of a "RallaVik" folder in the drive returned by GetMyDriveAsync through
 * Microsoft Graph, creating it as a child of that drive when needed. If the folder already exists,
 * the URL is built from the drive's webUrl, and any other failure yields an empty string.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using DMFUtilities;
using RallaVik.DMF.LocalService.Utilities;

namespace RallaVik.DMF.LocalService.Sync
{
    public static class SyncLocationResolver
    {
        private const string FolderName = "RallaVik";

        public static async Task<string> GetOrCreateDefaultSyncLocationAsync(string path)
        {
            try
            {
                var myDrive = await GraphApiClient.GetMyDriveAsync(path,"id").ConfigureAwait(false);
                // A conflictBehavior of "fail" makes Graph reject an existing name with 409
                // nameAlreadyExists instead of renaming, which the first catch handles.
                var folderProperties = new Dictionary<string, object>
                {
                    ["name"] = FolderName,
                    ["folder"] = new ServiceTypes.OneDrive.Folder(),
                    ["@microsoft.graph.conflictBehavior"] = "fail"
                };

                // create my drive/RallaVik
                var createdFolder = await GraphApiClient
                    .PostDriveChildAsync(path, myDrive.id, folderProperties).ConfigureAwait(false);

                return createdFolder.webUrl;
            }
            catch (GraphApiException e) when (e.StatusCode == HttpStatusCode.Conflict &&
                                              string.Equals(e.ErrorCode, "nameAlreadyExists", StringComparison.OrdinalIgnoreCase))
            {
                var myDrive = await GraphApiClient.GetMyDriveAsync(path, "webUrl").ConfigureAwait(false);
                // The URL is composed rather than read from the folder: a drive webUrl X gives
                // X/RallaVik.
                return $"{myDrive.webUrl}/{FolderName}";
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"Failed to get or create default favorite sync location: {e}");
                // An empty string, not an exception, signals failure, so callers must check for
                // it.
                return string.Empty;
            }
        }
    }
}
