using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Windows;
using System.Windows.Controls;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// The expanded state of the groups of a list, by group header.
    /// </summary>
    [CollectionDataContract]
    public class ExpanderStack : Dictionary<string, bool>
    {
    }

    /// <summary>
    /// Keeps the expanded state of group expanders across refreshes of a grouped list: set
    /// GroupByHeader on the Expander of the group style; the states are kept in an ExpanderStack
    /// attached to the ItemsControl that holds the groups.
    /// </summary>
    public static class PersistGroupExpandedStateBehavior
    {
        public static readonly DependencyProperty GroupByHeaderProperty = DependencyProperty.RegisterAttached(
            "GroupByHeader", typeof(object), typeof(PersistGroupExpandedStateBehavior),
            new PropertyMetadata(null, OnGroupByHeaderChanged));

        public static readonly DependencyProperty ExpandedStateStoreProperty = DependencyProperty.RegisterAttached(
            "ExpandedStateStore", typeof(ExpanderStack), typeof(PersistGroupExpandedStateBehavior),
            new PropertyMetadata(null));

        public static object GetGroupByHeader(DependencyObject obj) => obj.GetValue(GroupByHeaderProperty);

        public static void SetGroupByHeader(DependencyObject obj, object value) => obj.SetValue(GroupByHeaderProperty, value);

        public static ExpanderStack GetExpandedStateStore(DependencyObject obj) => (ExpanderStack)obj.GetValue(ExpandedStateStoreProperty);

        public static void SetExpandedStateStore(DependencyObject obj, ExpanderStack value) => obj.SetValue(ExpandedStateStoreProperty, value);

        /// <summary>Forgets every kept state of the list's groups.</summary>
        public static void ClearExpandedStateStore(ItemsControl itemsControl)
        {
            if (itemsControl != null) GetExpandedStateStore(itemsControl)?.Clear();
        }

        private static void OnGroupByHeaderChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is Expander expander)) return;

            expander.Expanded -= OnExpanderToggled;
            expander.Collapsed -= OnExpanderToggled;
            var store = GetStore(expander);
            if (store != null && e.NewValue != null && store.TryGetValue(e.NewValue.ToString(), out var expanded))
            {
                expander.IsExpanded = expanded;
            }

            expander.Expanded += OnExpanderToggled;
            expander.Collapsed += OnExpanderToggled;
        }

        private static void OnExpanderToggled(object sender, RoutedEventArgs e)
        {
            var expander = (Expander)sender;
            var header = GetGroupByHeader(expander);
            var store = GetStore(expander);
            if (header != null && store != null) store[header.ToString()] = expander.IsExpanded;
        }

        private static ExpanderStack GetStore(DependencyObject element)
        {
            if (!Utilities.VisualHelper.TryGetParent(element, out ListView listView)) return null;
            var store = GetExpandedStateStore(listView);
            if (store == null) SetExpandedStateStore(listView, store = new ExpanderStack());
            return store;
        }
    }
}
