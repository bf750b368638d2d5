using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using DMFUtilities;
using RallaVik.DMF.Types;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// Picks one or more files (tree + file list) of the given types. SelectedListItems stays null when the dialog is
    /// cancelled; ReadOnly is the "open read-only" choice.
    /// </summary>
    public partial class OpenDialog : ChildWindow
    {
        private readonly List<string> _types;

        public OpenDialog() : this(null, null, null)
        {
        }

        public OpenDialog(List<string> types, string description) : this(types, description, null)
        {
        }

        public OpenDialog(List<string> types, string description, Uri defaultLocation, bool isRecentLocation = false)
        {
            InitializeComponent();
            Title = DMFLanguageCentre.P15_Open();
            btnOK.Content = DMFLanguageCentre.P15_Open();
            btnCancel.Content = DMFLanguageCentre.P81_Cancel();
            chkOption.Content = DMFLanguageCentre.P16_OpenReadOnly();
            _types = (types ?? new List<string>()).Select(t => t.TrimStart('*', '.')).Where(t => t.Length > 0).ToList();
            lblTypes.Text = description;
            Tree.AddHandler(TreeView.TreeView.LocationChanged, new RoutedEventHandler((s, e) => SaveDialog.ShowFiles(Tree, Files)));
            Loaded += (s, e) => SaveDialog.OpenTree(Tree, defaultLocation);
        }

        public List<FileListItem> SelectedListItems { get; private set; }

        public bool ReadOnly => chkOption.IsChecked == true;

        public string AcceptButtonText { get => btnOK.Content as string; set => btnOK.Content = value; }

        public bool ShowReadOnlyCheckBox
        {
            get => chkOption.Visibility == Visibility.Visible;
            set => chkOption.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
        }

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            var items = (Files.SelectedItems ?? new List<FileListItem>())
                .Where(i => _types.Count == 0 || _types.Contains(Path.GetExtension(i.FileName ?? string.Empty).TrimStart('.'), StringComparer.OrdinalIgnoreCase))
                .ToList();
            if (items.Count == 0)
                return;

            SelectedListItems = items;
            DialogResult = true;
        }
    }
}
