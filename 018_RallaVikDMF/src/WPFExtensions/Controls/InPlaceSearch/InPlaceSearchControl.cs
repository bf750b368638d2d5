using System;
using System.Collections;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.WPFExtensions.Controls.InPlaceSearch
{
    /// <summary>
    /// Search box with a drop-down of results: typing raises OnSearch (after Enter, or as the text
    /// changes when SearchAsYouType), clicking a result raises OnSearchResultClicked, and the scope
    /// choice raises OnSearchOptionsUpdated.
    /// </summary>
    public class InPlaceSearchControl : UserControl
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register(nameof(ItemsSource), typeof(IEnumerable),
            typeof(InPlaceSearchControl), new PropertyMetadata(null, (d, e) => ((InPlaceSearchControl)d).ShowResults()));

        public static readonly DependencyProperty PlaceholderProperty = DependencyProperty.Register(nameof(Placeholder), typeof(string),
            typeof(InPlaceSearchControl), new PropertyMetadata(string.Empty, (d, e) => ((InPlaceSearchControl)d).InputTextBox.ToolTip = e.NewValue));

        public static readonly DependencyProperty SearchScopeProperty = DependencyProperty.Register(nameof(SearchScope), typeof(SearchScope),
            typeof(InPlaceSearchControl), new PropertyMetadata(SearchScope.CurrentLocation, (d, e) => ((InPlaceSearchControl)d).TenantScope.IsChecked = (SearchScope)e.NewValue == SearchScope.Tenant));

        private readonly Popup _resultsPopup;
        private readonly ListBox _resultsList;

        public InPlaceSearchControl()
        {
            InputTextBox = new TextBox { MinWidth = 120 };
            InputTextBox.KeyDown += InputTextBox_KeyDown;
            InputTextBox.TextChanged += (s, e) => { if (SearchAsYouType) OnSearch?.Invoke(this, new InPlaceSearchEventArgs(InputTextBox.Text)); };

            TenantScope = new ToggleButton { Content = "*", Margin = new Thickness(2, 0, 0, 0) };
            TenantScope.Click += (s, e) =>
            {
                SearchScope = TenantScope.IsChecked == true ? SearchScope.Tenant : SearchScope.CurrentLocation;
                OnSearchOptionsUpdated?.Invoke(this, new InPlaceSearchOptionsUpdatedEventArgs(SearchScope));
            };

            _resultsList = new ListBox { DisplayMemberPath = nameof(SearchResult.Title), MaxHeight = 300 };
            _resultsList.MouseUp += (s, e) => ResultChosen();
            _resultsList.KeyDown += (s, e) => { if (e.Key == Key.Enter) ResultChosen(); };
            _resultsPopup = new Popup { Child = _resultsList, PlacementTarget = InputTextBox, StaysOpen = false };

            var panel = new DockPanel();
            DockPanel.SetDock(TenantScope, Dock.Right);
            panel.Children.Add(TenantScope);
            panel.Children.Add(InputTextBox);
            panel.Children.Add(_resultsPopup);
            Content = panel;
        }

        public event EventHandler<InPlaceSearchEventArgs> OnSearch;
        public event EventHandler<InPlaceSearchResultClickedEventArgs> OnSearchResultClicked;
        public event EventHandler<InPlaceSearchOptionsUpdatedEventArgs> OnSearchOptionsUpdated;

        public TextBox InputTextBox { get; }

        public ToggleButton TenantScope { get; }

        public bool SearchAsYouType { get; set; }

        public IEnumerable ItemsSource
        {
            get => (IEnumerable)GetValue(ItemsSourceProperty);
            set => SetValue(ItemsSourceProperty, value);
        }

        public string Placeholder
        {
            get => (string)GetValue(PlaceholderProperty);
            set => SetValue(PlaceholderProperty, value);
        }

        public SearchScope SearchScope
        {
            get => (SearchScope)GetValue(SearchScopeProperty);
            set => SetValue(SearchScopeProperty, value);
        }

        private void InputTextBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                OnSearch?.Invoke(this, new InPlaceSearchEventArgs(InputTextBox.Text));
            }
            else if (e.Key == Key.Escape)
            {
                InputTextBox.Text = string.Empty;
                _resultsPopup.IsOpen = false;
            }
        }

        private void ShowResults()
        {
            _resultsList.ItemsSource = ItemsSource;
            _resultsPopup.IsOpen = ItemsSource != null && ItemsSource.GetEnumerator().MoveNext() && !string.IsNullOrEmpty(InputTextBox.Text);
        }

        private void ResultChosen()
        {
            if (_resultsList.SelectedItem is SearchResult { Path: { Length: > 0 } } result)
            {
                _resultsPopup.IsOpen = false;
                OnSearchResultClicked?.Invoke(this, new InPlaceSearchResultClickedEventArgs(result.Path));
            }
        }
    }
}
