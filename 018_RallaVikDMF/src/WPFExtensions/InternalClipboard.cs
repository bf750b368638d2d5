using System.Collections.Generic;
using RallaVik.DMF.Types;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// The files copied or cut in the Outlook add-in (Ctrl+C / Ctrl+X), with the folder they came
    /// from; FileList.PasteAsync copies or moves them into the location shown.
    /// </summary>
    public static class InternalClipboard
    {
        public enum copyModeEnum { Copy, Move }

        public static List<FileListItem> CopyItems { get; set; }

        public static copyModeEnum CopyMode { get; set; }

        public static miveRenFolder SourceFolder { get; set; }
    }
}
