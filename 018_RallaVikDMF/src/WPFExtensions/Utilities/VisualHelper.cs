using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Media3D;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// Searches of the visual tree (the logical tree where an element has no visual parent, as in
    /// pop-ups and context menus).
    /// </summary>
    public static class VisualHelper
    {
        public static bool TryGetParent<T>(this DependencyObject element, out T parent) where T : DependencyObject
        {
            var found = TryGetParentWhere(element, d => d is T, out var ancestor);
            parent = ancestor as T;
            return found;
        }

        /// <summary>The nearest ancestor (not the element itself) that meets the predicate.</summary>
        /// <summary>The nearest ancestor of type T in the visual tree, or null.</summary>
        public static T FindParent<T>(this DependencyObject element) where T : DependencyObject =>
            element.TryGetParent(out T parent) ? parent : null;

        /// <summary>The first descendant of type T in the visual tree, or null.</summary>
        public static T FindChild<T>(this DependencyObject element) where T : DependencyObject =>
            TryGetChild(element, out T child) ? child : null;

        public static bool TryGetParentWhere(DependencyObject element, Func<DependencyObject, bool> predicate, out DependencyObject parent)
        {
            for (var current = GetParent(element); current != null; current = GetParent(current))
            {
                if (predicate(current))
                {
                    parent = current;
                    return true;
                }
            }

            parent = null;
            return false;
        }

        /// <summary>The first descendant of type T, breadth first.</summary>
        public static bool TryGetChild<T>(DependencyObject parentElement, out T child) where T : DependencyObject =>
            TryGetChildWhere(parentElement, _ => true, out child);

        /// <summary>The first descendant of type T that meets the predicate, breadth first.</summary>
        public static bool TryGetChildWhere<T>(DependencyObject parentElement, Func<T, bool> predicate, out T result) where T : DependencyObject
        {
            var queue = new Queue<DependencyObject>();
            if (parentElement != null) queue.Enqueue(parentElement);
            while (queue.Count > 0)
            {
                var current = queue.Dequeue();
                if (current is FrameworkElement fe) fe.ApplyTemplate();
                var count = current is Visual || current is Visual3D ? VisualTreeHelper.GetChildrenCount(current) : 0;
                for (var i = 0; i < count; i++)
                {
                    var child = VisualTreeHelper.GetChild(current, i);
                    if (child is T match && predicate(match))
                    {
                        result = match;
                        return true;
                    }

                    queue.Enqueue(child);
                }
            }

            result = null;
            return false;
        }

        /// <summary>The element itself when it is a T, else its first descendant of type T.</summary>
        public static bool TryGetSelfOrChild<T>(object element, out T result) where T : DependencyObject
        {
            result = element as T;
            return result != null || TryGetChild(element as DependencyObject, out result);
        }

        /// <summary>The DataContext of the element, when it is a T.</summary>
        public static bool TryGetItemContext<T>(object element, out T context)
        {
            var dataContext = (element as FrameworkElement)?.DataContext ?? (element as FrameworkContentElement)?.DataContext;
            if (dataContext is T value)
            {
                context = value;
                return true;
            }

            context = default;
            return false;
        }

        /// <summary>The top of the element's visual tree.</summary>
        public static Visual GetRootElement(Visual element)
        {
            DependencyObject current = element;
            while (VisualTreeHelper.GetParent(current) is DependencyObject parent) current = parent;
            return current as Visual ?? element;
        }

        /// <summary>Whether a point in screen coordinates falls inside the element.</summary>
        public static bool IsPointWithinBounds(Point screenPoint, FrameworkElement element)
        {
            if (element == null || PresentationSource.FromVisual(element) == null) return false;
            var local = element.PointFromScreen(screenPoint);
            return local.X >= 0 && local.Y >= 0 && local.X <= element.ActualWidth && local.Y <= element.ActualHeight;
        }

        /// <summary>
        /// Inserts the item before the first entry it does not sort after, so an ordered list stays
        /// in order; sortsAfter(a, b) is true when a belongs after b.
        /// </summary>
        public static void InsertByOrder<T>(IList<T> list, T item, Func<T, T, bool> sortsAfter)
        {
            var index = 0;
            while (index < list.Count && sortsAfter(item, list[index])) index++;
            list.Insert(index, item);
        }

        private static DependencyObject GetParent(DependencyObject element)
        {
            if (element == null) return null;
            var parent = element is Visual || element is Visual3D ? VisualTreeHelper.GetParent(element) : null;
            return parent ?? LogicalTreeHelper.GetParent(element);
        }
    }
}
