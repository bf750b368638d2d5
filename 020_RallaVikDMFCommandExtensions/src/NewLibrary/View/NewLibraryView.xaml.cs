/*
 * Dialog code-behind that fills its caption and buttons from application string resources and,
 * when asked, runs the view model's OK command as soon as the window loads. SetAutoExecute must be
 * called before the window loads for the Loaded hook to fire, and closing removes that hook.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.Interop;
using NewLibraryViewModel = RallaVik.DMF.CommandExtensions.NewLibrary.ViewModel.NewLibraryViewModel;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.View
{
    public partial class NewLibraryView
    {
        /// <summary>
        /// Records whether OnLoaded was subscribed, so closing only unhooks what SetAutoExecute
        /// added.
        /// </summary>
        private bool _loadedEventSet;

        public NewLibraryView()
            : base()
        {
            InitializeComponent();

            // The create-at resource is a format string whose placeholder receives the library
            // resource.
            CreateLibraryTextBlock.Text = string.Format(
                System.Windows.Application.Current.Resources["_DMF_CreateNewAt"].ToString(),
                System.Windows.Application.Current.Resources["_DMF_P26_Library"]);
            OKButton.Content = System.Windows.Application.Current.Resources["_DMF_P80_OKAccept"].ToString();
            CloseButton.Content = System.Windows.Application.Current.Resources["_DMF_P163_Close"].ToString();
        }

        public void SetAutoExecute()
        {
            Loaded += OnLoaded;
            _loadedEventSet = true;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // A DataContext of another type throws here and is only logged. A null one, or
                // AutoExecute set to false, leaves the dialog waiting for the user.
                var viewModel = (NewLibraryViewModel) DataContext;
                if (viewModel != null && viewModel.AutoExecute)
                {
                    viewModel.OKCommand.Execute(this);
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }
        protected override void OnClosing(CancelEventArgs e)
        {
            try
            {
                // Always unhook events (ie incase there are multiple references to this instance)
                if (_loadedEventSet)
                {
                    Loaded -= OnLoaded;
                }
            }
            catch (Exception)
            {
                // ignore errors
            }
            base.OnClosing(e);
        }
    }
}
