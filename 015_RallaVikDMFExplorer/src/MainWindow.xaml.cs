using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using DMFUtilities;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Events;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Ribbon.ViewModel;
using RallaVik.DMF.WPFExtensions.TreeView;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using DmfTreeView = RallaVik.DMF.WPFExtensions.TreeView.TreeView;
using Trace = DMFUtilities.Trace;

namespace RallaVik.DMF.Explorer
{
    /// <summary>
    /// The explorer: mode selector and tree on the left, the files of the selected location with their preview on the
    /// right, the backstage in the ribbon. Opens the SharePoint tree (at the start url if there is one) when loaded, and
    /// goes to the locations the protocol handler (006) sends on the named pipe.
    /// </summary>
    public partial class MainWindow : DpiAwareFluentWindow
    {
        private readonly string _initialLocation;
        private readonly NamedPipeListener<string> _pipeListener = new NamedPipeListener<string>();

        public MainWindow() : this(string.Empty)
        {
        }

        public MainWindow(string url)
        {
            InitializeComponent();
            Title = Properties.Settings.Default.ApplicationTitle;
            _initialLocation = ExplorerLocation.FromUrl(url);
            OpenFileHelper.Current ??= new LorneLor.OpenFileHelper();

            BackstageItems.ItemsSource = BackstageModel.Items
                .Where(item => item != BackstageModel.HelpWhatsNew || BackstageModel.WhatsNewButtonVisibility == Visibility.Visible)
                .ToList();

            Files.FileList.GetCurrentLocation = () => Tree.SelectedItem as TreeItemVM;
            Tree.AddHandler(DmfTreeView.LocationChanged, new RoutedEventHandler((s, e) => ShowFiles()));

            // The file list's routed events, handled as the Outlook pane (024's SharePointItemView) handles them.
            Files.AddHandler(FileList.ItemDoubleClick, new RoutedEventHandler((s, e) => OpenFiles(new List<FileListItem> { (FileListItem)e.OriginalSource }, false)));
            Files.AddHandler(FileList.FilesOpen, new RoutedEventHandler((s, e) => OpenFiles((List<FileListItem>)e.OriginalSource, false)));
            Files.AddHandler(FileList.FilesOpenReadOnly, new RoutedEventHandler((s, e) => OpenFiles((List<FileListItem>)e.OriginalSource, true)));
            Files.AddHandler(FileList.FolderNavigation, new RoutedEventHandler(HandleFolderNavigation));
            Files.AddHandler(FileList.OpenLocationEvent, new RoutedEventHandler(HandleOpenLocation));
            Files.AddHandler(FileList.FolderRename, new RoutedEventHandler((s, e) =>
            {
                if (e is UrlChangedEventArgs args) Tree.HandleFolderUrlChanged(args.FromUrl, args.ToUrl);
            }));
            Files.AddHandler(FileList.SendLink, new RoutedEventHandler((s, e) => Send(e, SendUtils.SendType.Link)));
            Files.AddHandler(FileList.SendFile, new RoutedEventHandler((s, e) => Send(e, SendUtils.SendType.Attachment)));

            Bind(RibbonCommands.BrowseMode, () => Tree.SetMode(TreeMode.SharePoint));
            Bind(RibbonCommands.FavoritesMode, () => Tree.SetMode(TreeMode.Favourites));
            Bind(RibbonCommands.RecentMode, () => Tree.SetMode(TreeMode.Recents));
            Bind(RibbonCommands.SearchMode, () => Tree.SetMode(TreeMode.Search));
            Bind(BackstageCommands.HelpSupport, () => FileHelper.OpenWebPageInBrowser(DMFSettings.Current.HelpWebSite.Value));
            Bind(BackstageCommands.FeedbackForm, () => FileHelper.OpenWebPageInBrowser(DMFSettings.Current.FeedbackFormPath.Value));
            Bind(BackstageCommands.WhatsNew, () => FileHelper.OpenWebPageInBrowser(DMFSettings.Current.WhatsNewBaseUrl.Value));
            Bind(BackstageCommands.Options, ShowOptions);
            Bind(BackstageCommands.ManageOfflineFilesCommand, () => Process.Start(DmfTreeView.GetOfflineFilePath()));
            Bind(BackstageCommands.ViewTraceFiles, () => Process.Start(WindowsUtils.TraceLocation()));
            Bind(BackstageCommands.ClearTraceFiles, Trace.DeleteAllTraceFiles);

            _pipeListener.MessageReceived += PipeListener_MessageReceived;
            _pipeListener.Error += (s, e) => Trace.WriteWarning($"Explorer named pipe {e.ErrorType}: {e.Exception}");
            Loaded += MainWindow_Loaded;
            Closed += (s, e) => _pipeListener.Dispose();
        }

