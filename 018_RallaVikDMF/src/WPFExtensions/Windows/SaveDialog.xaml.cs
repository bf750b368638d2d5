using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using DMFUtilities;
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.TreeView;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// Picks a library or folder (tree + file list) and a file name and type to save under. A closed or cancelled
    /// dialog leaves ListFullURL empty (and SaveOnSendOption Cancel).
    /// </summary>
    public partial class SaveDialog : ChildWindow
    {
        private readonly Uri _defaultLocation;
        private readonly bool _fileNameLocked;

        public SaveDialog() : this(string.Empty, null, null, false, null, null)
        {
        }

        public SaveDialog(string fileName, bool fileNameLocked, List<string> fileTypes, string defaultLocation, IOutlookData outlookData, Server server = null)
            : this(fileName, fileTypes, null, fileNameLocked, string.IsNullOrEmpty(defaultLocation) ? null : UrlUtility.CreateUri(defaultLocation), server)
        {
        }

        public SaveDialog(string fileName, bool fileTypeLocked, List<string> fileTypes, IOutlookData outlookData, Server server, Uri defaultLocation)
            : this(fileName, fileTypeLocked, fileTypes, false, outlookData, server, defaultLocation)
        {
        }

        public SaveDialog(string fileName, bool fileTypeLocked, List<string> fileTypes, bool showDoNotSaveButton, IOutlookData outlookData, Server server, Uri defaultLocation)
            : this(fileName, fileTypes, null, false, defaultLocation, server)
        {
            cboFileTypes.IsEnabled = !fileTypeLocked;
            btnDoNotSave.Visibility = showDoNotSaveButton ? Visibility.Visible : Visibility.Collapsed;
        }

        public SaveDialog(string fileName, List<string> fileTypes, string defaultType, bool fileNameLocked, Uri defaultLocation, bool isRecentLocation, Server server)
            : this(fileName, fileTypes, defaultType, fileNameLocked, defaultLocation, server)
        {
        }

        public SaveDialog(string fileName, List<string> fileTypes, string defaultType, bool fileNameLocked, Uri defaultLocation, Server server)
        {
            InitializeComponent();
            Title = DMFLanguageCentre.P93_Save();
            lblFileName.Text = DMFLanguageCentre.P2_FileName();
            btnSave.Content = DMFLanguageCentre.P93_Save();
            btnCancel.Content = DMFLanguageCentre.P81_Cancel();
            btnDoNotSave.Content = DMFLanguageCentre._SaveOnSendLabel();
            _defaultLocation = defaultLocation;
            _fileNameLocked = fileNameLocked;
            Server = server;
            txtFileName.Text = fileName ?? string.Empty;
            txtFileName.IsReadOnly = fileNameLocked;
            var types = (fileTypes ?? new List<string>()).Select(t => t.TrimStart('.')).Where(t => t.Length > 0).ToList();
            cboFileTypes.ItemsSource = types;
            cboFileTypes.SelectedItem = types.FirstOrDefault(t => t.Equals(defaultType?.TrimStart('.'), StringComparison.OrdinalIgnoreCase)) ?? types.FirstOrDefault();
            cboFileTypes.Visibility = types.Count == 0 ? Visibility.Collapsed : Visibility.Visible;
            Tree.AddHandler(TreeView.TreeView.LocationChanged, new RoutedEventHandler((s, e) => ShowFiles(Tree, Files)));
            Loaded += (s, e) => OpenTree(Tree, _defaultLocation);
        }

        public string FileName { get; private set; } = string.Empty;
        public string FullURL { get; private set; } = string.Empty;
        public string ListFullURL { get; private set; } = string.Empty;
        public string ListName { get; private set; } = string.Empty;
        public string Site { get; private set; } = string.Empty;
        public string UrlDisplayName { get; private set; } = string.Empty;
        public Server Server { get; private set; }
        public string FileType => cboFileTypes.SelectedItem as string ?? string.Empty;
        public string SelectedFileType => FileType.Length == 0 ? string.Empty : "." + FileType;
        public SaveOnSendOptions SaveOnSendOption { get; private set; } = SaveOnSendOptions.Cancel;

        private void Save_Click(object sender, RoutedEventArgs e)
        {
            var location = Tree.SelectedItem as TreeItemVM;
            string listName = GetListName(location);
            string name = txtFileName.Text.Trim();
            if (listName == null || (name.Length == 0 && !_fileNameLocked))
                return;

            ListFullURL = location.Path.TrimEnd('/');
            ListName = listName;
            Site = location.WebUrl;
            UrlDisplayName = location.Name;
            Server = ServerCollection.Current[location.WebAppUrl] ?? Server;
            FileName = name;
            FullURL = name.Length == 0 ? ListFullURL
                : ListFullURL + "/" + (SelectedFileType.Length == 0 || name.EndsWith(SelectedFileType, StringComparison.OrdinalIgnoreCase) ? name : name + SelectedFileType);
            SaveOnSendOption = SaveOnSendOptions.None;
            DialogResult = true;
        }

        private void DoNotSave_Click(object sender, RoutedEventArgs e)
        {
            SaveOnSendOption = SaveOnSendOptions.DoNotSave;
            DialogResult = false;
        }

        /// <summary>The list a library or folder item belongs to; null for anything that is neither.</summary>
        internal static string GetListName(TreeItemVM location)
        {
            switch (location)
            {
                case ListVM list:
                    return list.ListName;
                case FolderVM folder:
                    return folder.Folder?.ListName ?? (folder.TryGetParentListVm(out var parent) ? parent.ListName : folder.List?.DisplayText);
                default:
                    return null;
            }
        }

        /// <summary>Shows the SharePoint tree, at the given location if there is one.</summary>
        internal static async void OpenTree(TreeView.TreeView tree, Uri location)
        {
            try
            {
                tree.SetMode(TreeMode.SharePoint);
                if (location != null)
                    await tree.NavigateToUrlAsync(location.OriginalString, false, false, true);
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
            }
        }

        /// <summary>Lists the files of the location selected in the tree.</summary>
        internal static void ShowFiles(TreeView.TreeView tree, FileList files)
        {
            if (tree.SelectedItem is TreeItemVM location && location.CreateFilter() is ItemFilter filter)
                files.RefreshFiles(filter);
        }
    }
}
