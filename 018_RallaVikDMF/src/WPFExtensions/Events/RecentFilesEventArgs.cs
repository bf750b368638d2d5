/*
 * Routed event arguments that carry a collection of items, set once at construction, up the
 * element tree.
 */
using System.Windows;
using RallaVik.DMF.Types;

namespace RallaVik.DMF.WPFExtensions.Events
{
    public class RecentFilesEventArgs : RoutedEventArgs
    {
        public RecentFilesEventArgs(RoutedEvent e, object source, IDMFItemsCollection items) : base(e, source)
        {
            Items = items;
        }

        public IDMFItemsCollection Items { get; }
    }
}
