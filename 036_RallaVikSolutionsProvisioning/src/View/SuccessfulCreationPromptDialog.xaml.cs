using System.Windows;

namespace RallaVik.Solutions.Provisioning.View
{
    /// <summary>
    /// Says what was created and asks what next: go there, create another, or close (Result).
    /// </summary>
    public partial class SuccessfulCreationPromptDialog : ChildWindow
    {
        internal enum CreationType
        {
            SiteCollection,
            Team
        }

        internal enum Response
        {
            Close,
            NavigateToLocation,
            CreateAnother
        }

        internal Response Result { get; private set; } = Response.Close;

        internal SuccessfulCreationPromptDialog(CreationType creationType, string name)
        {
            InitializeComponent();
            string what = creationType == CreationType.Team ? "Team" : "Site collection";
            Title = $"{what} created";
            MessageTextBlock.Text = $"{what} '{name}' was created successfully.";
            NavigateButton.Content = creationType == CreationType.Team ? "Go to the Team's site" : "Go to the site";
            CreateAnotherButton.Content = "Create another";
        }

        private void OnNavigate(object sender, RoutedEventArgs e)
        {
            Result = Response.NavigateToLocation;
            DialogResult = true;
        }

        private void OnCreateAnother(object sender, RoutedEventArgs e)
        {
            Result = Response.CreateAnother;
            DialogResult = true;
        }
    }
}
