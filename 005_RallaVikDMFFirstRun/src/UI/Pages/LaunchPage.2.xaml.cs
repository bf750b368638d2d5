/*
 * Plays an intro video on the last first-run page, can provision sample content while showing
 * progress, and then hands the user over to Outlook. The page only builds its view model.
 * InitPageCommand receives the page itself, keeps it in _page and loads the video HTML into its
 * WebView. ViewFullScreen, the Closed handler and the provisioning error path all use that stored
 * page, so InitPageCommand has to run before they do.
 */
namespace RallaVik.DMF.FirstRun.UI.Pages
{
    using System;
    using System.Diagnostics;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using Microsoft.SharePoint.Client;
    using PnP.Framework.Provisioning.ObjectHandlers;
    using RallaVik.DMF.Interop.Utilities;

    /// <summary>
    /// Interaction logic for LaunchPage.xaml
    /// </summary>
    public partial class LaunchPage : Page
    {
        public LaunchPage(ExperienceViewModel experience)
        {
            InitializeComponent();
            DataContext = new LaunchPageViewModel(experience);
        }
    }

    public class LaunchPageViewModel : PageModel
    {
        public LaunchPageViewModel(ExperienceViewModel experience) : base(experience)
        {
            // Ties disposal of this page's browser to the experience's Closed event, subscribed
            // once per view model.
            experience.Closed += Experience_Closed;
        }

        private void Experience_Closed(object sender, EventArgs e)
        {
            // _page stays null until InitPageCommand has run, so the null-conditional calls let a
            // close before initialisation pass without error.
            _page?.WebView?.Dispose();
        }

        private RelayCommand _initPageCommand;
        public ICommand InitPageCommand
        {
            get
            {
                if (_initPageCommand == null)
                {
                    // The video starts loading before provisioning is awaited, so it plays while
                    // sample content is created. The parameter must be the LaunchPage: any other
                    // value leaves _page null and the next line throws.
                    _initPageCommand = new RelayCommand(async (x) =>
                    {
                        _page = (x as LaunchPage);
                        _page.WebView.Clear();
                        _page.WebView.NavigateToString(LaunchVideoHtml);

                        Telemetry.Track(Experience, () =>
                           {
                               FirstRun.Experience.Telemetry.TrackPageView("LaunchPage");
                           });

                        // Provisioning runs only when the user chose it on SampleContentPage and
                        // the model also allows it; otherwise the page just shows the video.
                        if (Experience.Model.ProvisionSampleContent && Experience.Model.CanProvisionSampleContent)
                        {
                            IsBusy = true;
                            try
                            {
                                // Updates are queued through Context.Post instead of being set
                                // directly by the callback. The cast to double avoids integer
                                // division: step 3 of 12 gives 0.25 * 100 = 25, where int
                                // arithmetic would give 0. A total of 0 yields Infinity or NaN,
                                // not an exception.
                                ProvisioningProgressDelegate progressDelegate = (string message, int step, int total) =>
                                {
                                    Context.Post(new SendOrPostCallback((d) =>
                                    {
                                        ProgressPercent = ((double)step / total) * 100;
                                        ProgressText = message;
                                    }), null);
                                };

                                var operations = new ServiceOperations(Experience.Model.DiscoveryInfo);
                                await operations.ProvisionSampleContentAsync(Experience.Model.DiscoveryInfo.PersonalUri, progressDelegate);
                            }
                            catch (Exception exception)
                            {
                                // The browser is disposed before leaving for the error page, so it
                                // does not outlive this page.
                                _page?.WebView?.Dispose();
                                NavigateToErrorPage(exception);
                            }
                            finally
                            {
                                // Clears the busy state whether provisioning succeeded or threw.
                                IsBusy = false;
                            }
                        }
                    });
                }
                return _initPageCommand;
            }
        }

        private RelayCommand _viewFullScreenCommand;
        public ICommand ViewFullScreenCommand
        {
            get
            {
                return _viewFullScreenCommand ?? (_viewFullScreenCommand = new RelayCommand((x) =>
                    {
                        ViewFullScreen(x as DependencyObject);
                    }));
            }
        }

