/*
 * Starts the WPF application behind a splash window and hands over to the main window. The static
 * constructor records the thread that creates the App, and the instance constructor makes a user
 * cancel on the splash shut the app down. OnStartup shows the splash, then awaits logger setup and
 * a local-service check, and starts extension discovery without waiting for it. It then shows the
 * main window; the splash closes when that window raises Loaded. Closing the main window, or any
 * startup failure caught by the general handler, goes through ExitApp to Shutdown.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using DMFUtilities;
using log4net;
using log4net.Config;
using RallaVik.DMF.Explorer.Properties;
using RallaVik.DMF.ServiceProxy.Utilities;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using Trace = DMFUtilities.Trace;

namespace RallaVik.DMF.Explorer
{
    public partial class App : Application
    {
        private MainWindow      _mainWindow;
        private readonly SplashWindow  _splash = new SplashWindow();

        /// <summary>
        /// A static constructor runs before the first App instance is built, so this records the
        /// thread that constructs the App.
        /// </summary>
        static App()
        {
            DMFUtilities.ThreadingHelper.ApplicationThread = Thread.CurrentThread;
        }
        public App()
        {
            // Only Cancel_OnClick sets IsCanceled, so the closes made in MainWindow_OnLoaded and
            // ExitApp do not call Shutdown from here.
            _splash.Closed += (sender, e) =>
            {
                if (_splash.IsCanceled)
                {
                    Shutdown();
                }
            };
        }

        protected override async void OnStartup(StartupEventArgs e)
        {
            try
            {
                base.OnStartup(e);
                DMFApplication.Initialise();
                System.Windows.Forms.Integration.WindowsFormsHost.EnableWindowsFormsInterop();
                System.Windows.Forms.Application.EnableVisualStyles();
                // The splash is shown before the first await so that it stays visible while
                // logging and the service check run.
                _splash.Show();

                await LoadAndConfigureLoggerAsync();

                Trace.WriteInformation("Explorer Starting");

                // A local service that is not ready is only logged; startup still goes on to the
                // main window.
                if (!await CheckLocalServiceAsync())
                {
                    Trace.WriteWarning("Local Service not ready!");
                }

                Trace.WriteInformation("Initializing DMFApplication");
                // The task is discarded, so its exceptions are not observed here and the main
                // window does not wait for discovery.
                _ = ExtensibilityUtility.DiscoverExtensionsAsync();   // Warm the cache in background

                if (!ShowMainWindow())
                {
                    DMFMessageBox.ShowError();
                    ExitApp();
                }

                Trace.WriteInformation("DMF Explorer Started");
            }
            catch (TargetInvocationException ex)
            {
                // Reports the wrapped exception's message rather than the wrapper's, and unlike
                // the general handler below it does not call ExitApp.
                Trace.WriteError("TargetInvocationException");
                Trace.WriteError(ex);
                DMFMessageBox.ShowError(ex.InnerException?.Message);
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
                DMFMessageBox.ShowError(ex.Message);
                ExitApp();
            }
        }

        private static async Task<bool> CheckLocalServiceAsync()
        {
            Trace.WriteInformation("Checking Local Service");
            bool localServiceReady = false;

            // The lambda writes the captured local so the service result comes out alongside the
            // elapsed time that StartAsync returns.
            var elapsed = await TimedExecution.StartAsync(async () => 
                                 localServiceReady = await ServiceUtility.EnsureLocalServiceReadyAsync(ServiceUtility.DefaultLocalServiceReadyTimeout));

            Trace.WriteInformation($"Local Service ready:{localServiceReady} Elapsed:{elapsed.TotalMilliseconds}ms");

            return localServiceReady;
        }

        private bool ShowMainWindow()
        {
            Stopwatch stopwatch = new Stopwatch();
            stopwatch.Start();
            try
            {
                Trace.WriteInformation("Showing Main Window");
                string[] args = Environment.GetCommandLineArgs();
                // GetCommandLineArgs puts the executable path at index 0, so "Explorer.exe foo"
                // gives initialUrl "foo", while no argument or a blank one gives an empty string.
                string initialUrl = args.Length > 1 && !string.IsNullOrWhiteSpace(args[1]) ? args[1] : String.Empty;
                _mainWindow = string.IsNullOrWhiteSpace(initialUrl) ? new MainWindow() : new MainWindow(initialUrl);
                // The main window gets the same splash instance that App closes on Loaded.
                _mainWindow.SplashWindow = _splash;

                Trace.WriteInformation($"InitialUrl:{initialUrl}");
                
                _mainWindow.Closed += OnMainWindowClosed;
                // Show splash until the browsing UI is actually ready, not just when the window instance is created.
                _mainWindow.Loaded += MainWindow_OnLoaded;
                _mainWindow.Show();
                Trace.WriteInformation("Main Window created.");

                return true;
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
                // Any failure in constructing or showing the window returns false, which makes
                // OnStartup show an error and exit.
                return false;
            }
            finally
            {
                stopwatch.Stop();
                // The finally block logs the elapsed time on both the success path and the failure
                // path.
                Trace.WriteInformation($"ShowMainWindow Elapsed:{stopwatch.Elapsed.TotalMilliseconds}ms");
            }
        }

        private void MainWindow_OnLoaded(object sender, RoutedEventArgs e)
        {
            // Unsubscribing means the splash is closed from here only once, even if Loaded is
            // raised again.
            _mainWindow.Loaded -= MainWindow_OnLoaded;
            _splash?.Close();
        }

        private void ExitApp()
        {            
            Trace.WriteInformation("DMF Explorer Shutdown");
            _splash?.Close();
            // Shutdown is called directly because closing the splash here leaves IsCanceled false,
            // so the Closed handler would not end the app.
            Shutdown();
        }

        private void OnMainWindowClosed(object sender, EventArgs e)
        {
            ExitApp();
        }

        private static async Task LoadAndConfigureLoggerAsync()
        {
            Stopwatch stopWatch = new Stopwatch(); stopWatch.Start();
            // Configuration runs on a thread-pool thread so the UI thread stays free to render the
            // splash.
            await Task.Run(() =>
             {
                 var logger = LogManager.GetLogger(MethodInfo.GetCurrentMethod()?.DeclaringType);
                 XmlConfigurator.Configure(LorneLor.Log4NetConfig.GetConfig());
             });
            stopWatch.Stop();

            Trace.WriteInformation($"Logger initialized elapsed:{stopWatch.Elapsed.TotalMilliseconds}ms");
        }
    }
}
