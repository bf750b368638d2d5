/*
 * Models drive and drive-item payloads as plain property classes whose lower-case names are the
 * JSON member names themselves, so they bind without mapping attributes. Drive and RemoteItem
 * extend BaseItem, and DriveItem extends RemoteItem, so a drive item carries the base fields plus
 * the file, folder and sharing facets. Smaller facet classes such as Quota, Hashes, IdentitySet
 * and SharePointIds are nested by reference. GraphErrorEnvelope and GraphErrorDetail hold an error
 * body made of a code and a message.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.ServiceTypes.OneDrive
{
    public class Drive : BaseItem
    {
        public string driveType { get; set; }

        public IdentitySet owner { get; set; }

        public Quota quota { get; set; }

        public DriveItem root { get; set; }

        public SharePointIds sharepointIds { get; set; }

        /// <summary>
        /// Typed as object, so this member keeps whatever shape it arrives in without a fixed
        /// class; the same holds for the other object-typed facets below.
        /// </summary>
        public object system { get; set; }

        /// <summary>
        /// Both lists start empty, so a drive whose payload omits them still yields an empty list
        /// rather than null.
        /// </summary>
        public List<DriveItem> items { get; set; } = new List<DriveItem>();

        public List<DriveItem> special { get; set; } = new List<DriveItem>();
    }

    public class File
    {
        public Hashes hashes { get; set; }

        public string mimeType { get; set; }
    }

    public class FileSystemInfo
    {
        /// <summary>
        /// Timestamps here and in BaseItem stay strings; callers must parse them themselves.
        /// </summary>
        public string lastModifiedDateTime { get; set; }

        public string createdDateTime { get; set; }
    }

    public class Folder
    {
        public int childCount { get; set; }
    }

    public class Hashes
    {
        public string quickXorHash { get; set; }
    }

    public class Identity
    {
        public string displayName { get; set; }

        public string id { get; set; }

        public string userPrincipalName { get; set; }
    }

    public class IdentitySet
    {
        public Identity application { get; set; }

        public Identity device { get; set; }

        public Identity group { get; set; }

        /// <summary>
        /// user is a UserIdentity, which adds email to the Identity fields; the other three slots
        /// stay plain Identity.
        /// </summary>
        public UserIdentity user { get; set; }
    }

    public class DriveItems
    {
        /// <summary>
        /// A page of drive items under the value member; it starts empty, so a missing member gives
        /// no null list.
        /// </summary>
        public List<DriveItem> value { get; set; } = new List<DriveItem>();
    }

    public class DriveItem : RemoteItem
    {
        public object image { get; set; }

        public object malware { get; set; }

        public PublicationFacet publication { get; set; }

        /// <summary>
        /// A nested RemoteItem, separate from the RemoteItem fields this DriveItem inherits
        /// directly, so the same facet names can appear at two levels.
        /// </summary>
        public RemoteItem remoteItem { get; set; }

        public object root { get; set; }

        public SearchResult searchResult { get; set; }

        public object video { get; set; }
    }

    public class ItemReference
    {
        public string driveId { get; set; }

        public string driveType { get; set; }

        public string id { get; set; }

        public string name { get; set; }

        public string path { get; set; }

        public string shareId { get; set; }

        public SharePointIds sharepointIds { get; set; }
    }

    public class Package
    {
        public string type { get; set; }
    }

    public class PublicationFacet
    {
        public string level { get; set; }

        public string versionId { get; set; }
    }

    public class Quota
    {
        /// <summary>
        /// Quota figures are long, so byte counts beyond int range (about 2 GB) fit.
        /// </summary>
        public long deleted { get; set; }

        public long fileCount { get; set; }

        public long remaining { get; set; }

        public string state { get; set; }

        public long total { get; set; }

        public long used { get; set; }
    }

    public class RemoteItem : BaseItem
    {
        public File file { get; set; }

        public FileSystemInfo fileSystemInfo { get; set; }

        public Folder folder { get; set; }

        public Package package { get; set; }

        public string webDavUrl { get; set; }

        public long size { get; set; }

        public Shared shared { get; set; }

        public SharePointIds sharepointIds { get; set; }

        public SpecialFolder specialFolder { get; set; }
    }

    public class SearchResult
    {
        public string onClickTelemetryUrl { get; set; }
    }

    public class Shared
    {
        public IdentitySet owner { get; set; }

        public string scope { get; set; }

        public IdentitySet sharedBy { get; set; }

        public string sharedDateTime { get; set; }
    }

    public class SharePointIds
    {
        public string listId { get; set; }

        public string listItemId { get; set; }

        public string listItemUniqueId { get; set; }

        public string siteId { get; set; }

        public string siteUrl { get; set; }

        public string syncResourceId { get; set; }

        public string webId { get; set; }

        public string tenantDisplayName { get; set; }

        public string tenantId { get; set; }
    }

    public class SpecialFolder
    {
        public string name { get; set; }
    }

    public class UserIdentity : Identity
    {
        public string email { get; set; }
    }

    /// <summary>
    /// Error body shape: an error member holding code and message.
    /// </summary>
    public class GraphErrorEnvelope
    {
        public GraphErrorDetail error { get; set; }
    }

    public class GraphErrorDetail
    {
        public string code { get; set; }
        public string message { get; set; }
    }
}
