using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using RallaVik.DMF.WPFExtensions.Controls.LookAhead.Base;

namespace RallaVik.DMF.WPFExtensions.Controls.LookAhead.PersonOrGroup
{
    /// <summary>
    /// A people picker over an ILookAheadViewModel (its DataContext): the picked people as removable
    /// chips, a text box whose text is searched on Enter, and a drop-down of the matches.
    /// </summary>
    public class PeoplePicker : UserControl
    {
        public PeoplePicker()
        {
            var chips = new ItemsControl { ItemsPanel = new ItemsPanelTemplate(new FrameworkElementFactory(typeof(WrapPanel))) };
            chips.SetBinding(ItemsControl.ItemsSourceProperty, nameof(ILookAheadViewModel.SelectedItems));
            chips.ItemTemplate = ChipTemplate();

            var input = new TextBox { MinWidth = 120 };
            input.SetBinding(TextBox.TextProperty, new Binding(nameof(ILookAheadViewModel.SearchText)) { UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged });
            input.KeyDown += Input_KeyDown;

            var matches = new ListBox { MaxHeight = 200, DisplayMemberPath = "DisplayName" };
            matches.SetBinding(ItemsControl.ItemsSourceProperty, nameof(ILookAheadViewModel.SearchItems));
            matches.MouseUp += (s, e) => Pick(matches.SelectedItem);
            matches.KeyDown += (s, e) => { if (e.Key == Key.Enter) Pick(matches.SelectedItem); };

            var popup = new Popup { PlacementTarget = input, Child = matches, StaysOpen = false };
            popup.SetBinding(Popup.IsOpenProperty, new Binding(nameof(ILookAheadViewModel.ShowSearchDropdown)) { Mode = BindingMode.TwoWay });

            var panel = new StackPanel();
            panel.Children.Add(chips);
            panel.Children.Add(input);
            panel.Children.Add(popup);
            Content = panel;
        }

        /// <summary>The view model, which is the DataContext.</summary>
        public ILookAheadViewModel ViewModel
        {
            get => DataContext as ILookAheadViewModel;
            set => DataContext = value;
        }

        private void Input_KeyDown(object sender, KeyEventArgs e)
        {
            var viewModel = ViewModel;
            if (viewModel == null) return;

            if (e.Key == Key.Enter)
            {
                if (viewModel.AllowFillInValues) viewModel.AddFillInValueToSelectedItems();
                if (viewModel.SearchText.Length > 0) _ = viewModel.SearchAsync();
                e.Handled = true;
            }
            else if (e.Key == Key.Back && string.IsNullOrEmpty(viewModel.SearchText) && viewModel.LastOrDefaultSelectedItem() is object last)
            {
                viewModel.RemoveSelectedItem(last);
            }
        }

        private void Pick(object item)
        {
            if (item != null) ViewModel?.AddToSelectedItems(item);
        }

        private DataTemplate ChipTemplate()
        {
            var remove = new FrameworkElementFactory(typeof(Button));
            remove.SetValue(ContentProperty, "\u00D7");
            remove.SetValue(MarginProperty, new Thickness(4, 0, 0, 0));
            remove.AddHandler(ButtonBase.ClickEvent, new RoutedEventHandler((s, e) =>
                ViewModel?.RemoveSelectedItem(((FrameworkElement)s).DataContext)));

            var name = new FrameworkElementFactory(typeof(TextBlock));
            name.SetBinding(TextBlock.TextProperty, new Binding("DisplayName"));

            var chip = new FrameworkElementFactory(typeof(StackPanel));
            chip.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal);
            chip.SetValue(MarginProperty, new Thickness(0, 0, 6, 2));
            chip.AppendChild(name);
            chip.AppendChild(remove);
            return new DataTemplate { VisualTree = chip };
        }
    }
}
