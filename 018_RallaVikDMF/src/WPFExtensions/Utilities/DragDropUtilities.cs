using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using DMFUtilities;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Models;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>Drag and drop between the file list, the tree, the file system and Outlook.</summary>
    public static class DragDropUtilities
    {
        /// <summary>FileListItems dragged inside DMF.</summary>
        public const string DmsItems = "RallaVik.DMF.FileListItems";

        public static SupportedDataFormats DataFormats { get; } = new SupportedDataFormats();

        /// <summary>Which dropped data DMF takes.</summary>
        public class SupportedDataFormats
        {
            public bool IsSupportedFormat(IDataObject data) =>
                IsSupportedDmsItemFormat(data) || IsSupportedFileSystemFormat(data) || IsSupportedOutlookFormat(data) || IsSupportedFileDataFormat(data);

            public bool IsSupportedDmsItemFormat(IDataObject data) => data != null && data.GetDataPresent(DmsItems);

            public bool IsSupportedFileSystemFormat(IDataObject data) => data != null && data.GetDataPresent(System.Windows.DataFormats.FileDrop);

            /// <summary>Mail items dragged from an Outlook explorer.</summary>
            public bool IsSupportedOutlookFormat(IDataObject data) => data != null && data.GetDataPresent("RenPrivateMessages");

            /// <summary>Virtual files (for example Outlook attachments): names in FileGroupDescriptorW, contents in FileContents.</summary>
            public bool IsSupportedFileDataFormat(IDataObject data) =>
                data != null && data.GetDataPresent("FileGroupDescriptorW") && data.GetDataPresent("FileContents");
        }

        /// <summary>The selected items that can be dragged: files and folders with a path.</summary>
        public static List<FileListItem> GetDragDropCompatibleSelectedItems(IEnumerable<FileListItem> selectedItems) =>
            selectedItems.Where(i => i != null && !string.IsNullOrEmpty(i.FullFilePath)).ToList();

        public static VirtualFileDataObject CreateDragDropData(List<FileListItem> items) => new VirtualFileDataObject(items);

        public static List<FileListItem> GetListViewItemsFromDataObject(IDataObject data) =>
            (DataFormats.IsSupportedDmsItemFormat(data) ? data.GetData(DmsItems) as IEnumerable<FileListItem> : null)?.ToList() ?? new List<FileListItem>();

        /// <summary>An email attachment of the previewed item, downloaded to the temp folder and dragged as a file.</summary>
        public static DataObject CreateDragDropDataForAttachment(string fileName, int attachmentIndex, FileListItem item)
        {
            string localPath = Path.Combine(WindowsUtils.TempLocation(), Path.GetFileName(fileName));
            byte[] content = new DMFServiceClient(item.SitePath, ServerCollection.Current[item.SitePath]).GetEmailAttachment(item.SitePath, item.FullFilePath, attachmentIndex);
            File.WriteAllBytes(localPath, content ?? new byte[0]);
            return new DataObject(System.Windows.DataFormats.FileDrop, new[] { localPath });
        }

        /// <summary>Names that occur more than once get " (2)", " (3)", ... before their extension; the order is kept.</summary>
        public static string[] EliminateDuplicateAttachmentFileNames(string[] fileNames)
        {
            var used = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            return (fileNames ?? new string[0]).Select(name =>
            {
                string unique = name;
                for (int i = 2; !used.Add(unique); i++)
                    unique = Path.GetFileNameWithoutExtension(name) + " (" + i + ")" + Path.GetExtension(name);
                return unique;
            }).ToArray();
        }

        /// <summary>A tree item accepts drops when its view-model supports them.</summary>
        public static bool IsTreeViewItemInvalidDropTarget(object sender) =>
            !((sender as TreeViewItem)?.Header is TreeItemVM vm) || !vm.SupportsDrop;

        public static void SetDragDropEffectsForInvalidTreeViewItemDropTarget(object sender, DragEventArgs e)
        {
            e.Effects = DragDropEffects.None;
            e.Handled = true;
        }

        /// <summary>DMF items move, or copy with Ctrl; anything else from outside is copied.</summary>
        public static void SetDragDropEffectsForTreeViewItem(object sender, DragEventArgs e)
        {
            e.Effects = !DataFormats.IsSupportedFormat(e.Data) ? DragDropEffects.None
                : DataFormats.IsSupportedDmsItemFormat(e.Data) && (e.KeyStates & DragDropKeyStates.ControlKey) == 0 ? DragDropEffects.Move
                : DragDropEffects.Copy;
            e.Handled = true;
        }

        /// <summary>
        /// Uploads the dropped files and folders (FileDrop paths) with the uploader, folders with their files and sub-folders.
        /// False when there is no uploader or no file, so nothing is uploaded and no completion event follows.
        /// </summary>
        public static async Task<bool> UploadFilesOrFoldersFromSystemAsync(IDataObject data, ListFileUploader uploader, DependencyObject owner)
        {
            var paths = data?.GetData(System.Windows.DataFormats.FileDrop) as string[] ?? new string[0];
            if (uploader == null || !paths.Any(p => File.Exists(p) || Directory.Exists(p)))
                return false;
            if (uploader.List == null)
                await uploader.InitializeAsync();
            return await uploader.UploadFilesAndFoldersAsync(paths);
        }

        /// <summary>Mail items dropped from Outlook arrive as virtual .msg files: saved to the temp folder and uploaded.</summary>
        public static Task UploadDroppedOutlookFilesAsync(IDataObject data, ListFileUploader uploader, TreeItemVM location) =>
            UploadDroppedFileDataAsync(data, uploader);

        /// <summary>Virtual files (names in FileGroupDescriptorW, contents in FileContents) saved to the temp folder and uploaded.</summary>
        public static async Task UploadDroppedFileDataAsync(IDataObject data, ListFileUploader uploader)
        {
            if (uploader == null)
                return;
            var dropped = new DroppedDataObject(data);
            var names = EliminateDuplicateAttachmentFileNames((string[])dropped.GetData("FileGroupDescriptorW"));
            var streams = (MemoryStream[])dropped.GetData("FileContents");
            var files = new List<ListFileUploader.FileWithProperties>();
            for (int i = 0; i < Math.Min(names.Length, streams.Length); i++)
            {
                string localPath = Path.Combine(WindowsUtils.TempLocation(), Path.GetFileName(names[i]));
                File.WriteAllBytes(localPath, streams[i].ToArray());
                files.Add(new ListFileUploader.FileWithProperties(new FileInfo(localPath), uploader.Server));
            }
            if (files.Count == 0)
                return;
            if (uploader.List == null)
                await uploader.InitializeAsync();
            uploader.DeleteLocalFilesOnComplete();
            await uploader.UploadFilesAsync(files);
        }
    }
}
