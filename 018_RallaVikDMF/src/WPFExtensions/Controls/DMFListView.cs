using System.Windows;
using System.Windows.Controls;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>The file list's ListView; its rows are DMFListViewItems.</summary>
    public class DMFListView : ListView
    {
        protected override DependencyObject GetContainerForItemOverride() => new DMFListViewItem();

        protected override bool IsItemItsOwnContainerOverride(object item) => item is DMFListViewItem;
    }

    /// <summary>A row of the DMFListView.</summary>
    public class DMFListViewItem : ListViewItem
    {
    }

    /// <summary>The file list's GridView before the columns of a list view are added.</summary>
    public class DefaultGridView : GridView
    {
    }
}
