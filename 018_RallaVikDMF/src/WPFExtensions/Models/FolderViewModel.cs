namespace RallaVik.DMF.WPFExtensions.Windows.Dialogs.ViewModel
{
    /// <summary>
    /// View-model of the folder window (FolderWindow): what the window is for and its texts; the
    /// metadata prompter fills the rest.
    /// </summary>
    public class FolderViewModel
    {
        public enum Mode
        {
            NewFolder,
            NewDocumentSet,
            EditFolder,
            EditDocumentSet,
            EditFolderPerms,
            EditDocumentSetPerms
        }

        public Mode ViewMode { get; set; }

        /// <summary>The folder being created or edited.</summary>
        public FolderProperties Folder { get; set; } = new FolderProperties();

        public string FolderTypeDisplayName { get; set; }

        public string CreateFolderOrDocSetLabel { get; set; }
    }

    public class FolderProperties
    {
        public string Name { get; set; }

        public bool IsDocumentSet { get; set; }
    }
}
