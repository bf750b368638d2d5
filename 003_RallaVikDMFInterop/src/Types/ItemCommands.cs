/*
 * Names the commands that can run against file items. Members take implicit values 0 to 35 in
 * declaration order.
 */
namespace RallaVik.DMF.Interop.Types
{
    public enum ItemCommands
    {
        Audit,
        CheckIn,
        CheckOut,
        CompareDocuments,
        Compliance,
        ComplianceDetails,
        CopyURL,
        Declare,
        DeleteAllVersions,
        DeleteFile,
        DeleteMinorVersions,
        DeleteSelection,
        DeleteVersion,
        DiscardCheckOut,
        DownloadFile,
        Hold,
        ManagePermissions,
        Open,
        OpenFileLocation,
        OpenReadOnly,
        OpenVersion,
        Paste,
        PrintFile,
        Refresh,
        RemoveInRecentFiles,
        RenameFile,
        RestoreSelection,
        RestoreVersion,
        SendAs,
        SendAsFile,
        SendAsLink,
        TakeFileOffline,
        UnDeclare,
        ViewHistory,
        ViewProperties,
        /// <summary>
        /// This member comes after the alphabetical run, at value 35. Moving it into order would
        /// renumber every member after its new place.
        /// </summary>
        RenameRecentFile
    }
}
