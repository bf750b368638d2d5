using System.IO;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>One attachment offered by SaveAttachmentsDialog: its index in the mail and its (possibly renamed) name.</summary>
    public class SaveAttachmentFileVM
    {
        public SaveAttachmentFileVM(int attachmentIndex, string originalFilename)
        {
            AttachmentIndex = attachmentIndex;
            OriginalFilename = originalFilename;
            RenamedFilenameAndExtension = originalFilename;
        }

        public int AttachmentIndex { get; }
        public string OriginalFilename { get; }
        public string RenamedFilenameAndExtension { get; private set; }
        public string FileExtension => Path.GetExtension(RenamedFilenameAndExtension);
        public bool IsSelected { get; set; } = true;

        /// <summary>Takes the new name; without an extension it keeps the current one.</summary>
        public void Rename(string fileName) =>
            RenamedFilenameAndExtension = Path.HasExtension(fileName) ? fileName : fileName + FileExtension;
    }
}
