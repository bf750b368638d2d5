using System.Windows.Input;

namespace RallaVik.DMF.WPFExtensions.Commands
{
    /// <summary>
    /// Buttons of the information bar.
    /// </summary>
    public static class InfoBarCommands
    {
        public static readonly RoutedCommand ClearLocationRestriction = new RoutedCommand("ClearLocationRestriction", typeof(InfoBarCommands));
        public static readonly RoutedCommand ContactUs = new RoutedCommand("ContactUs", typeof(InfoBarCommands));
        public static readonly RoutedCommand LVTMoreInformation = new RoutedCommand("LVTMoreInformation", typeof(InfoBarCommands));
        public static readonly RoutedCommand Outlook2017SecurityUpdate = new RoutedCommand("Outlook2017SecurityUpdate", typeof(InfoBarCommands));
        public static readonly RoutedCommand RefreshLicenses = new RoutedCommand("RefreshLicenses", typeof(InfoBarCommands));
        public static readonly RoutedCommand RemoveFavorite = new RoutedCommand("RemoveFavorite", typeof(InfoBarCommands));
        public static readonly RoutedCommand Retry = new RoutedCommand("Retry", typeof(InfoBarCommands));
        public static readonly RoutedCommand SignInAnotherAccount = new RoutedCommand("SignInAnotherAccount", typeof(InfoBarCommands));
    }
}
