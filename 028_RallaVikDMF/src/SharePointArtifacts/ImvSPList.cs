/*
 * Extends ISPList with list metadata: identity, site and web location, change tracking, folder and
 * navigation flags, item count and the caller's effective permissions, most of them settable.
 */
#pragma warning disable CA2326
#pragma warning disable CA2327
#pragma warning disable CA2328

using RallaVik.DMF.Extensibility;
using System;

namespace RallaVik.DMF.SharePointArtifacts
{
    public interface ImvSPList : ISPList
    {
        /// <summary>
        /// CanAdd, ServerPathUriString and BaseTemplate are get-only, so implementers supply them
        /// and callers cannot assign them.
        /// </summary>
        bool CanAdd { get; }
        string ChangeToken { get; set; }
        long Children { get; set; }
        bool HasDocumentSetContentType { get; set; }
        bool HasMetadataNavigation { get; set; }
        bool HideFoldersNode { get; set; }
        string ServerPathUriString { get; }
        Guid SiteID { get; set; }
        Guid WebID { get; set; }
        Guid ID { get; set; }
        string WebUrl { get; set; }
        string Description { get; set; }
        string DisplayText { get; set; }
        string FullPathString { get; set; }
        SPBasePermissions EffectiveBasePermissions { get; set; }
        bool EnableFolderCreation { get; set; }
        int BaseTemplate { get; }
        int ItemCount { get; set; }
    }
}
