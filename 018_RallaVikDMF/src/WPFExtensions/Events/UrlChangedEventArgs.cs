/*
 * Routed event arguments for a change between two URLs; FromUrl and ToUrl are set after
 * construction.
 */
using System.Windows;

namespace RallaVik.DMF.WPFExtensions.Events
{
    public class UrlChangedEventArgs : RoutedEventArgs
    {
        public UrlChangedEventArgs(RoutedEvent routedEvent, object source) : base(routedEvent, source)
        {
        }

        public string FromUrl { get; set; }
        public string ToUrl { get; set; }
    }
}
