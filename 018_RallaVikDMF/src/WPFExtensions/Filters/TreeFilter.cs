using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using DMFUtilities;
using RallaVik.DMF.WPFExtensions.Models;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// Asks how to filter the children of a tree node: a text and whether sites, libraries or both are shown
    /// (search content classes STS_Web and STS_List_*).
    /// </summary>
    public class TreeFilter : ChildWindow
    {
        private const string Webs = "STS_Web";
        private const string Lists = "STS_List_*";

        private readonly TextBox _filterText = new TextBox { Margin = new Thickness(0, 0, 0, 8) };
        private readonly RadioButton _both = new RadioButton { Content = DMFLanguageCentre._FilterRadioButtonTextSitesAndLibraries() };
        private readonly RadioButton _sites = new RadioButton { Content = DMFLanguageCentre._FilterRadioButtonTextSites() };
        private readonly RadioButton _lists = new RadioButton { Content = DMFLanguageCentre._FilterRadioButtonTextLists() };

        public TreeFilter(TreeItemVM treeItem)
        {
            Title = treeItem.Name;
            SizeToContent = SizeToContent.WidthAndHeight;
            ResizeMode = ResizeMode.NoResize;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;

            _filterText.Text = treeItem.Filter ?? string.Empty;
            var classes = treeItem.ContentClassFilter ?? new List<string>();
            _sites.IsChecked = classes.Count == 1 && classes.Contains(Webs);
            _lists.IsChecked = classes.Count == 1 && classes.Contains(Lists);
            _both.IsChecked = _sites.IsChecked != true && _lists.IsChecked != true;

            var ok = new Button { Content = "OK", IsDefault = true, MinWidth = 75, Margin = new Thickness(0, 0, 8, 0) };
            ok.Click += (s, e) => base.DialogResult = true;
            var cancel = new Button { Content = "Cancel", IsCancel = true, MinWidth = 75 };
            var buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right, Margin = new Thickness(0, 8, 0, 0) };
            buttons.Children.Add(ok);
            buttons.Children.Add(cancel);

            var panel = new StackPanel { Margin = new Thickness(12), MinWidth = 280 };
            foreach (UIElement element in new UIElement[] { _filterText, _both, _sites, _lists, buttons })
                panel.Children.Add(element);
            Content = panel;
            Loaded += (s, e) => _filterText.Focus();
        }

        public string FilterText => _filterText.Text.Trim();

        /// <summary>
        /// The content classes to show; none stands for both kinds (the service then reads sites and lists).
        /// </summary>
        public IEnumerable<string> ContentClassFilter =>
            _sites.IsChecked == true ? new[] { Webs } : _lists.IsChecked == true ? new[] { Lists } : Enumerable.Empty<string>();

        /// <summary>
        /// True only when the user confirmed with OK.
        /// </summary>
        public new bool DialogResult => base.DialogResult == true;
    }
}

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>What a tree node's filter narrows: its folders, or its sites and libraries.</summary>
    public enum FilterType
    {
        Folder,
        SitesAndLibraries
    }
}
