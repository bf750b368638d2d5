/*
 * Finds an element's nearest visual-tree ancestor of type T by recursing one parent at a time,
 * returning null once the root is passed without a match.
 */
using System.Windows;
using System.Windows.Media;

namespace RallaVik.DMF.Interop
{
    internal static class CustomFieldUtility
    {
        internal static T TryFindParent<T>(this DependencyObject child) where T: DependencyObject
        {
            // Starts at the parent, so the child itself is never returned even when it is a T.
            DependencyObject parentObject = VisualTreeHelper.GetParent(child);

            //check if the parent matches the type you're looking for
            if (parentObject == null) return null;

            T parent = parentObject as T;
            if (parent != null) 
                return parent; 
            else 
                return TryFindParent<T>(parentObject);
        }
    }
}
