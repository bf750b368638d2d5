/*
 * Code-behind for a search mask control. At construction it merges data templates for externally
 * registered custom search fields into its resources. Its handlers act on templated items whose
 * DataContext is a search control definition: boolean filters are reset to null, the first click
 * on a date checkbox seeds today's date instead of toggling, and each loaded date control has its
 * selected-date state two-way bound to the definition's Enabled property.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using DMFUtilities;
using RallaVik.SharePoint.Types;
using RallaVik.DMF.WPFExtensions.Controls;

namespace RallaVik.DMF.WPFExtensions.Search
{
    /// <summary>
    /// Interaction logic for SearchMaskUI.xaml
    /// </summary>
    public partial class SearchMaskUI : UserControl
    {
        public SearchMaskUI()
        {
            InitializeComponent();
            // Runs after InitializeComponent, so the merged dictionary joins resources already
            // loaded from the XAML.
            LoadExternalResources();
        }

        private void LoadExternalResources()
        {
            try
            {
                // With no external fields registered, no dictionary is merged.
                if (ExternalSearchFieldHelper.ExternalCustomSearchFields.Count > 0)
                {
                    ResourceDictionary dictionary = new ResourceDictionary();
                    foreach (ExternalCustomSearchField customSearchField in ExternalSearchFieldHelper.ExternalCustomSearchFields)
                    {
                        // Add throws on a duplicate template name; the catch then skips the merge,
                        // so none of the external templates are added.
                        dictionary.Add(customSearchField.DataTemplateName, customSearchField.CustomDataTemplate);
                    }
                    Resources.MergedDictionaries.Add(dictionary);
                }
            }
            catch (Exception ex)
            {
                // Failure is only traced, and the control still loads without custom templates.
                DMFUtilities.Trace.WriteError("Could not load custom search field for field type assembly. " + ex);
            }
        }

        private void ClearBoolFilter_Click(object sender, RoutedEventArgs e)
        {
            if (sender is FrameworkElement button)
            {
                BooleanSearchControlDef checkbox = button.DataContext as BooleanSearchControlDef;
                // Value becomes null rather than false, so neither state is filtered on.
                if (checkbox != null)
                    checkbox.Value = null;
            }
        }

        private void DateTimeEnableCheckbox_OnPreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            FrameworkElement checkBox = sender as FrameworkElement;
            if (checkBox == null)
            {
                return;
            }

            DateSearchControlDef searchControlDef = checkBox.DataContext as DateSearchControlDef;
            if (searchControlDef == null)
            {
                return;
            }

            // Once a date exists, the click is left unhandled and toggles normally.
            if (searchControlDef.HasDateBeenInitialized())
            {
                return;
            }

            // Handling the event keeps this first click from toggling the checkbox; the date is
            // set to today and focus moves to the next element.
            e.Handled = true;
            searchControlDef.InitializeDateToToday();
            checkBox.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
        }

        private void DateTimeControl_OnLoaded(object sender, RoutedEventArgs e)
        {
            DateTimeControl dateTimeControl = sender as DateTimeControl;
            if (dateTimeControl == null)
            {
                return;
            }

            DateSearchControlDef searchControlDef = dateTimeControl.DataContext as DateSearchControlDef;
            if (searchControlDef == null)
            {
                return;
            }

            // The target property is reached through the control instance, so the binding is made
            // in code on Loaded; PropertyChanged pushes each change back to Enabled at once.
            Binding binding = new Binding("Enabled")
            {
                Source = searchControlDef,
                Mode = BindingMode.TwoWay,
                UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            };

            dateTimeControl.SetBinding(dateTimeControl.IsDateSelectedDependencyProperty, binding);
        }
    }
}
