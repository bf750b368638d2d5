/*
 * Connects the editors in a filter list to the filter objects set as their DataContext. When a
 * combo box or text box loads, it shows the value already stored in its filter. Later edits write
 * the selected pair's Value, or the raw text, back into that filter. Content type and choice
 * filters use combo boxes whose items are string pairs, and number filters use a text box.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// Interaction logic for KeyFilterUI.xaml
    /// </summary>
    public partial class KeyFilterUI : UserControl
    {
        public KeyFilterUI()
        {
            InitializeComponent();
        }

        private void CollectionViewSource_Filter(object sender, FilterEventArgs e)
        {
        }

        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox cb = (ComboBox)sender;
            // SelectedItem is cast to KeyValuePair<string, string>, so the items must be such
            // pairs, and only the pair's Value is stored in the filter.
            if (cb.SelectedValue != null && cb.DataContext is ContentTypeKeyFilter)
            {
                (cb.DataContext as ContentTypeKeyFilter).SelectedContentType = ((KeyValuePair<string, string>)cb.SelectedItem).Value;
            }
            else if (cb.SelectedValue != null && cb.DataContext is ChoiceFilter)
            {
                (cb.DataContext as ChoiceFilter).SelectedChoice = ((KeyValuePair<string, string>)cb.SelectedItem).Value;
            }
            // Marking the routed event handled hides it from ancestor handlers that are not
            // registered for handled events.
            e.Handled = true;
        }

        private void ComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            ComboBox cb = (ComboBox)sender;
            if (cb.DataContext is ContentTypeKeyFilter)
            {
                ContentTypeKeyFilter f = cb.DataContext as ContentTypeKeyFilter;
                if (!string.IsNullOrEmpty(f.SelectedContentType))
                {
                    // A stored value is restored only when exactly one item has that Value; if two
                    // pairs are both valued "x", or none is, the box keeps its current selection.
                    var kvCount = f.ContentTypes.Where(p => (p.Value == (cb.DataContext as ContentTypeKeyFilter).SelectedContentType));
                    if (kvCount.Count() == 1)
                    {
                        cb.SelectedItem = kvCount.First();
                    }
                }
            }
            else if (cb.DataContext is ChoiceFilter)
            {
                ChoiceFilter f = cb.DataContext as ChoiceFilter;
                if (!string.IsNullOrEmpty(f.SelectedChoice))
                {
                    var kvCount = f.Choices.Where(p => (p.Value == (cb.DataContext as ChoiceFilter).SelectedChoice));
                    if (kvCount.Count() == 1)
                    {
                        cb.SelectedItem = kvCount.First();
                    }
                }
            }
            // The write-back handler is attached only after the stored value is restored, so the
            // assignment above does not run it.
            cb.SelectionChanged += ComboBox_SelectionChanged;
            e.Handled = true;
        }

        private void TextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox tb = (TextBox)sender;
            // The text is stored as typed on every change, without parsing, so SelectedNumber may
            // hold an empty or non-numeric string.
            if (tb.DataContext is NumberFilter)
            {
                (tb.DataContext as NumberFilter).SelectedNumber = tb.Text;
            }
            e.Handled = true;
        }

        private void TextBox_Loaded(object sender, RoutedEventArgs e)
        {
            TextBox tb = (TextBox)sender;
            if (tb.DataContext is NumberFilter)
            {
                NumberFilter f = tb.DataContext as NumberFilter;
                tb.Text = f.SelectedNumber;
            }
            e.Handled = true;
        }
    }
}
