/*
 * Starts the tray process. Main raises the thread-pool minimum when the service channel uses TCP,
 * hooks unhandled exceptions, then runs a single-instance Windows Forms application whose main
 * form is a LocalServiceTray. The static constructor builds the one instance before Main executes,
 * so Current is already set when Main calls Run. When an exception goes unhandled, the service
 * caches are persisted; when startup fails, the error is traced and shown in a message box.
 */
using Microsoft.VisualBasic.ApplicationServices;
using RallaVik.DMF.LocalService.Service;
using System;
using System.Windows.Forms;
using DMFUtilities;

namespace RallaVik.DMF.LocalService
{
    public class LocalServiceApplication : WindowsFormsApplicationBase
    {
        public static LocalServiceApplication Current { get; }
        /// <summary>
        /// Visual styles and the text-rendering default must be set before any window exists, so
        /// they come before the instance is constructed.
        /// </summary>
        static LocalServiceApplication()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Current = new LocalServiceApplication();
        }

        [STAThread]
        private static void Main()
        {
            // Under Mono the hosts' calls hold pool threads (LocalServiceTray.Open); Mono's pool takes a raised minimum only as
            // work items complete, which they no longer do once the hosts' listeners block its threads, so it is raised first.
            if (ServiceProxy.LocalServiceChannel.UseTcp)
                LocalServiceTray.RaiseThreadPoolMinimum(LocalServiceTray.MaxConcurrentCalls);
            try
            {
                var commandLineArgs = Environment.GetCommandLineArgs();
                
                AppDomain.CurrentDomain.UnhandledException += CurrentDomain_UnhandledException;
                LocalServiceApplication.Current.Run(commandLineArgs);
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Error starting Tray Application. {ex}");
                DMFMessageBox.ShowError();
            }
        }

        private LocalServiceApplication()
        {
            // With single-instance mode on, a second launch raises StartupNextInstance in the
            // running process, where the handler does nothing, instead of starting another tray.
            IsSingleInstance = true;
            StartupNextInstance += OnStartupNextInstance;
        }

        private void OnStartupNextInstance(object sender, StartupNextInstanceEventArgs e)
        {
        }

        protected override void OnCreateMainForm()
        {
            MainForm = new LocalServiceTray();
            Trace.WriteInformation("Local Service StartUp");
        }

        /// <summary>
        /// Null until OnCreateMainForm has run.
        /// </summary>
        public LocalServiceTray TrayApp => MainForm as LocalServiceTray;

        /// <summary>
        /// Saves the service caches whenever any exception in the domain goes unhandled.
        /// </summary>
        private static async void CurrentDomain_UnhandledException(object sender, System.UnhandledExceptionEventArgs e)
        {
            await LocalDMFService.Current.PersistCachesAsync();
        }
        protected override void OnShutdown()
        {
            Trace.WriteInformation("Local Service Shutdown");
            base.OnShutdown();
        }
    }
}
