/*
 * Lets the user choose whether sample content is provisioned, stores the choice in
 * Experience.Model.ProvisionSampleContent and moves on to LaunchPage either way. The choice is
 * only recorded here. LaunchPage reads the flag when it initialises and provisions only if the
 * model also allows it.
 */
namespace RallaVik.DMF.FirstRun.UI.Pages
{
    using Microsoft.SharePoint.Client;
    using PnP.Framework.Provisioning.ObjectHandlers;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Threading;

    /// <summary>
    /// Interaction logic for SampleContentPage.xaml
    /// </summary>
    public partial class SampleContentPage : Page
    {
        public SampleContentPage(ExperienceViewModel experience)
        {
            InitializeComponent();
            DataContext = new SampleContentPageViewModel(experience);
        }
    }

    /// <summary>
    /// Commands are created on first read and cached, so bindings always get the same instance.
    /// </summary>
    public class SampleContentPageViewModel : PageModel
    {
        public SampleContentPageViewModel(ExperienceViewModel experience) : base(experience)
        {
        }

        private RelayCommand _initPageCommand;
        public ICommand InitPageCommand
        {
            get
            {
                if (_initPageCommand == null)
                {
                    // Only records a page view; the page does no other work on load.
                    _initPageCommand = new RelayCommand((x) =>
                    {
                        Telemetry.Track(Experience, () =>
                       {
                           FirstRun.Experience.Telemetry.TrackPageView("SampleContentPage");
                       });
                    });
                }
                return _initPageCommand;
            }
        }

        private RelayCommand _skipCommand;
        public ICommand SkipCommand
        {
            get
            {
                if (_skipCommand == null)
                {
                    _skipCommand = new RelayCommand((x) =>
                    {
                        Telemetry.Track(Experience, () =>
                       {
                           FirstRun.Experience.Telemetry.TrackEvent("SkipCommand");
                       });

                        // The flag must be set before navigating, because the new LaunchPage reads
                        // it in its own InitPageCommand.
                        Experience.Model.ProvisionSampleContent = false;
                        Experience.NavigationService.Navigate(new LaunchPage(Experience));
                    });
                }
                return _skipCommand;
            }
        }

        private RelayCommand _provisionCommand;
        public ICommand ProvisionCommand
        {
            get
            {
                if (_provisionCommand == null)
                {
                    // Follows the same path as SkipCommand except for the flag value and the
                    // tracked event name. Each command builds a new LaunchPage, so every choice
                    // starts with a fresh view model.
                    _provisionCommand = new RelayCommand((x) =>
                    {
                        Telemetry.Track(Experience, () =>
                       {
                           FirstRun.Experience.Telemetry.TrackEvent("ProvisionCommand");
                       });

                        Experience.Model.ProvisionSampleContent = true;
                        Experience.NavigationService.Navigate(new LaunchPage(Experience));
                    });
                }
                return _provisionCommand;
            }
        }
    }
}
