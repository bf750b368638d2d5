using System;
using System.Linq;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>The sync clients that can take a library offline.</summary>
    public enum SyncClientType
    {
        None,
        OneDrive,
        Groove,
    }

    /// <summary>
    /// Builds the odopen://sync URI that asks the OneDrive client to sync a library or folder.
    /// Values left null are left out.
    /// </summary>
    public class OneDriveUriBuilder
    {
        public string siteId { get; set; }
        public string webId { get; set; }
        public string listId { get; set; }
        public string webUrl { get; set; }
        public string webTitle { get; set; }
        public string listTitle { get; set; }
        public string userEmail { get; set; }
        public string folderId { get; set; }
        public string folderName { get; set; }
        public string folderUrl { get; set; }

        public Uri Uri
        {
            get
            {
                var values = new[]
                {
                    ("siteId", siteId), ("webId", webId), ("listId", listId), ("userEmail", userEmail),
                    ("webUrl", webUrl), ("webTitle", webTitle), ("listTitle", listTitle),
                    ("folderId", folderId), ("folderName", folderName), ("folderUrl", folderUrl),
                };
                return new Uri("odopen://sync/?" + string.Join("&", values
                    .Where(v => v.Item2 != null)
                    .Select(v => v.Item1 + "=" + Uri.EscapeDataString(v.Item2))));
            }
        }
    }
}
