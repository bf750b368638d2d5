using System;
using System.Windows.Interop;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;

namespace RallaVik.DMF.FileOperations
{
    public static class FileCheckInHelper
    {
        /// <summary>Shows the check-in prompt for the item over the given window; checkInType -1 means cancelled.</summary>
        public static CheckInDialogResult CheckInWithVersionPrompt(FileListItem item, IntPtr parentHandle)
        {
            var dialog = new CheckInDialog(item.FileName);
            if (parentHandle != IntPtr.Zero)
                new WindowInteropHelper(dialog).Owner = parentHandle;
            dialog.ShowDialog();
            return dialog.Result;
        }
    }
}
