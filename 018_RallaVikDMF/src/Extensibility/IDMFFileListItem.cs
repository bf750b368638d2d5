using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Xml;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Represents an attachment.
    /// </summary>
    [ComVisible(true)]
    [Guid("A625C304-308B-4030-8511-417DF1863A73")]
    public interface IDMFFileListItem
    {
        /// <summary>
        /// Gets the base type of the item.
        /// </summary>
        ItemTypes BaseItemType { get; }

        /// <summary>
        /// Gets a value indicating if user can add.
        /// </summary>
        bool CanAdd { get; }

        /// <summary>
        /// Gets a value indicating if user can delete.
        /// </summary>
        bool CanDelete { get; }

        /// <summary>
        /// Gets a value indicating if user can delete versions.
        /// </summary>
        bool CanDeleteVersions { get; }

        /// <summary>
        /// Gets a value indicating if user can edit.
        /// </summary>
        bool CanEdit { get; }

        /// <summary>
        /// Gets a value indicating if user can read.
        /// </summary>
        bool CanRead { get; }

        /// <summary>
        /// Gets a value indicating if user can rename.
        /// </summary>
        bool CanRename { get; }

        /// <summary>
        /// Gets the check out status of the document.
        /// </summary>
        string CheckedOutStatus { get; }

        /// <summary>
        /// Gets if the document is checked out to the context user
        /// </summary>
        bool CheckedOutToMe { get; }

        /// <summary>
        /// Gets the container path of the list.
        /// </summary>
        string ContainerPath { get; }

        /// <summary>
        /// Gets the detailed version information
        /// </summary>
        List<string> DetailedVersionDescriptions { get; }

        /// <summary>
        /// Gets the file name.
        /// </summary>
        string FileName { get; }

        /// <summary>
        /// Gets the full file path including file name.
        /// </summary>
        string FullFilePath { get; }

        /// <summary>
        /// Gets if attachment has versions.
        /// </summary>
        bool HasVersions { get; }
        
        /// <summary>
        /// Gets if we should highlight check out status
        /// </summary>
        bool HighlightCheckedOutStatus { get; }

        /// <summary>
        /// Gets if we should highlight decalred as record status
        /// </summary>
        bool HighlightDeclaredAsRecordStatus { get; }

        /// <summary>
        /// Gets if we should highlight on hold status
        /// </summary>
        bool HighlightOnHoldStatus { get; }

        /// <summary>
        /// Gets if item is dummy
        /// </summary>
        bool IsDummyFileListItem { get; }

        /// <summary>
        /// Gets if item is thumbnail
        /// </summary>
        bool IsThumbnailItem { get; }

        /// <summary>
        /// Gets the icon overlay.
        /// </summary>
        string IconOverlay { get; }

        /// <summary>
        /// Gets the item id.
        /// </summary>
        string ItemID { get; }

        /// <summary>
        /// Gets the item's full XML.
        /// </summary>
        XmlElement ItemXML { get; }

        /// <summary>
        /// Gets last modified date.
        /// </summary>
        string Modified { get; }

        /// <summary>
        /// Gets if item has been deleted
        /// </summary>
        bool NoLongerExists { get; }

        /// <summary>
        /// Gets the parent web URL of the site.
        /// </summary>
        string RootServerURL { get; }

        /// <summary>
        /// Gets the web url of the site.
        /// </summary>
        string SitePath { get; }

        /// <summary>
        /// Gets the title of the attachment.
        /// </summary>
        string Title { get; }

        /// <summary>
        /// Gets the unique ID of the row.
        /// </summary>
        string UniqueID { get; }
        
        /// <summary>
        /// Gets the Web URL of the server.
        /// </summary>
        string WebAppURL { get; }

        /// <summary>
        /// Gets the item Culture is set to
        /// </summary>
        string ItemCulture { get; }

        /// <summary>
        /// Gets the container list ID
        /// </summary>
        string ListID { get; }
    }
}
