/*
 * Shows HTML strings in either a WebView2 control or the classic WebBrowser control, choosing
 * WebView2 when a runtime is detected. Callers only use NavigateToString. The first call builds
 * the chosen browser, and until that browser reports ready the latest HTML is parked in
 * _initializeHtml. The ready handler then marks the control initialized and shows that HTML; after
 * that, navigation is posted to the dispatcher through _navigateAction. If WebView2 setup fails,
 * support is switched off and the same HTML is sent again, which builds the WebBrowser instead.
 * Disposal clears the grid, disposes both browsers and deletes the WebView2 user data folder.
 */
using RallaVik.DMF.Interop;
using Microsoft.Web.WebView2.Wpf;
using Microsoft.Web.WebView2.Core;
using System;
using System.IO;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows.Controls;
using System.Windows.Interop;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Markup;
namespace RallaVik.DMF.FirstRun.UI
{
    public sealed partial class WebViewControl : UserControl, IDisposable
    {
        private const string HtmlBlank = "<html></html>";
        /// <summary>
        /// Holds the HTML to show once the browser is ready. Later calls during setup overwrite it,
        /// so only the last one is shown.
        /// </summary>
        private string _initializeHtml = HtmlBlank;
        /// <summary>
        /// Bound to the navigation method of whichever browser was built; it stays null until setup
        /// creates one.
        /// </summary>
        private Action<string> _navigateAction;
        private WebView2 _webView2;
        private WebBrowser _webBrowser;
        private bool _initializing;
        private bool _initialized;
        private bool _disposed;
        /// <summary>
        /// Null until detection first runs. It is set to false on any detection or setup failure,
        /// after which the WebBrowser path is used.
        /// </summary>
        private bool? _supportsWebView2;

        /// <summary>
        /// Created lazily by WebView2UserDataFolder and deleted on Dispose.
        /// </summary>
        private string _webView2UserDataFolder;

        public WebViewControl()
        {
            this.InitializeComponent();
        }

        private void SetupControl()
        {
            // Set before branching so that NavigateToString calls made during setup only store
            // their HTML.
            this._initializing = true;
            if (this.SupportsWebView2)
                this.SetupWebView2Control();
            else
                this.SetupBrowserControl();
        }

        public bool SupportsWebView2
        {
            get
            {
                try
                {
                    if (_supportsWebView2.HasValue)
                    {
                        return _supportsWebView2.Value;
                    }

                    // A null or empty version string counts as no runtime. The answer is cached,
                    // so detection runs once per instance unless a later failure forces it to
                    // false.
                    var version = CoreWebView2Environment.GetAvailableBrowserVersionString();

                    _supportsWebView2 = !string.IsNullOrEmpty(version);
                    return _supportsWebView2.Value;
                }
                catch (WebView2RuntimeNotFoundException ex)
                {
                    Logging.LogInformation(ex.ToString());
                    _supportsWebView2 = false;
                    return false;
                }
                catch (Exception ex)
                {
                    Logging.LogWarning(ex.ToString());
                    _supportsWebView2 = false;
                    return false;
                }
            }
        }

        public void Clear()
        {
            this.NavigateToString(WebViewControl.HtmlBlank);
        }

        public void NavigateToString(string html)
        {
            // Null, empty or whitespace input becomes the blank document, so passing nothing shows
            // an empty page.
            html = string.IsNullOrWhiteSpace(html) ? WebViewControl.HtmlBlank : html;

            if (this._initializing)
            {
                this._initializeHtml = html;
                return;
            }

            // On the first call the HTML is remembered and the browser is built; the ready handler
            // shows it later.
            if (!this._initialized)
            {
                this._initializeHtml = html;
                this.SetupControl();
                return;
            }

            // Once the control is initialized, navigation is posted to the dispatcher, so it may
            // run after this method returns.
            DispatcherUtility.BeginInvoke(() =>
            {
                this._navigateAction?.Invoke(html);
            });
        }

