using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using RallaVik.DMF.Types;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Prints files of the list: each is downloaded to a temporary folder and handed to the
    /// application registered to print its type (shell verb "print").
    /// </summary>
    public static class PrintItems
    {
        public static async Task PrintAsync(List<FileListItem> items)
        {
            if (items == null)
            {
                return;
            }

            string folder = Path.Combine(Path.GetTempPath(), "DMFPrint", Guid.NewGuid().ToString());
            Directory.CreateDirectory(folder);
            foreach (FileListItem item in items)
            {
                try
                {
                    string localPath = Path.Combine(folder, item.GetLinkItemFilename());
                    await item.Download(localPath, Guid.NewGuid());
                    Process.Start(new ProcessStartInfo(localPath) { Verb = "print", UseShellExecute = true, CreateNoWindow = true });
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError($"Could not print {item?.FullFilePath}. {ex}");
                }
            }
        }
    }
}