        /// <summary>The splash shown while starting; App closes it once this window has loaded.</summary>
        public SplashWindow SplashWindow { get; set; }

        private void MainWindow_Loaded(object sender, RoutedEventArgs e)
        {
            Loaded -= MainWindow_Loaded;
            Modes.LoadModes();
            Modes.SetMode(ViewMode.Browse);
            Tree.SetMode(TreeMode.SharePoint, _initialLocation);
            _pipeListener.Start();
        }

        /// <summary>Runs on a pool thread: a location for this explorer is opened on the UI thread.</summary>
        private void PipeListener_MessageReceived(object sender, NamedPipeListenerMessageReceivedEventArgs<string> e)
        {
            var process = Process.GetCurrentProcess();
            if (!ExplorerLocation.TryGetLocationFromMessage(e.Message, process.Id, process.SessionId, out var location))
            {
                Trace.WriteWarning($"Explorer ignored named pipe message: {e.Message}");
                return;
            }

            Dispatcher.BeginInvoke(new Action(() =>
            {
                if (WindowState == WindowState.Minimized)
                {
                    WindowState = WindowState.Normal;
                }

                Activate();
                Modes.SetMode(ViewMode.Browse);
                Tree.SetMode(TreeMode.SharePoint, location);
            }));
        }

        /// <summary>
        /// One folder or document set is navigated to (a OneNote notebook opens); other items open through
        /// OpenFileHelper, read-only when asked.
        /// </summary>
        private async void OpenFiles(List<FileListItem> items, bool readOnly)
        {
            try
            {
                if (items?.Count == 1 && items[0] is SPFileItem folder && (folder.IsFolder || folder.IsDocSet) && !folder.IsOneNoteNotebook)
                {
                    Files.FileList.RaiseEvent(new RoutedEventArgs(FileList.FolderNavigation, folder));
                    return;
                }

                foreach (var item in items ?? new List<FileListItem>())
                {
                    await (readOnly ? item.OpenReadOnlyAsync() : item.OpenAsync());
                }
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
            }
        }

        /// <summary>A folder is shown in the tree (a file: its folder); without an item the node shown is refreshed.</summary>
        private async void HandleFolderNavigation(object sender, RoutedEventArgs e)
        {
            try
            {
                e.Handled = true;
                if (e.OriginalSource is SPFileItem item)
                {
                    Tree.SetMode(TreeMode.SharePoint, item.IsFile ? item.ContainerPath : item.FullFilePath);
                }
                else
                {
                    await Tree.RefreshThisNode();
                }
            }
            catch (Exception ex)
            {
                Trace.WriteError("Folder navigation: " + ex);
            }
        }

        /// <summary>The tree goes to the folder holding the item (Open file location).</summary>
        private void HandleOpenLocation(object sender, RoutedEventArgs e)
        {
            string location = e.OriginalSource is FileListItem item ? item.GetActualItem().ContainerPath : e.OriginalSource?.ToString();
            if (string.IsNullOrWhiteSpace(location))
            {
                Trace.WriteError("Could not get Url from source");
                return;
            }

            Tree.SetMode(TreeMode.SharePoint, location);
        }

        /// <summary>A new Outlook mail with the selected files as links or attachments.</summary>
        private async void Send(RoutedEventArgs e, SendUtils.SendType sendType)
        {
            try
            {
                e.Handled = true;
                await SendUtils.SendItemsAsync(DMFApplication.OutlookApp ?? new Microsoft.Office.Interop.Outlook.Application(), (List<FileListItem>)e.OriginalSource, sendType, false, null);
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
                DMFMessageBox.ShowError();
            }
        }

        private void ShowFiles()
        {
            if (Tree.SelectedItem is TreeItemVM location && location.CreateFilter() is ItemFilter filter)
            {
                Files.FileList.RefreshFiles(filter);
            }
        }

        private async void ShowOptions()
        {
            try
            {
                var settingsWindow = new SettingsWindow { Owner = this };
                if (settingsWindow.ShowDialog() != true)
                {
                    return;
                }

                await settingsWindow.SaveSettingsChangesAsync();
                if (settingsWindow.RequireRefreshServerTree)
                {
                    settingsWindow.SaveSharepointTree();
                    Tree.SetMode(TreeMode.SharePoint);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
            }
        }

        private void Bind(ICommand command, Action action)
        {
            CommandBindings.Add(new CommandBinding(command, (s, e) =>
            {
                try
                {
                    action();
                }
                catch (Exception ex)
                {
                    Trace.WriteError(ex);
                }
            }));
        }
    }
}
