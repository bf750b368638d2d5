/*
 * Read-only description of one entry in a file list: its permission flags, checkout and status
 * highlighting, location paths, version text and the raw XML element it carries.
 */
using System.Collections.Generic;
using System.Xml;

namespace RallaVik.DMF.Interop.Types
{
    public interface IFileListItem
    {
        bool CanAdd { get; }
        bool CanDelete { get; }
        bool CanDeleteVersions { get; }
        bool CanEdit { get; }
        bool CanRead { get; }
        bool CanRename { get; }
        string CheckedOutStatus { get; }
        bool CheckedOutToMe { get; }
        string ContainerPath { get; }
        List<string> DetailedVersionDescriptions { get; }
        string FileName { get; }
        string FullFilePath { get; }
        bool HasVersions { get; }
        string IconOverlay { get; }
        XmlElement ItemXML { get; }
        string Modified { get; }
        bool NoLongerExists { get; }
        bool HighlightCheckedOutStatus { get; }
        bool HighlightOnHoldStatus { get; }
        /// <summary>
        /// These three flags and the three Background strings below share the same three statuses:
        /// checked out, on hold and declared as record.
        /// </summary>
        bool HighlightDeclaredAsRecordStatus { get; }
        bool IsDummyFileListItem { get; }
        bool IsThumbnailItem { get; }
        bool OverrideCheckout { get; }
        string RootServerURL { get; }
        string SitePath { get; }
        string Title { get; }
        string UniqueID { get; }
        string ItemID { get; }
        /// <summary>
        /// ListItemType is a flags enum, so test a kind with a bitwise AND, such as (Type &amp;
        /// ListItemType.Folder) != 0, rather than by equality with a single member.
        /// </summary>
        ListItemType Type { get; }
        string BackgroundCheckedOutFile { get; }
        string BackgroundFileOnHold { get; }
        string BackgroundDeclaredAsRecordFile { get; }
        string ListID { get; }
    }
}
