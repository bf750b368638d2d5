using System.Windows;
using System.Xml.Linq;

namespace RallaVik.DMF.WPFExtensions.Events
{
    /// <summary>
    ///     Passes Search Results to a parent control <see cref="UI.Views.SearchView"/>
    /// </summary>
    public class SearchResultEventArgs : RoutedEventArgs
    {
        /// <summary>
        /// Carries search results as an XML document. It is set once at construction and read by
        /// the handlers.
        /// </summary>
        public SearchResultEventArgs(RoutedEvent e, object source, XDocument results) : base(e, source)
        {
            Results = results;
        }

        public XDocument Results { get; }
    }
}
