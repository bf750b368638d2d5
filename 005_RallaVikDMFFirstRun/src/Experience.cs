using RallaVik.DMF.Extensibility.FirstRun;
using RallaVik.DMF.FirstRun.UI;

namespace RallaVik.DMF.FirstRun
{
    using Microsoft.ApplicationInsights.WindowsServer.TelemetryChannel;
    using System.ComponentModel.Composition;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Threading;
    using System;
    using Microsoft.ApplicationInsights;
    using Extensibility;

    /// <summary>
    /// Entry point for the first-run wizard. Show opens it as a modeless window, and telemetry
    /// buffered during the run is flushed when that window closes.
    /// </summary>
    [DMFExtension(typeof(IFirstRunExperience), typeof(Experience), Author = "RallaVik", Name = "DMF First Run Experience", MinSupportedVersion = "10.4.0.0")]
    public class Experience : IFirstRunExperience
    {
        /// <summary>
        /// Runs once per AppDomain on first use of this type, so the session id and channel are
        /// shared by every Show in the process. Application.Current must already exist here.
        /// </summary>
        static Experience()
        {
            // Alwaaaaay enable server telemetry
            var telemetryChannel = new ServerTelemetryChannel();
            // The channel must be in the active configuration before the parameterless
            // TelemetryClient below is created, because that client reads this configuration.
            telemetryChannel.Initialize(Microsoft.ApplicationInsights.Extensibility.TelemetryConfiguration.Active);
            Microsoft.ApplicationInsights.Extensibility.TelemetryConfiguration.Active.TelemetryChannel = telemetryChannel;
            Telemetry = new TelemetryClient();
            Telemetry.InstrumentationKey = "00000000-0000-0000-0000-000000000000";
            // Make the most of this run of the wizard
            Telemetry.Context.Session.Id = Guid.NewGuid().ToString();
            Telemetry.Context.Component.Version = typeof(Experience).Assembly.GetName().Version.ToString();
            Telemetry.Context.Device.OperatingSystem = Environment.OSVersion.ToString();
            // Installed on the current thread only. At Background priority, awaited continuations
            // resume after input and rendering work already queued on the dispatcher.
            DispatcherSyncContext = new DispatcherSynchronizationContext(System.Windows.Application.Current.Dispatcher, DispatcherPriority.Background);
            SynchronizationContext.SetSynchronizationContext(DispatcherSyncContext);
        }

        public static TelemetryClient Telemetry { get; } = null;
        public static DispatcherSynchronizationContext DispatcherSyncContext { get; }

        /// <summary>
        /// The wizard is for the user's first start of the DMF: once it has been shown, it is not shown again.
        /// </summary>
        public bool AlwaysRun => false;

        /// <summary>
        /// Shows the wizard unless it has already run for this user (or a policy says so); returns once it is shown,
        /// so the host goes on starting while the wizard is open.
        /// </summary>
        public Task RunAsync()
        {
            if (!AlwaysRun && UserOptions.FirstRunComplete)
            {
                return Task.CompletedTask;
            }

            Show();
            return Task.CompletedTask;
        }

        public void Show()
        {
            var ui = new ExperienceWindow();
            // Without this, keyboard input from a Windows Forms message loop does not reach the
            // modeless WPF window.
            System.Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(ui);
            ui.Loaded += Experience_Loaded;
            ui.Closed += Experience_Closed;
            ui.Show();
        }


        /// <summary>
        /// Setting Topmost briefly brings the window in front of the host without leaving it pinned
        /// above other windows.
        /// </summary>
        private void Experience_Loaded(object sender, RoutedEventArgs e)
        {
            (sender as ExperienceWindow).Topmost = true;
            (sender as ExperienceWindow).Activate();
            (sender as ExperienceWindow).Topmost = false;
        }

        /// <summary>
        /// Pushes out items still held in the channel's buffer.
        /// </summary>
        private async void Experience_Closed(object sender, EventArgs e)
        {
            UserOptions.FirstRunComplete = true;
            await Telemetry.FlushAsync(CancellationToken.None);
        }
    }
}
