using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// Asks for the name of a personal view (Save view as, Rename view). OK needs a name that no
    /// other view of the library already has.
    /// </summary>
    public class UpdateViewWindow : ChildWindow
    {
        private readonly List<ViewInfo> _views;
        private readonly string _currentName;
        private readonly TextBox _nameBox;
        private readonly TextBlock _message;
        private readonly Button _okButton;

        public UpdateViewWindow(List<ViewInfo> availableViews, string title, string viewName)
        {
            _views = availableViews ?? new List<ViewInfo>();
            _currentName = viewName ?? string.Empty;
            Title = title;
            Width = 360;
            SizeToContent = SizeToContent.Height;
            ResizeMode = ResizeMode.NoResize;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;

            _nameBox = new TextBox { Text = _currentName, Margin = new Thickness(0, 0, 0, 6) };
            _nameBox.TextChanged += (s, e) => Validate();
            _message = new TextBlock { Foreground = SystemColors.HotTrackBrush, TextWrapping = TextWrapping.Wrap };
            _okButton = new Button { Content = Application.Current?.Resources["_DMF_OK"] ?? "OK", MinWidth = 75, IsDefault = true, Margin = new Thickness(0, 0, 6, 0) };
            _okButton.Click += (s, e) => DialogResult = true;
            var cancel = new Button { Content = Application.Current?.Resources["_DMF_Cancel"] ?? "Cancel", MinWidth = 75, IsCancel = true };

            var buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right, Margin = new Thickness(0, 8, 0, 0) };
            buttons.Children.Add(_okButton);
            buttons.Children.Add(cancel);
            var panel = new StackPanel { Margin = new Thickness(10) };
            panel.Children.Add(_nameBox);
            panel.Children.Add(_message);
            panel.Children.Add(buttons);
            Content = panel;

            Loaded += (s, e) => { _nameBox.Focus(); _nameBox.SelectAll(); };
            Validate();
        }

        public string ViewName => _nameBox.Text.Trim();

        private void Validate()
        {
            bool taken = _views.Any(v => string.Equals(v.Title, ViewName, StringComparison.OrdinalIgnoreCase) &&
                                         !string.Equals(v.Title, _currentName, StringComparison.Ordinal));
            _message.Text = taken ? $"{Application.Current?.Resources["_DMF_ViewNameExists"] ?? "A view with this name already exists."}" : string.Empty;
            _okButton.IsEnabled = ViewName.Length > 0 && !taken && ViewName != _currentName;
        }
    }
}
