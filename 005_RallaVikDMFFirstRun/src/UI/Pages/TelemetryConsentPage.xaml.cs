/*
 * Asks the user to opt in to usage statistics, then goes on to DiscoveryPage whichever answer is
 * given. Only ContinueCommand changes the model: it sets SendTelemetry, reloads the user options
 * and only then records a page view.
 */
namespace RallaVik.DMF.FirstRun.UI.Pages
{
    using System.Windows.Controls;
    using System.Windows.Input;

    /// <summary>
    /// Interaction logic for TelemetryConsentPage.xaml
    /// </summary>
    public partial class TelemetryConsentPage : Page
    {
        public TelemetryConsentPage(ExperienceViewModel experience)
        {
            InitializeComponent();
            DataContext = new TelemetryConsentPageViewModel(experience);
        }
    }

    public class TelemetryConsentPageViewModel : PageModel
    {
        public TelemetryConsentPageViewModel(ExperienceViewModel experience) : base(experience)
        {
            // Both texts are set here through their setters, so each raises PropertyChanged before
            // the page has made this its DataContext.
            Title = "Help improve RallaVik DMF";
            ConsentText = "Automatically send usage statistics and crash reports to RallaVik. This helps us deliver a better experience for you and other DMF users.";
        }

        private string _title;
        public string Title
        {
            get
            {
                return _title;
            }
            set
            {
                _title = value;
                OnPropertyChanged("Title");
            }
        }

        private string _consentText;
        public string ConsentText
        {
            get
            {
                return _consentText;
            }
            set
            {
                _consentText = value;
                OnPropertyChanged("ConsentText");
            }
        }

        private RelayCommand _skipCommand;
        public ICommand SkipCommand
        {
            get
            {
                return _skipCommand ?? (_skipCommand = new RelayCommand((x) =>
                {
                    // Skipping leaves SendTelemetry as it was, so this page switches no telemetry
                    // on.
                    Experience.NavigationService.Navigate(new DiscoveryPage(Experience));
                }));
            }
        }

        private RelayCommand _continueCommand;
        public ICommand ContinueCommand
        {
            get
            {
                return _continueCommand ?? (_continueCommand = new RelayCommand((x) =>
                {
                    Experience.Model.SendTelemetry = true;
                    // The reload comes after SendTelemetry is set and before tracking, so both the
                    // reload and the page view follow the opt-in.
                    Interop.DMFUtility.ReloadUserOptions();

                    Telemetry.Track(Experience, () =>
                       {
                           // The page view is tracked only on this path, never when the user
                           // skips.
                           FirstRun.Experience.Telemetry.TrackPageView("TelemetryConsentPage");
                       });

                    Experience.NavigationService.Navigate(new DiscoveryPage(Experience));
                }));
            }
        }
    }
}
