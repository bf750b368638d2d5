/*
 * Drives the wizard window. A command receives the navigation frame; from it the view model takes
 * the host window and navigation service and shows the welcome page. The window's Closed event is
 * relayed as this view model's Closed event. The latest instance is published through Current for
 * code that needs the owner window.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Navigation;
using RallaVik.DMF.FirstRun.UI.Pages;
using Path = System.IO.Path;

namespace RallaVik.DMF.FirstRun.UI
{
    public class ExperienceViewModel : ModelBase
    {
        /// <summary>
        /// Set by each constructor call, so it refers to the most recently created instance;
        /// ServiceOperations reads it to own sign-in prompts.
        /// </summary>
        public static ExperienceViewModel Current { get; private set; }

        private RelayCommand _initNavigationFrameCommand;


        public ExperienceViewModel()
        {
            Current = this;
        }

        public event EventHandler Closed;

        public Window ParentWindow { get; private set; }

        public NavigationService NavigationService { get; private set; }

        /// <summary>
        /// Created lazily and cached. The parameter's window becomes ParentWindow and gets a Closed
        /// handler; when the parameter is a Frame, its NavigationService opens WelcomePage.
        /// </summary>
        public ICommand InitNavigationFrameCommand
        {
            get
            {
                if (_initNavigationFrameCommand == null)
                {
                    _initNavigationFrameCommand = new RelayCommand(x =>
                    {
                        ParentWindow = Window.GetWindow(x as DependencyObject);
                        ParentWindow.Closed += ParentWindow_Closed;
                        var frame = x as Frame;
                        NavigationService = frame?.NavigationService;
                        NavigationService?.Navigate(new WelcomePage(this));
                    });
                }

                return _initNavigationFrameCommand;
            }
        }

        private void ParentWindow_Closed(object sender, EventArgs e)
        {
            Closed?.Invoke(this, EventArgs.Empty);
        }

        private ExperienceModel _model = new ExperienceModel();

        public ExperienceModel Model
        {
            get { return _model; }
            set
            {
                _model = value;
                OnPropertyChanged(nameof(Model));
            }
        }

        public void Close()
        {
            ParentWindow?.Close();
        }

        /// <summary>
        /// True when the named executable is absent from the application base directory.
        /// </summary>
        public bool IsDMS()
        {
            return !File.Exists(Path.Combine(AppDomain.CurrentDomain.SetupInformation.ApplicationBase, "LorneLorExplorer.exe"));
        }
    }
}
