using System.Collections.Generic;
using System.Windows;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.WPFExtensions.Events
{
    /// <summary>
    ///     Passes ClientOnly Search Results to a parent control <see cref="UI.Views.SearchView"/>
    /// </summary>
    public class ClientOnlySearchResultEventArgs : RoutedEventArgs
    {
        /// <summary>
        /// The refiners list is stored as given. The property has no setter, but the list's
        /// contents can still change.
        /// </summary>
        public ClientOnlySearchResultEventArgs(RoutedEvent e, object source, List<ClientOnlyRefiner> refiners) : base(e, source)
        {
            Refiners = refiners;
        }

        public List<ClientOnlyRefiner> Refiners { get; }
    }
}
