using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Forms;
using MessageBox = System.Windows.Forms.MessageBox;
using System.Windows.Input;
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.NewSite.Configurations;
using RallaVik.DMF.CommandExtensions.NewSite.CreateSite;
using RallaVik.DMF.CommandExtensions.NewSite.Utilities;
using RallaVik.DMF.Interop;

namespace RallaVik.DMF.CommandExtensions.NewSite.ViewModel
{
    /// <summary>
    /// The new-site dialog: validates the entries like the new-library dialog, then creates the site on a worker
    /// thread and closes only on success.
    /// </summary>
    public class NewSiteViewModel : ViewModelBase
    {
        private string _siteName;
        private string _siteNumber;
        private string _siteUser;
        private bool _siteNumberVisible;
        private bool _inProgress;
        private ICommand _okCommand;
        private ICommand _cancelCommand;

        public SiteConfiguration Config { get; set; }

        public ExtendedProperty UserExtendedProperty { get; set; }

        public string SiteCollectionUrl { get; set; }

        public string WebAppUrl { get; set; }

        public string SiteNameLabel { get; set; }

        public string SiteNumberLabel { get; set; }

        public string NumberingListWebUrl { get; set; }

        public string NumberingListTitle { get; set; }

        public string SiteUserLabel => UserExtendedProperty?.Label;

        public bool SiteUserVisible => UserExtendedProperty != null;

        public string SiteName
        {
            get => _siteName;
            set { _siteName = value; OnPropertyChanged(nameof(SiteName)); }
        }

        public string SiteNumber
        {
            get => _siteNumber;
            set { _siteNumber = value; OnPropertyChanged(nameof(SiteNumber)); }
        }

        public string SiteUser
        {
            get => _siteUser;
            set { _siteUser = value; OnPropertyChanged(nameof(SiteUser)); }
        }

        public bool SiteNumberVisible
        {
            get => _siteNumberVisible;
            set { _siteNumberVisible = value; OnPropertyChanged(nameof(SiteNumberVisible)); }
        }

        public bool InProgress
        {
            get => _inProgress;
            set { _inProgress = value; OnPropertyChanged(nameof(InProgress)); }
        }

        public ICommand CancelCommand => _cancelCommand ?? (_cancelCommand = new RelayCommand(x => Window.GetWindow(x as DependencyObject)?.Close(), x => !InProgress));

        public ICommand OKCommand => _okCommand ?? (_okCommand = new RelayCommand(x => CreateSite(Window.GetWindow(x as DependencyObject)).GetAwaiter(), x => !InProgress && !string.IsNullOrWhiteSpace(SiteName)
            && (!(UserExtendedProperty?.Required ?? false) || !string.IsNullOrWhiteSpace(SiteUser))));

        public async Task CreateSite(Window window)
        {
            var progress = new Progress<(string, int)>();
            progress.ProgressChanged += Progress_ProgressChanged;
            try
            {
                SiteName = SiteName?.Trim();
                SiteNumber = SiteNumber?.Trim();
                if (!Config.ValidationDisabled && !IsValid(SiteName, SiteNumber, Config.ValidationModels ?? new System.Collections.Generic.List<ValidationModel>()))
                {
                    return;
                }

                if (CommandUtility.TestValidation)
                {
                    MessageBox.Show($"{System.Windows.Application.Current.Resources["_DMF_ValidationPassed"]}.\n{System.Windows.Application.Current.Resources["_DMF_SetTestValidationSettingToFalse"]}",
                        ViewTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }

                InProgress = true;
                var createSite = new CreateNewSite(SiteCollectionUrl, Config, NumberingListWebUrl, NumberingListTitle);
                var (successful, currentAction) = await Task.Run(() => createSite.Execute(SiteName, SiteNumber, SiteUser, progress));
                InProgress = false;
                if (successful)
                {
                    window.DialogResult = true;
                    window.Close();
                    return;
                }

                Progress = 0;
                Status = string.Empty;
                MessageBox.Show($"{System.Windows.Application.Current.Resources["_DMF_Failed"]}.\n{currentAction}", ViewTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
            catch (Exception ex)
            {
                Progress = 0;
                InProgress = false;
                Status = string.Empty;
                Logging.LogError(ex);
                MessageBox.Show(System.Windows.Application.Current.Resources["_DMF__GenericError"].ToString(), ViewTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
            finally
            {
                progress.ProgressChanged -= Progress_ProgressChanged;
            }
        }
    }
}
