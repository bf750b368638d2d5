using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using RallaVik.DMF.WPFExtensions.Models;

namespace RallaVik.DMF.WPFExtensions.Controls
{
    /// <summary>
    /// The bar above the file list that shows an InformationPanelModel (title, message and an
    /// optional action button, e.g. Retry) until it is hidden.
    /// </summary>
    public class InformationBar : Border
    {
        public InformationBar()
        {
            Visibility = Visibility.Collapsed;
            Padding = new Thickness(6, 3, 6, 3);
            BorderThickness = new Thickness(0, 0, 0, 1);
            BorderBrush = SystemColors.ActiveBorderBrush;
            Background = SystemColors.InfoBrush;

            var title = new TextBlock { FontWeight = FontWeights.Bold, Margin = new Thickness(0, 0, 8, 0), VerticalAlignment = VerticalAlignment.Center };
            title.SetBinding(TextBlock.TextProperty, new Binding("Title"));
            var message = new TextBlock { TextWrapping = TextWrapping.Wrap, VerticalAlignment = VerticalAlignment.Center };
            message.SetBinding(TextBlock.TextProperty, new Binding("Message"));
            var button = new Button { Padding = new Thickness(6, 0, 6, 0), Margin = new Thickness(8, 0, 0, 0) };
            button.SetBinding(ContentControl.ContentProperty, new Binding("ButtonText"));
            button.SetBinding(Button.CommandProperty, new Binding("Command"));
            button.SetBinding(Button.CommandParameterProperty, new Binding("CommandParameter"));
            button.SetBinding(VisibilityProperty, new Binding("Command") { Converter = new NullToCollapsedConverter() });

            var panel = new DockPanel();
            DockPanel.SetDock(button, Dock.Right);
            DockPanel.SetDock(title, Dock.Left);
            panel.Children.Add(button);
            panel.Children.Add(title);
            panel.Children.Add(message);
            Child = panel;
        }

        public void Show(InformationPanelModel model)
        {
            DataContext = model;
            Visibility = Visibility.Visible;
        }

        public void Hide()
        {
            Visibility = Visibility.Collapsed;
            DataContext = null;
        }

        private sealed class NullToCollapsedConverter : OneWayConverter
        {
            public override object Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
            {
                return value == null ? Visibility.Collapsed : Visibility.Visible;
            }
        }
    }
}