        private void SetupWebView2Control()
        {
            DispatcherUtility.Invoke(new Func<Task>(async () =>
            {
                try
                {
                    this._webView2 = new WebView2();
                    this._webView2.CoreWebView2InitializationCompleted += this.WebView2_InitializationCompleted;
                    this._navigateAction = new Action<string>(this.NavigateToStringWebView2Control);
                    this.MainGrid.Children.Clear();
                    this.MainGrid.Children.Add(this._webView2);

                    // The environment uses a user data folder created for this instance under the
                    // temp location, so each instance gets its own browser profile.
                    var env = await CoreWebView2Environment.CreateAsync(null, WebView2UserDataFolder);
                    await this._webView2.EnsureCoreWebView2Async(env);
                }
                catch (Exception ex)
                {
                    Logging.LogError(ex);
                    // The fallback happens only while support is true or unknown. Once support has
                    // been set to false, a further failure is only logged.
                    if (this._supportsWebView2 != false)
                    {
                        if (this._webView2 != null)
                            this._webView2.CoreWebView2InitializationCompleted -= this.WebView2_InitializationCompleted;
                        _supportsWebView2 = false;
                        this._initializing = false;
                        // With _initialized still false and _initializing cleared, this call goes
                        // through SetupControl again, which now builds the WebBrowser and shows
                        // the stored HTML.
                        this.NavigateToString(this._initializeHtml);
                    }
                }
            }));
        }

        private string WebView2UserDataFolder
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(_webView2UserDataFolder))
                {
                    return _webView2UserDataFolder;
                }

                var tempFolder = WindowUtility.TempLocation();

                // GetRandomFileName returns a name such as "abcdefgh.ijk", and removing the dot
                // gives an eleven-character folder name. New names are drawn until one does not
                // exist yet.
                var userDataFolder = $"{tempFolder}{Path.DirectorySeparatorChar}{Path.GetRandomFileName().Replace(".","")}";

                while (Directory.Exists(userDataFolder))
                {
                    userDataFolder = $"{tempFolder}{Path.DirectorySeparatorChar}{Path.GetRandomFileName().Replace(".", "")}";
                }

                Directory.CreateDirectory(userDataFolder);
                _webView2UserDataFolder = userDataFolder;

