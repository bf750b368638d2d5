/*
 * Shows the first-run welcome screen. It either settles at once when SkipWelcome is set, or steps
 * through queued messages on a three-second timer before marking the welcome complete.
 * Observable.Interval calls back on a scheduler thread, so every property change from the timer is
 * posted through Context. GetStartedCommand then goes either to the telemetry consent page or
 * straight to discovery.
 */
namespace RallaVik.DMF.FirstRun.UI.Pages
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Reactive.Linq;
    using System.Threading;
    using System.Windows.Controls;
    using System.Windows.Input;

    /// <summary>
    /// Interaction logic for WelcomePage.xaml
    /// </summary>
    public partial class WelcomePage : Page
    {
        public WelcomePage(ExperienceViewModel experience)
        {
            InitializeComponent();
            DataContext = new WelcomePageViewModel(experience);
        }
    }

    public class WelcomePageViewModel : PageModel
    {
        /// <summary>
        /// Fields are set directly rather than through the setters, so no PropertyChanged is raised
        /// before the page assigns its DataContext. The view starts in the loading state.
        /// </summary>
        public WelcomePageViewModel(ExperienceViewModel experience) : base(experience)
        {
            _isLoading = true;
            _welcomeText = "Welcome to RallaVik DMS";
        }

        private RelayCommand _initPageCommand;
        public ICommand InitPageCommand
        {
            get
            {
                if (_initPageCommand == null)
                {
                    _initPageCommand = new RelayCommand((x) =>
                    {
                        Telemetry.Track(Experience, () =>
                           {
                               FirstRun.Experience.Telemetry.TrackPageView("WelcomePage");
                           });

                        // The skip path sets the final state at once on the calling thread, with
                        // no timer.
                        if (SkipWelcome)
                        {
                            IsLoading = false;
                            // Picks the same final text as the timer path does, using
                            // Experience.IsDMS(), and replaces the constructor's text.
                            WelcomeText = Experience.IsDMS() ? "Welcome to RallaVik DMS" : "Welcome to RallaVik DMS Pro";
                            WelcomeComplete = true;
                        }
                        else
                        {

                            // As built here the queue starts empty. The first tick, about 3 s
                            // after initialisation, both clears IsLoading and completes the
                            // welcome.
                            var messages = new Queue<string>();

                            IObservable<long> ticks = Observable.Interval(TimeSpan.FromSeconds(3));
                            // Declared as null before Subscribe so the callback can capture the
                            // variable and dispose its own subscription. Interval's first tick
                            // comes 3 s later, after the assignment has happened.
                            IDisposable subscriber = null;
                            subscriber = ticks.Subscribe(
                                (s) =>
                                {
                                    if (IsLoading)
                                    {
                                        Context.Post(new SendOrPostCallback((d) =>
                                        {
                                            IsLoading = false;
                                        }), null);
                                    }

                                    if (messages.Any())
                                    {
                                        Context.Post(new SendOrPostCallback((d) =>
                                        {
                                            WelcomeText = messages.Dequeue();
                                        }), null);
                                    }
                                    else
                                    {
                                        // Disposing stops further ticks. WelcomeComplete and then
                                        // the final text are posted, in that order.
                                        subscriber?.Dispose();
                                        Context.Post(new SendOrPostCallback((d) =>
                                       {
                                           WelcomeComplete = true;
                                       }), null);

                                        Context.Post(new SendOrPostCallback((d) =>
                                        {
                                            WelcomeText = Experience.IsDMS() ? "Welcome to RallaVik DMS" : "Welcome to RallaVik DMS Pro";
                                        }), null);
                                    }
                                });
                        }
                    });
                }
                return _initPageCommand;
            }
        }

        private RelayCommand _getStartedCommand;
        public ICommand GetStartedCommand
        {
            get
            {
                return _getStartedCommand ?? (_getStartedCommand = new RelayCommand((x) =>
                {
                    // Users who already send telemetry skip the consent page.
                    if (Experience.Model.SendTelemetry)
                    {
                        Experience.NavigationService.Navigate(new DiscoveryPage(Experience));
                    }
                    else
                    {
                        Experience.NavigationService.Navigate(new TelemetryConsentPage(Experience));
                    }
                }));
            }
        }

        private bool _isLoading;
        /// <summary>
        /// IsLoading, WelcomeText, WelcomeComplete and SkipWelcome raise PropertyChanged on every
        /// set, even when the value does not change.
        /// </summary>
        public bool IsLoading
        {
            get
            {
                return _isLoading;
            }
            set
            {
                _isLoading = value;
                OnPropertyChanged("IsLoading");
            }
        }

        private string _welcomeText;
        public string WelcomeText
        {
            get
            {
                return _welcomeText;
            }
            set
            {
                _welcomeText = value;
                OnPropertyChanged("WelcomeText");
            }
        }

        private bool _welcomeComplete;
        public bool WelcomeComplete
        {
            get
            {
                return _welcomeComplete;
            }
            set
            {
                _welcomeComplete = value;
                OnPropertyChanged("WelcomeComplete");
            }
        }

        private bool _skipWelcome;
        public bool SkipWelcome
        {
            get
            {
                return _skipWelcome;
            }
            set
            {
                _skipWelcome = value;
                OnPropertyChanged("SkipWelcome");
            }
        }
    }
}
