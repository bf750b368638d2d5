using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace RallaVik.DMF.WPFExtensions.Breadcrumb
{
    /// <summary>
    /// The location bar of the file list: shows the path of the location and, when the user edits
    /// it and presses Enter, asks the file list's host to go there (FileList.NavigateToUrlAsync,
    /// with the typed path as source).
    /// </summary>
    public class BreadcrumbControl : UserControl
    {
        public static readonly DependencyProperty PathProperty =
            DependencyProperty.Register(nameof(Path), typeof(string), typeof(BreadcrumbControl),
                new PropertyMetadata(string.Empty, (d, e) => ((BreadcrumbControl)d).PathTextBox.Text = e.NewValue as string ?? string.Empty));

        public BreadcrumbControl()
        {
            PathTextBox = new TextBox { VerticalContentAlignment = VerticalAlignment.Center };
            PathTextBox.KeyDown += PathTextBox_KeyDown;
            Content = PathTextBox;
        }

        public TextBox PathTextBox { get; }

        public string Path
        {
            get { return (string)GetValue(PathProperty); }
            set { SetValue(PathProperty, value); }
        }

        private void PathTextBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                PathTextBox.Text = Path;
                e.Handled = true;
                return;
            }

            if (e.Key != Key.Enter || string.IsNullOrWhiteSpace(PathTextBox.Text))
            {
                return;
            }

            e.Handled = true;
            RaiseEvent(new RoutedEventArgs(FileList.NavigateToUrlAsync, PathTextBox.Text.Trim()));
        }
    }
}
