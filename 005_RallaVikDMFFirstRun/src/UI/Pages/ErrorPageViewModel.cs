/*
 * Backs the error page: it holds the exception to show, records page views and button actions in
 * telemetry, and lets the user restart the flow or close the window. InitPageCommand stores the
 * page so that CloseCommand can find its window.
 */
using RallaVik.DMF.Extensibility.ServerDiscovery;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace RallaVik.DMF.FirstRun.UI.Pages
{
    public class ErrorPageViewModel : PageModel
    {
        private Exception _error;
        /// <summary>
        /// Set by InitPageCommand; it stays null until that command runs, or when the command's
        /// parameter is not a Page.
        /// </summary>
        private Page _page;
        private RelayCommand _initPageCommand;
        private RelayCommand _startAgainCommand;
        private RelayCommand _closeCommand;

        public ErrorPageViewModel(ExperienceViewModel experience)
          : base(experience)
        {
        }

        public ICommand InitPageCommand
        {
            get
            {
                return this._initPageCommand ?? (this._initPageCommand = new RelayCommand(x =>
                {
                    this._page = x as Page;
                    Telemetry.Track(this.Experience, () => RallaVik.DMF.FirstRun.Experience.Telemetry.TrackPageView("ErrorPage"));
                }));
            }
        }

        public ICommand StartAgainCommand
        {
            get
            {
                return this._startAgainCommand ?? (this._startAgainCommand = new RelayCommand(x =>
                {
                    // Both button commands tag their event with the tenant type name from
                    // DiscoveryInfo. Enum.GetName returns null for a value outside TenantType.
                    Dictionary<string, string> telemetryProperties = new()
                    {
                        { "TenantType", Enum.GetName(typeof(TenantType), this.Experience.Model.DiscoveryInfo.TenantType) }
                    };
                    Telemetry.Track(this.Experience, () => RallaVik.DMF.FirstRun.Experience.Telemetry.TrackEvent("StartAgainCommand", telemetryProperties));
                    WelcomePage welcomePage = new WelcomePage(this.Experience);
                    ((WelcomePageViewModel)welcomePage.DataContext).SkipWelcome = true;
                    this.Experience.NavigationService.Navigate(welcomePage);
                }));
            }
        }

        public ICommand CloseCommand
        {
            get
            {
                return this._closeCommand ?? (this._closeCommand = new RelayCommand(x =>
                {
                    Dictionary<string, string> telemetryProperties = new()
                    {
                        { "TenantType", Enum.GetName(typeof(TenantType), this.Experience.Model.DiscoveryInfo.TenantType) }
                    };
                    Telemetry.Track(this.Experience, () => RallaVik.DMF.FirstRun.Experience.Telemetry.TrackEvent("CloseCommand", telemetryProperties));
                    Window window = Window.GetWindow(this._page);
                    // A page that is not hosted in a window leaves nothing to close.
                    if (window == null)
                        return;
                    window.Close();
                }));
            }
        }

        public Exception Error
        {
            get
            {
                return this._error;
            }
            // Every assignment sends the exception to telemetry and raises a change notification,
            // so bindings refresh even when the same exception is set again.
            set
            {
                this._error = value;
                Telemetry.Track(this.Experience, () => RallaVik.DMF.FirstRun.Experience.Telemetry.TrackException(value));
                this.OnPropertyChanged(nameof(Error));
            }
        }
    }
}
