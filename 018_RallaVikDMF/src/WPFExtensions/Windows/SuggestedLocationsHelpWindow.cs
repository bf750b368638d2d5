using System.Windows;
using System.Windows.Controls;
using DMFUtilities;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>Explains where the suggested filing locations come from.</summary>
    public class SuggestedLocationsHelpWindow : ChildWindow
    {
        public SuggestedLocationsHelpWindow()
        {
            Title = DMFLanguageCentre._SuggestedLocations();
            Width = 400;
            SizeToContent = SizeToContent.Height;
            ResizeMode = ResizeMode.NoResize;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            var ok = new Button { Content = DMFLanguageCentre.P80_OKAccept(), MinWidth = 75, Margin = new Thickness(0, 8, 0, 0), HorizontalAlignment = HorizontalAlignment.Right, IsDefault = true, IsCancel = true };
            ok.Click += (s, e) => Close();
            Content = new StackPanel { Margin = new Thickness(10), Children = { new TextBlock { Text = DMFLanguageCentre._SuggestedLocationsHelp(), TextWrapping = TextWrapping.Wrap }, ok } };
        }
    }
}
