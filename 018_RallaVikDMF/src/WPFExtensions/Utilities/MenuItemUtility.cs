using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    public static class MenuItemUtility
    {
        /// <summary>
        /// Shows a separator only between two groups of visible items: separators at the top, at the
        /// bottom or next to another shown separator are collapsed.
        /// </summary>
        public static void SetSeparatorVisibilities(this ItemsControl menu)
        {
            if (menu == null) return;

            Separator pending = null;
            var anyItemShown = false;
            foreach (var element in menu.Items.OfType<FrameworkElement>())
            {
                if (element is Separator separator)
                {
                    separator.Visibility = Visibility.Collapsed;
                    if (anyItemShown) pending = separator;
                }
                else if (element.Visibility == Visibility.Visible)
                {
                    if (pending != null) pending.Visibility = Visibility.Visible;
                    pending = null;
                    anyItemShown = true;
                }
            }
        }
    }

    public static class ItemsControlExtensions
    {
        /// <summary>Drops the item source or clears the items, so the control lets go of them.</summary>
        public static void DetachAndClearItems(this ItemsControl itemsControl)
        {
            if (itemsControl == null) return;
            if (itemsControl.ItemsSource != null) itemsControl.ItemsSource = null;
            else itemsControl.Items.Clear();
        }
    }
}