                return _webView2UserDataFolder;
            }
        }

        private void NavigateToStringWebView2Control(string html)
        {
            Logging.LogInformation("NavigateToStringWebView2Control Html:" + html);
            try
            {
                
                // With no core yet, the HTML is stored during setup so that
                // WebView2_InitializationCompleted can show it. Outside setup the call is dropped
                // with a warning.
                if (_webView2?.CoreWebView2 == null)
                {
                    if (this.SupportsWebView2 && this._initializing)
                    {
                        Logging.LogInformation("Waiting for WebView2 Control to load.");
                        this._initializeHtml = html;
                        return;
                    }

                    Logging.LogWarning("WebView2 is null.");
                    return;
                }

                this._webView2.CoreWebView2.NavigateToString(html);
            }
            catch (InvalidOperationException ex)
            {
                Logging.LogWarning(ex.ToString());
                // The control is torn down and rebuilt with the HTML stored, so the new WebView2's
                // completion handler shows it.
                this._initializing = true;
                this._initialized = false;
                this._initializeHtml = html;
                this._webView2?.Dispose();
                this.SetupWebView2Control();
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }

        private void WebView2_InitializationCompleted(object sender, CoreWebView2InitializationCompletedEventArgs e)
        {
            try
            {
                // Unsubscribing first makes the handler run at most once per WebView2 instance.
                _webView2.CoreWebView2InitializationCompleted -= WebView2_InitializationCompleted;
                var html = string.IsNullOrWhiteSpace(this._initializeHtml) ? WebViewControl.HtmlBlank : this._initializeHtml;
                // The stored HTML is moved into a local and the field is reset. A fallback below
                // therefore still shows the caller's page, and no stale HTML remains.
                this._initializeHtml = WebViewControl.HtmlBlank;

                CoreWebView2 coreWebView2 = _webView2.CoreWebView2;

                // A missing core after initialization is treated like a setup failure. Support is
                // switched off, and the HTML goes through NavigateToString to build the
                // WebBrowser.
                if (coreWebView2 == null)
                {
                    Logging.LogError("CoreWebView2 returned null. Initialization failed.");
                    _supportsWebView2 = false;
                    this._initializing = false;
                    this.NavigateToString(html);
                    return;
                }

                var settings = coreWebView2.Settings;

                coreWebView2.AddWebResourceRequestedFilter("*", CoreWebView2WebResourceContext.All);

                // Allow injecting a host object into the browser for script callbacks.
                // For now disable this feature. Always allow script to execute.
                settings.AreHostObjectsAllowed = false;
                settings.IsWebMessageEnabled = false;
                settings.IsScriptEnabled = true;
                settings.AreDefaultScriptDialogsEnabled = false;
                settings.AreDevToolsEnabled = false;

                // The flags are set before navigating, so NavigateToString takes the dispatched
                // path instead of storing the HTML again.
                this._initialized = true;
                this._initializing = false;
                this.NavigateToString(html);
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }

        private void DisposeWebView2()
        {
            if (this._webView2 == null)
                return;
            this._webView2.Dispose();
        }

        private void SetupBrowserControl()
        {
            // The WebBrowser shows nothing until WebBrowser_Loaded runs; until then _initializing
            // stays true and HTML is only stored.
            DispatcherUtility.BeginInvoke(() =>
            {
                this._webBrowser = new WebBrowser();
                this._webBrowser.Navigated += new System.Windows.Navigation.NavigatedEventHandler(WebViewControl.WebBrowser_Navigated);
                this._webBrowser.Loaded += this.WebBrowser_Loaded;
                this._navigateAction = new Action<string>(this.NavigateToStringBrowserControl);
                this.MainGrid.Children.Clear();
                this.MainGrid.Children.Add(this._webBrowser);
            });
        }

        private void WebBrowser_Loaded(object sender, RoutedEventArgs e)
        {
            this._webBrowser.Loaded -= this.WebBrowser_Loaded;
            var html = string.IsNullOrWhiteSpace(this._initializeHtml) ? WebViewControl.HtmlBlank : this._initializeHtml;
            // The flags are updated before navigating, so NavigateToStringBrowserControl shows the
            // HTML instead of storing it again. Loaded is unsubscribed above, so a later reload
            // does not repeat this.
            this._initialized = true;
            this._initializing = false;
            this._initializeHtml = WebViewControl.HtmlBlank;
            this.NavigateToStringBrowserControl(html);
        }

        private void NavigateToStringBrowserControl(string html)
        {
            Logging.LogInformation("NavigateToStringBrowserControl html:" + html);
            if (this._initializing)
            {
                Logging.LogInformation("Waiting for Browser Control to load.");
                this._initializeHtml = html;
            }
            else
            {
                if (this._webBrowser == null)
                {
                    Logging.LogWarning("WebBrowser is null.");
                }
                else
                {
                    this._webBrowser.NavigateToString(html);
                }
            }
        }

        private static void WebBrowser_Navigated(object sender, System.Windows.Navigation.NavigationEventArgs e)
        {
            WebViewControl.HideScriptErrors(sender as WebBrowser);
        }

        private static void HideScriptErrors(WebBrowser webBrowserControl)
        {
            try
            {
                if (webBrowserControl == null)
                    return;
                // Reads the WPF WebBrowser's private ActiveX browser field by reflection and sets
                // its Silent property to true, which suppresses that browser's dialog boxes such
                // as script error prompts. If the field is absent nothing happens, and any failure
                // is only logged.
                FieldInfo field = typeof(System.Windows.Controls.WebBrowser).GetField("_axIWebBrowser2", BindingFlags.Instance | BindingFlags.NonPublic);
                if (field == null)
                    return;
                object axWebBrowser = field.GetValue(webBrowserControl);
                axWebBrowser?.GetType().InvokeMember("Silent", BindingFlags.SetProperty, null, axWebBrowser, new object[] { true });
            }
            catch (Exception ex)
            {
                Logging.LogWarning(ex.ToString());
            }
        }

        private void DisposeWebBrowser()
        {
            if (this._webBrowser == null)
                return;
            // The static Navigated handler is removed before the control is disposed.
            this._webBrowser.Navigated -= new System.Windows.Navigation.NavigatedEventHandler(WebViewControl.WebBrowser_Navigated);
            this._webBrowser.Dispose();
        }

        private void Dispose(bool disposing)
        {
            try
            {
                if (this._disposed)
                    return;
                // The instance is marked disposed first, so repeated calls, including the one from
                // the finalizer, do nothing.
                this._disposed = true;
                // When run from the finalizer, only the flag is set. Other managed objects may
                // already be finalized then, so the browsers and the folder are left alone.
                if (!disposing)
                    return;
                this.MainGrid?.Children.Clear();
                this.DisposeWebBrowser();
                this.DisposeWebView2();

                if (!string.IsNullOrWhiteSpace(this._webView2UserDataFolder))
                {
                    // The recursive delete removes the whole WebView2 profile folder; an error
                    // here is logged like any other cleanup failure.
                    Directory.Delete(this._webView2UserDataFolder, true);
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }

        public void Dispose()
        {
            this.Dispose(true);
            // Finalization is suppressed because all cleanup has already run.
            GC.SuppressFinalize(this);
        }

        ~WebViewControl() => this.Dispose(false);
    }
}
