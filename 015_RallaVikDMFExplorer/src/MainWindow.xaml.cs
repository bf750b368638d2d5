using System;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using DMFUtilities;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Commands;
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
