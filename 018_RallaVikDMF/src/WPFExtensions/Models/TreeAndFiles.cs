using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Controls;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// The explorer pane that holds the tree and the file list side by side. Its RefreshFiles
    /// event asks the file list below it to reload.
    /// </summary>
    public class TreeAndFiles : UserControl
    {
        public static readonly RoutedEvent RefreshFiles = EventManager.RegisterRoutedEvent(nameof(RefreshFiles), RoutingStrategy.Bubble,
            typeof(RoutedEventHandler), typeof(TreeAndFiles));

        public TreeView.TreeView DMFTreeView { get; set; }

        public FileList DMFFileList { get; set; }

        /// <summary>Opens the location in Windows Explorer (a SharePoint URL through WebDAV).</summary>
        public static void OpenInFileExplorer(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                return;
            }

            var target = Directory.Exists(path) ? path : DMFUtilities.UrlUtility.GetUriString(new System.Uri(path));
            Process.Start("explorer.exe", "\"" + target + "\"");
        }
    }
}
