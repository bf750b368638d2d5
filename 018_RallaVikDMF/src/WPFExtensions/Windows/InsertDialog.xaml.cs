using System.Collections.Generic;
using System.Windows;
using DMFUtilities;
using RallaVik.DMF.Types;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// Picks files (tree + file list) to insert, as copies or, with AsLink, as links. SelectedListItems stays null when
    /// the dialog is cancelled; VersionToInsert is empty for the current version.
    /// </summary>
    public partial class InsertDialog : ChildWindow
    {
        public InsertDialog(bool insertLink)
        {
            InitializeComponent();
            Title = insertLink ? DMFLanguageCentre.P96_InsertLink() : DMFLanguageCentre._RibbonInsertAttachment();
            btnOK.Content = DMFLanguageCentre.P80_OKAccept();
            btnCancel.Content = DMFLanguageCentre.P81_Cancel();
            chkOption.Content = DMFLanguageCentre.P187_InsertLinkRatherThanCopyOfFile();
            chkOption.IsChecked = insertLink;
            Tree.AddHandler(TreeView.TreeView.LocationChanged, new RoutedEventHandler((s, e) => SaveDialog.ShowFiles(Tree, Files)));
            Loaded += (s, e) => SaveDialog.OpenTree(Tree, null);
        }

        public List<FileListItem> SelectedListItems { get; private set; }

        public bool AsLink => chkOption.IsChecked == true;

        public string VersionToInsert { get; private set; } = string.Empty;

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            if (Files.SelectedItems == null || Files.SelectedItems.Count == 0)
                return;

            SelectedListItems = new List<FileListItem>(Files.SelectedItems);
            DialogResult = true;
        }
    }
}