        /// <summary>
        /// Moves the existing browser into a modal VideoWindow and back again rather than creating
        /// a second one. A WPF element can have only one visual parent, so it is removed from
        /// VideoGrid before the window takes it.
        /// </summary>
        public void ViewFullScreen(DependencyObject parentUIDependencyObject)
        {
            Telemetry.Track(Experience, () =>
            {
                FirstRun.Experience.Telemetry.TrackEvent("ViewFullScreen");
            });

            // Remove the browser from the parent window
            var videoBrowser = _page.WebView;
            _page.VideoGrid.Children.Remove(videoBrowser);

            // Set the new owner
            var parentWindow = Window.GetWindow(parentUIDependencyObject);

            // Open the detached window
            var window = new VideoWindow(videoBrowser);
            window.Owner = parentWindow;
            // ShowDialog blocks until the window closes, so the reattach below runs only after
            // full-screen viewing ends.
            window.ShowDialog();

            // reattach the browser to its parent
            videoBrowser = window.DetachVideoBrowser();
            _page.VideoGrid.Children.Add(videoBrowser);
        }

        private RelayCommand _launchCommand;
        public ICommand LaunchCommand
        {
            get
            {
                if (_launchCommand == null)
                {
                    _launchCommand = new RelayCommand((x) =>
                    {
                        Telemetry.Track(Experience, () =>
                        {
                            FirstRun.Experience.Telemetry.TrackEvent("LaunchCommand");
                        });

                        // The experience is closed first. Outlook is launched on a background
                        // task, so closing does not wait for it.
                        Experience.Close();
                        LaunchOutlookAsync();
                    });
                }
                return _launchCommand;
            }
        }

        private void LaunchOutlookAsync()
        {
            // Runs on a thread-pool task and swallows every exception, so a failed lookup or start
            // never reaches the caller.
            Task.Run(() =>
            {
                try
                {
                    Process[] outlooks = Process.GetProcessesByName("OUTLOOK");
                    if (outlooks.Any())
                    {
                        // When several Outlook processes exist, only the first one's main window
                        // is brought forward.
                        var hwnd = outlooks.First().MainWindowHandle;

                        // bring Outlook window to front
                        // Maximises the window before asking for the foreground, so the existing
                        // Outlook window is restored as well as focused.
                        NativeMethods.ShowWindowAsync(hwnd, WindowUtility.SW_SHOWMAXIMIZED);
                        NativeMethods.SetForegroundWindow(hwnd);
                    }
                    else
                    {
                        Process.Start("OUTLOOK.EXE"); // Outlook is opened having focus.
                    }
                }
                catch
                {
                    // ignored
                }
            });
        }

        /// <summary>
        /// Builds a full HTML document for NavigateToString. The embed-container has zero height
        /// and a bottom padding of 56.25% (9/16 of its width), so the iframe keeps a 16:9 shape:
        /// 800 px wide gives 450 px tall.
        /// </summary>
        public string LaunchVideoHtml
        {
            get
            {
                return "<html><head><meta http-equiv=\"X-UA-Compatible\" content=\"IE=Edge\"/></head>" +
                "<body style='margin: 0; padding: 0; overflow: hidden;'><style>.embed-container { position: relative; width: 100%; height: 0; padding-bottom: 56.25%; } .embed-container iframe, .embed-container object, .embed-container embed { position: absolute; display:block; top: 0; left: 0; width: 100%; height: 100%; }</style><div class='embed-container'><iframe src='" +
                LaunchVideoUrl() + "' frameBorder='0' scrolling='no' allow='autoplay; encrypted-media' allowfullscreen></iframe></div></body></html>";
            }
        }

        public string LaunchVideoUrl()
        {
            string videoId = Experience.IsDMS()
                ? "NJ-JfI_n7xk"
                : "cRaRr9N4fH4";
            return $"https://www.youtube.com/embed/{videoId}?rel=0&amp;fs=0";
        }

        private bool _isBusy;
        /// <summary>
        /// IsBusy, ProgressText and ProgressPercent raise PropertyChanged on every set, even when
        /// the value is unchanged.
        /// </summary>
        public bool IsBusy
        {
            get
            {
                return _isBusy;
            }
            set
            {
                _isBusy = value;
                OnPropertyChanged("IsBusy");
            }
        }

        private string _progressText;
        public string ProgressText
        {
            get
            {
                return _progressText;
            }
            set
            {
                _progressText = value;
                OnPropertyChanged("ProgressText");
            }
        }

        private double _progressPercent;
        public double ProgressPercent
        {
            get
            {
                return _progressPercent;
            }
            set
            {
                _progressPercent = value;
                OnPropertyChanged("ProgressPercent");
            }
        }

        /// <summary>
        /// Set by InitPageCommand from its command parameter.
        /// </summary>
        private LaunchPage _page;
    }
}
