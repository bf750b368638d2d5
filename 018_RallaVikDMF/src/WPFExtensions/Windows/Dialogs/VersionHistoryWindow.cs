using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.Types;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.Windows.Dialogs
{
    /// <summary>
    /// The versions of a file: open one (after the window closes), restore one, delete one, all
    /// or the minor ones. Restoring in a library that requires check-out needs the file checked
    /// out to the user. HasChanged tells the file list to reload.
    /// </summary>
    public class VersionHistoryWindow : ChildWindow
    {
        private readonly FileListItem _item;
        private readonly ListView _versionsList;
        private readonly VersionsServiceClient _versionsService;
        private List<miveRenFileVersion> _versions = new List<miveRenFileVersion>();
        private miveRenFileVersion _pendingVersion;

        public VersionHistoryWindow(FileListItem item, bool checkout, bool minor)
        {
            _item = item;
            Title = $"{Application.Current?.Resources["_DMF__VersionHistory"]} - {item.FileName}";
            Width = 620;
            Height = 420;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            var server = DMFUtilities.ServerCollection.Current[item.WebAppURL];
            _versionsService = new VersionsServiceClient(item.SitePath, server);

            var view = new GridView();
            view.Columns.Add(new GridViewColumn { Header = "No.", Width = 60, DisplayMemberBinding = new System.Windows.Data.Binding(nameof(miveRenFileVersion.Number)) });
            view.Columns.Add(new GridViewColumn { Header = "Modified", Width = 150, DisplayMemberBinding = new System.Windows.Data.Binding(nameof(miveRenFileVersion.Created)) });
            view.Columns.Add(new GridViewColumn { Header = "Modified by", Width = 150, DisplayMemberBinding = new System.Windows.Data.Binding(nameof(miveRenFileVersion.CreatedBy)) });
            view.Columns.Add(new GridViewColumn { Header = Application.Current?.Resources["_DMF__VersionComments"], Width = 220, DisplayMemberBinding = new System.Windows.Data.Binding(nameof(miveRenFileVersion.Comments)) });
            _versionsList = new ListView { View = view, SelectionMode = SelectionMode.Single };
            _versionsList.MouseDoubleClick += (s, e) => OpenSelected();

            var buttons = new WrapPanel { HorizontalAlignment = HorizontalAlignment.Right, Margin = new Thickness(0, 8, 0, 0) };
            buttons.Children.Add(CreateButton("Open", OpenSelected));
            var restore = CreateButton(Application.Current?.Resources["_DMF__VersionRestore"], () => Change(v => _versionsService.RestoreVersion(_item.FullFilePath, v.Number)));
            restore.IsEnabled = !checkout || item.CheckedOutToMe;
            buttons.Children.Add(restore);
            buttons.Children.Add(CreateButton("Delete", () => Change(v => _versionsService.DeleteVersion(_item.FullFilePath, v.Number))));
            if (minor)
            {
                buttons.Children.Add(CreateButton(Application.Current?.Resources["_DMF__VersionDeleteMinor"], DeleteMinorVersions));
            }

            buttons.Children.Add(CreateButton(Application.Current?.Resources["_DMF__VersionDeleteAll"], DeleteAllVersions));
            var close = CreateButton(Application.Current?.Resources["_DMF_Close"] ?? "Close", Close);
            close.IsCancel = true;
            buttons.Children.Add(close);

            var panel = new DockPanel { Margin = new Thickness(10) };
            DockPanel.SetDock(buttons, Dock.Bottom);
            panel.Children.Add(buttons);
            panel.Children.Add(_versionsList);
            Content = panel;

            LoadVersions();
        }

        public bool HasChanged { get; private set; }

        public bool PendingOpen => _pendingVersion != null;

        /// <summary>
        /// Opens the version chosen in the window (the latest one as the file itself).
        /// </summary>
        public async Task OpenVersion()
        {
            if (_pendingVersion == null)
            {
                return;
            }

            var latest = _versions.FirstOrDefault(v => v.IsLatestVersion) ?? _pendingVersion;
            if (_pendingVersion.IsLatestVersion)
            {
                await DMFUtilities.FileHelper.OpenFile(_item.SitePath, _pendingVersion.Uri.ToString());
            }
            else
            {
                await DMFUtilities.FileHelper.OpenFileVersion(_item.SitePath, latest.Uri.ToString(), _pendingVersion.Uri.ToString(), _pendingVersion.Number);
            }
        }

        private static Button CreateButton(object content, Action click)
        {
            var button = new Button { Content = content, MinWidth = 75, Margin = new Thickness(6, 0, 0, 0), Padding = new Thickness(6, 1, 6, 1) };
            button.Click += (s, e) => click();
            return button;
        }

        private void LoadVersions()
        {
            try
            {
                var server = DMFUtilities.ServerCollection.Current[_item.WebAppURL];
                var retriever = new DMFUtilities.DMFFileInfoRetriever(server, _item.SitePath);
                _versions = retriever.getFileVersions(DMFUtilities.UrlUtility.CreateUri(_item.FullFilePath),
                    DMFUtilities.UrlUtility.CreateUri(_item.ContainerPath), _item.ListID, _item.UniqueID).ToOrderedList();
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError("Error getting versions. " + ex);
                _versions = new List<miveRenFileVersion>();
            }

            _versionsList.ItemsSource = _versions;
        }

        private void OpenSelected()
        {
            if (_versionsList.SelectedItem is miveRenFileVersion version)
            {
                _pendingVersion = version;
                Close();
            }
        }

        private void Change(Action<miveRenFileVersion> change)
        {
            if (!(_versionsList.SelectedItem is miveRenFileVersion version))
            {
                return;
            }

            Run(() => change(version));
        }

        private void DeleteMinorVersions()
        {
            Run(() =>
            {
                foreach (var version in _versions.Where(v => !v.IsLatestVersion && !v.Number.EndsWith(".0")))
                {
                    _versionsService.DeleteVersion(_item.FullFilePath, version.Number);
                }
            });
        }

        private void DeleteAllVersions()
        {
            Run(() => _versionsService.DeleteAllVersions(_item.FullFilePath));
        }

        private void Run(Action change)
        {
            try
            {
                change();
                HasChanged = true;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                DMFUtilities.DMFMessageBox.ShowError();
            }

            LoadVersions();
        }
    }
}
