namespace RallaVik.DMF.WPFExtensions.EDLS
{
    /// <summary>Opens the permissions dialog for the folder a FolderWindow handed it.</summary>
    public class PermissionsPicker
    {
        internal FolderMetadataPrompter Folder { get; set; }

        public bool? ShowPermissionsDialog() =>
            Folder == null ? null : new PermissionsDialog(Folder.WebUrl, Folder.FolderUrl, true, Folder.Server).ShowDialog();
    }
}
