using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;
using System.Xml.Linq;
using DMFUtilities;
using Microsoft.VisualStudio.Threading;
using RallaVik.DMF.Extensibility.Email;
using RallaVik.DMF.Extensibility.Office;
using RallaVik.DMF.WPFExtensions.InteropServices;
using msol = Microsoft.Office.Interop.Outlook;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// The DMF side of the WPF application in every host: the _DMF_* strings, the main window handle,
    /// the JoinableTaskFactory of the UI thread, the Outlook add-in and the event aggregator.
    /// The hosts with an App of their own (Explorer, upload, protocol handler) keep it: WPF allows one
    /// Application per domain, so Initialise creates one (OnExplicitShutdown) only where none exists,
    /// as in Office, and merges the strings into its resources.
    /// </summary>
    public sealed class DMFApplication : IDmfApplication
    {
        private const string StringsUri = "/RallaVik.DMF.WPFExtensions;component/Resources/DMFStrings.xaml";

        private static readonly Lazy<DMFApplication> s_current = new Lazy<DMFApplication>(() => new DMFApplication());
        private static readonly EventAggregator s_events = new EventAggregator();
        private static JoinableTaskFactory s_joinableTaskFactory;
        private static bool s_uiThreadFactory;

        private readonly Lazy<ResourceDictionary> _strings = new Lazy<ResourceDictionary>(
            () => Type.GetType("Mono.Runtime") != null ? ReadStrings() : LoadStrings());
        private readonly Lazy<CentralConfiguration> _centralConfiguration = new Lazy<CentralConfiguration>(() => new CentralConfiguration());
        private IDmfOutlookAddIn _outlookAddIn;
        private Func<IntPtr> _getMainWindowHandle;

        private DMFApplication()
        {
        }

        public static DMFApplication Current => s_current.Value;

        /// <summary>
        /// The factory of the UI thread once Initialise has run; before that (e.g. in the local service)
        /// one without a main-thread context.
        /// </summary>
        public static JoinableTaskFactory JoinableTaskFactory =>
            LazyInitializer.EnsureInitialized(ref s_joinableTaskFactory, () => new JoinableTaskContext().Factory);

        public static msol.Application OutlookApp => Current._outlookAddIn?.Application;

        /// <summary>
        /// Called once by each host on its UI thread. The Outlook add-in passes itself and how to find
        /// the active Outlook window; <paramref name="renderForMonitorDpi"/> is read by the panes themselves.
        /// </summary>
        public static void Initialise(IDmfOutlookAddIn outlookAddIn = null, Func<IntPtr> getMainWindowHandle = null, bool renderForMonitorDpi = false)
        {
            var current = Current;
            current._outlookAddIn = outlookAddIn ?? current._outlookAddIn;
            current._getMainWindowHandle = getMainWindowHandle ?? current._getMainWindowHandle;

            var application = InitialiseStrings();
            current.EnsureSynchronizationContext();
            if (!s_uiThreadFactory && application.Dispatcher != null)
            {
                s_joinableTaskFactory = new JoinableTaskContext(application.Dispatcher.Thread, new DispatcherSynchronizationContext(application.Dispatcher)).Factory;
                s_uiThreadFactory = true;
            }
        }

        /// <summary>
        /// The strings part of Initialise, alone for a process without WPF windows (the local service): the _DMF_* strings
        /// in the application resources and in DMFLanguageCentre.
        /// </summary>
        public static Application InitialiseStrings()
        {
            var strings = Current._strings.Value;
            var application = Application.Current ?? new Application { ShutdownMode = ShutdownMode.OnExplicitShutdown };
            if (!application.Resources.MergedDictionaries.Contains(strings))
            {
                application.Resources.MergedDictionaries.Add(strings);
            }

            DMFLanguageCentre.SetTranslationsDictionary(strings);
            return application;
        }

        /// <summary>Apart (never inlined) so that Mono, which lacks LoadComponent, can compile the caller.</summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static ResourceDictionary LoadStrings() => (ResourceDictionary)Application.LoadComponent(new Uri(StringsUri, UriKind.Relative));

        /// <summary>
        /// Mono has no WPF to load the compiled dictionary: DMFStrings.xaml is also embedded as it stands, and each
        /// x:Key and its text (every entry is a string) go into a dictionary.
        /// </summary>
        private static ResourceDictionary ReadStrings()
        {
            XNamespace x = "http://schemas.microsoft.com/winfx/2006/xaml";
            var strings = new ResourceDictionary();
            using (var xaml = typeof(DMFApplication).Assembly.GetManifestResourceStream("RallaVik.DMF.WPFExtensions.Resources.DMFStrings.xaml"))
            {
                foreach (var entry in XDocument.Load(xaml).Root.Elements())
                {
                    strings[(string)entry.Attribute(x + "Key")] = entry.Value;
                }
            }

            return strings;
        }

        public IntPtr MainWindowHandle
        {
            get
            {
                if (_getMainWindowHandle != null)
                {
                    return _getMainWindowHandle();
                }

                var mainWindow = Application.Current?.Dispatcher.Invoke(() => Application.Current.MainWindow);
                return mainWindow != null ? new WindowInteropHelper(mainWindow).Handle : Process.GetCurrentProcess().MainWindowHandle;
            }
        }

        public ICentralConfiguration CentralConfiguration => _centralConfiguration.Value;

        public string GetStringResource(string resourceKey)
        {
            return _strings.Value.Contains(resourceKey) ? _strings.Value[resourceKey] as string : null;
        }

        public static string GetResourceString(string resourceKey) => Current.GetStringResource(resourceKey);

        /// <summary>
        /// On the UI thread of the application, sets its dispatcher context when the thread has none
        /// (COM calls from Office arrive without one), so awaits come back to the UI thread.
        /// </summary>
        public void EnsureSynchronizationContext()
        {
            var dispatcher = Application.Current?.Dispatcher;
            if (SynchronizationContext.Current == null && dispatcher != null && dispatcher.CheckAccess())
            {
                SynchronizationContext.SetSynchronizationContext(new DispatcherSynchronizationContext(dispatcher));
            }
        }

        /// <summary>
        /// The licence codes of the products this client accepts.
        /// </summary>
        public static List<string> GetValidLicenceCodes() => new List<string> { "DMF", "DMFPro" };

        public static SubscriptionToken SubscribeToEvent<T>(Action<T> action, Predicate<T> matchPredicate = null)
        {
            return s_events.Subscribe(action, EventThreadOption.PublisherThread, false, matchPredicate);
        }
    }
}
