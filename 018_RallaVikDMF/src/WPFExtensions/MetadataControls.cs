using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using RallaVik.SharePoint.Types;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using DMFUtilities;
using System.Windows.Media;
using RallaVik.DMF.Extensibility;
using System.Windows.Automation.Peers;
using RallaVik.DMF.WPFExtensions.Utilities;
using System.Text.RegularExpressions;
using System.Globalization;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Dynamically make controls from metadata.
    /// </summary>
    public partial class MetadataControls : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        ///   Occurs when a property value changes.
        /// </summary>
        /// <remarks>
        ///   Occurs when any fields in the metadata display have changed.
        /// </remarks>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Gets the label for entering dates more information link.
        /// </summary>
        /// <value>The entering dates more information label.</value>
        public string EnteringDatesMoreInfoLabel => Application.Current.Resources["_DMF_EnteringDates"].ToString();

        /// <summary>
        /// Gets the label the entered value is invalid.
        /// </summary>
        /// <value>The value is invalid label.</value>
        public string ValueIsInvalidLabel => Application.Current.Resources["_DMF_ValueIsInvalid"].ToString();

        /// <summary>
        /// Gets a value indicating whether any fields are invalid.
        /// </summary>
        /// <value><c>true</c> if any fields are invalid; otherwise, <c>false</c>.</value>
        public bool HasInvalidValues => FieldValueErrorCount.Any(kvp => kvp.Value > 0);

        private MetadataControls()
        {
            // Created before InitializeComponent so that HasInvalidValues and the validation
            // handlers never find the dictionary null, even if something reads it while the XAML
            // is loading.
            FieldValueErrorCount = new Dictionary<FieldValue, int>();
            this.InitializeComponent();
            this.NoPropertiesTextBlock.Text = DMFLanguageCentre._NoProperties();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MetadataControls"/> class.
        /// </summary>
        /// <param name="fieldValues">The field values.</param>
        internal MetadataControls(List<FieldValue> fieldValues) : this()
        {
            // Extra templates are merged before the DataContext and FieldValues are set, so they
            // are already in Resources when the list generates its items.
            this.LoadObsoleteExternalFields();
            this.DataContext = this;
            this.FieldValues = fieldValues;
        }

        /// <summary>
        /// Loads the data templates of the obsolete external fields.
        /// </summary>
        private void LoadObsoleteExternalFields()
        {
            try
            {
                // With no external fields registered, nothing is merged.
                if (DMFUtilities.ExternalFieldHelper.ExternalCustomFields.Count <= 0)
                    return;

                var dictionary = new ResourceDictionary();
                // ResourceDictionary.Add throws on a duplicate key. Two custom fields with the
                // same DataTemplateName therefore stop the loop, the dictionary is never merged,
                // and the error is only logged.
                foreach (DMFUtilities.ExternalCustomField customField in DMFUtilities.ExternalFieldHelper.ExternalCustomFields)
                    dictionary.Add(customField.DataTemplateName, customField.CustomDataTemplate);

                this.Resources.MergedDictionaries.Add(dictionary);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Could not load custom field for field type assembly. {ex}");
            }
        }

        /// <summary>
        /// Gets or sets the fields to be displayed in this document metadata view.
        /// </summary>
        public List<FieldValue> FieldValues
        {
            get { return _fieldValues; }
            private set
            {
                _fieldValues = value;
                // A null list is stored as given, but an empty list stands in for the view lookup,
                // so GetDefaultView always receives a source.
                var fieldCollection = value ?? new List<FieldValue>();
                ICollectionView defaultView = null;
                try 
                {
                    defaultView = CollectionViewSource.GetDefaultView(fieldCollection);
                } 
                catch(NullReferenceException ex)
                {
                    DMFUtilities.Trace.WriteError(ex);
                }
                
                // Refresh re-runs the filter so the newly assigned fields are shown or hidden.
                if(defaultView != null)
                    defaultView.Refresh();
            }
        }

        private void CollectionViewSource_Filter(object sender, FilterEventArgs e)
        {
            FieldValue fieldValue = (FieldValue)e.Item;

            // Only fields that MetadataFieldUtilities.showPromptForField accepts get a row. If it
            // accepts none, the "no properties" text shows instead.
            e.Accepted = MetadataFieldUtilities.showPromptForField(fieldValue);
        }

        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!(sender is FrameworkElement cbx)) return;

            if (!(cbx.DataContext is FieldValue fieldValue)) return;

            // Each time the selection is changed in a lookup field ensure our
            // cascading lookups display the correct values.
            if (IsSingleActiveLookup(fieldValue.Field))
                this.RefreshCascadingLookups(fieldValue, preserveSelection: false);
        }


        private void ComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            // Direct casts: this handler must only be attached to a ComboBox whose DataContext is
            // a FieldValue, otherwise it throws.
            var ctl = (ComboBox) sender;
            var fieldValue = (FieldValue)ctl.DataContext;

            if (IsActiveLookup(fieldValue.Field))
            {
                // If this lookup has an Active field then filter the lookups to show only the active
                // choices.
                if (fieldValue.Field.Lookup.CustomFieldPack.LookupListHasActiveField)
                {
                    // The choices are filtered on the field, then the view over ItemsSource is
                    // refreshed so the ComboBox re-reads them.
                    var cv = CollectionViewSource.GetDefaultView(ctl.ItemsSource);
                    var filter = new LookupChoiceFilter();
                    fieldValue.Field.FilterLookupChoices(filter);
                    cv.Refresh();

                    // Refreshing can leave the current item filtered out, so the selection is
                    // applied again by index.
                    if (ctl.SelectedItem != null)
                        ApplySelection(ctl, ctl.SelectedItem);
                }

                // If this is a single active lookup then filter all cascading lookups currently displayed when 
                // this lookup loads.
                if (IsSingleActiveLookup(fieldValue.Field))
                    RefreshCascadingLookups(fieldValue, preserveSelection: true);
            }

            // The SelectionChanged handler is only added once the ComboBox has completely
            // loaded. Adding it before everything has loaded causes the other lookups to reload
            // so that their selection and the way they are displayed gets broken.
            ctl.SelectionChanged += ComboBox_SelectionChanged;

            // If the metadata has been loaded from an Open Packaging Convention package then we need
            // initialise the selection for reopened documents.
            if (fieldValue.Choice == null)
                ApplyDefaultSelection(ctl, fieldValue);
        }

        /// <summary>
        /// Refreshes any cascading lookups that are attached to this lookup.
        /// </summary>
        private void RefreshCascadingLookups(FieldValue activeLookupValue, bool preserveSelection /* false = overwrite it */ )
        {
            // We can only have cascading lookups if we are the active lookup and 
            // we are also the only active lookup.
            if (!IsSingleActiveLookup(activeLookupValue.Field) || activeLookupValue.Choice == null)
                return;

            // Each time the user selects a value in this lookup we need to refresh any cascading
            // lookups that are attached to this lookup.
            var cascadingLookups = FindVisualChildren<Selector>(this)
                .Where(x =>
                {
                    // Selectors without a FieldValue DataContext, such as nested controls, are
                    // skipped.
                    var fieldValue = x.DataContext as FieldValue;

                    if (fieldValue == null)
                        return false;

                    // The parent is matched case-insensitively on internal name, so "Region" and
                    // "region" both link to the same parent.
                    return IsCascadingLookup(fieldValue.Field)
                        && fieldValue.Field.Lookup.CustomFieldPack.CascadeParentField.Equals(activeLookupValue.Field.InternalName,StringComparison.InvariantCultureIgnoreCase);
                });

            // ToList completes the lazy visual-tree walk before any filter changes the controls
            // being walked.
            cascadingLookups.ToList().ForEach(x =>
            {
                // The selection is captured before Refresh, which can clear it.
                var selection = x.SelectedItem;
                var source = x.ItemsSource;
                var cv = CollectionViewSource.GetDefaultView(source);
                var fieldValue = (FieldValue)x.DataContext;
                // Children are filtered by the parent's chosen Id against the child's
                // CascadeFilterField.
                var filter = new LookupChoiceFilter(activeLookupValue.Choice.Id, fieldValue.Field.Lookup.CustomFieldPack.CascadeFilterField);

                // If they ask to preserve the cascading lookup selection then restore the lookup's current selection.
                if (preserveSelection && fieldValue.SelectedChoices != null && fieldValue.SelectedChoices.Count > 0)
                    filter.SelectedIds.AddRange(fieldValue.SelectedChoices.Where(c => c != null).Select(c => c.Id));
 
                fieldValue.Field.FilterLookupChoices(filter);
                cv.Refresh();

                // On load the existing child selection is kept. On a user change in the parent it
                // is replaced with the default, because the old value may not belong to the new
                // parent.
                if (preserveSelection)
                    ApplySelection(x, selection);
                else 
                    ApplyDefaultSelection(x, fieldValue);
            });
        }

        /// <summary>
        /// Selects the given item.
        /// </summary>
        /// <param name="ctl">The control to apply the selection to.</param>
        /// <param name="selection">The selected item.</param>
        private static void ApplySelection(Selector ctl, object selection)
        {
            if (ctl is ListBox listBox)
            {
                listBox.ResynchList();
            }
            else if (ctl is ComboBox)
            {
                // because there could be multiple options per item we use the index of the item
                // instead of the item itself to ensure its the one that was set. This prevents 
                // the data saved in the package beeing changed incorrectly
                ctl.SelectedIndex = ctl.Items.IndexOf(selection);
                // IndexOf returns -1 when the item was filtered out, which leaves nothing
                // selected. In that case the first item is taken. An empty list stays unselected.
                if (ctl.SelectedItem == null && ctl.Items.Count > 0)
                    ctl.SelectedIndex = 0;
            }
        }

        /// <summary>
        /// Selects the default selected value for the given control.
        /// </summary>
        /// <param name="control">The control to apply the selection to.</param>
        /// <param name="fieldValue">The field value.</param>
        private static void ApplyDefaultSelection(Selector control, FieldValue fieldValue)
        {
            if (control is ListBox listBox)
            {
                // Multi-value lookups default to no selection.
                listBox.SelectedItems.Clear();
            }
            else if (control is ComboBox)
            {
                // A required field that isn't a single lookup starts without a selection so
                // the user has to choose a value; otherwise the first value is selected automatically.
                if (fieldValue.Field.Required && !fieldValue.Field.IsLookupBaseType)
                {
                    control.SelectedIndex = -1;
                }
                else 
                {
                    // With no items the selection is left unchanged.
                    if (control.Items.Count > 0)
                        control.SelectedIndex = 0;
                }
            }
        }

        /// <summary>
        /// Determines whether a lookup Choice is the only Active field that's displaying to the user.
        /// </summary>
        /// <param name="field">The field.</param>
        /// <returns>
        /// 	<c>true</c> if the field is an single active lookup; otherwise, <c>false</c>.
        /// </returns>
        private static bool IsSingleActiveLookup(Field field)
        {
            // Returns false for null. Multi-value lookups never count as single active lookups, so
            // they never drive cascading children.
            return field != null &&
                    field.IsLookupBaseType &&
                    field.Lookup.IsCustomFieldPackLookup &&
                    field.Lookup.CustomFieldPack.IsActiveLookup;
        }

        /// <summary>
        /// Determines whether this filed is an Lookup Active field.
        /// </summary>
        /// <param name="field">The field.</param>
        /// <returns>
        ///   <c>true</c> if the field is Lookup Active; otherwise, <c>false</c>.
        /// </returns>
        private bool IsActiveLookup(Field field)
        {
            // Unlike IsSingleActiveLookup, there is no null check; field must not be null.
            return (field.IsLookupBaseType || field.IsLookupMultiBaseType) 
                && field.Lookup.IsCustomFieldPackLookup 
                && field.Lookup.CustomFieldPack.IsActiveLookup;
        }

        /// <summary>
        /// Determines if the field is a cascading lookup.
        /// </summary>
        /// <param name="field">The field.</param>
        /// <returns>
        /// 	<c>true</c> if the field is a cascading lookup; otherwise, <c>false</c>.
        /// </returns>
        private bool IsCascadingLookup(Field field)
        {
            return (field.IsLookupBaseType || field.IsLookupMultiBaseType) 
                && field.Lookup.IsCustomFieldPackLookup 
                && field.Lookup.CustomFieldPack.IsCascadingLookup;
        }

        /// <summary>
        /// Finds all visual descendants of the given type.
        /// </summary>
        /// <typeparam name="T">The descendant type to search for.</typeparam>
        /// <param name="reference">
        /// The <see cref="DependencyObject"/> whose visual descendants will be searched.
        /// </param>
        /// <returns>The descendnat elements.</returns>
        /// <remarks>
        /// Useful for when you changed the selected item on one control 
        /// and need to update other controls with the same selection, 
        /// and that other control cannot be directly related. <p/>
        /// This method is expensive so should not be called too often.
        /// </remarks>
        private static IEnumerable<T> FindVisualChildren<T>(DependencyObject reference)
            where T : DependencyObject
        {
            if (reference == null)
                yield break;

            // Depth-first, parent before children. Each level is a nested iterator, so cost grows
            // with both tree size and depth.
            for(var i = 0; i < VisualTreeHelper.GetChildrenCount(reference); i++)
            {
                var child = VisualTreeHelper.GetChild(reference, i);

                // A match is still searched below, so selectors nested inside a matched selector
                // are also returned.
                if (child is T matchedChild)
                    yield return matchedChild;

                foreach (var matchedDescandant in FindVisualChildren<T>(child))
                    yield return matchedDescandant;
            }
        }

        /// <summary>
        /// Handles the ToolTipOpening event of the Control control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.Controls.ToolTipEventArgs"/> instance containing the event data.</param>
        private void Control_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
            if (sender is FrameworkElement control)
            {
                if (control.DataContext is FieldValue fieldValue)
                {
                    // Cancels the tooltip when the field has no description, so no empty tooltip
                    // appears.
                    if (string.IsNullOrEmpty(fieldValue.Field.Description))
                        e.Handled = true;
                }
            }
        }

        /// <summary>
        /// Handles the validation error event of the text box.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="ValidationErrorEventArgs"/> instance containing the event data.</param>
        private void HandleValidationError(object sender, ValidationErrorEventArgs e)
        {
            if (!(sender is FrameworkElement fe)) return;

            var fe_dc = fe.DataContext as FieldValue;
            if (fe_dc == null) return;
            
            // We mark them all as handled so we can control the shape of the field's border
            // use an AdornedElementPlaceholder and an ErrorTemplate that uses the AdornedElement
            // and it's BorderThickness property. This also disables the validation tool tips.
            e.Handled = true;
            // Any action other than Added is treated as a removal.
            if (e.Action == ValidationErrorEventAction.Added)
                this.IncrementErrorCount(fe_dc);
            else
                this.DecrementErrorCount(fe_dc);
            
            // Let any data bindings know that the # of errors associated with the FieldValue changed.
            // These bindings are used to determine whether the metadata fields display an invalid value message.
            this.OnPropertyChanged("FieldValueErrorCount");
        }

        /// <summary>
        /// Increments the error count.
        /// </summary>
        /// <param name="fv">The fv.</param>
        private void IncrementErrorCount(FieldValue fv)
        {
            // Counts per FieldValue because a binding can report several errors at once. For
            // example, Added, Added, Removed leaves 1, so the field is still invalid.
            if (!FieldValueErrorCount.ContainsKey(fv))
                FieldValueErrorCount.Add(fv, 1);
            else
                FieldValueErrorCount[fv] += 1;
        }

        /// <summary>
        /// Decrements the error count.
        /// </summary>
        /// <param name="fv">The fv.</param>
        private void DecrementErrorCount(FieldValue fv)
        {
            // A removal with no recorded add is ignored, so counts never go negative.
            if (!FieldValueErrorCount.ContainsKey(fv))
                return;

            // The entry is removed at one rather than kept at zero. HasInvalidValues checks for
            // positive counts, so the result is the same either way.
            if (FieldValueErrorCount[fv] <= 1)
                FieldValueErrorCount.Remove(fv);
            else
                FieldValueErrorCount[fv] -= 1;
        }

        private void StackPanel_Loaded(object sender, RoutedEventArgs e)
        {
            // Dynamically resizes the width of the extended metadata controls based on whether the vertical scroll bar is visible.

            try
            {
                ScrollViewer scrollViewer;
                // The ScrollViewer can be the sender itself or one of its children.
                if (VisualHelper.TryGetSelfOrChild(sender, out scrollViewer))
                {
                    DependencyPropertyDescriptor dependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(
                        ScrollViewer.ComputedVerticalScrollBarVisibilityProperty, typeof(ScrollViewer));
                    // Width is recalculated whenever the computed vertical scrollbar visibility
                    // changes.
                    dependencyPropertyDescriptor.AddValueChanged(scrollViewer, StackPanelVerticalScrollBarChanged);

                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex.ToString());
            }



        }

        private void StackPanelVerticalScrollBarChanged(object sender, EventArgs e)
        {
            try
            {
                ScrollViewer scrollViewer = sender as ScrollViewer;
                if (scrollViewer == null)
                    return;

                StackPanel stackPanel;
                if (VisualHelper.TryGetParent(scrollViewer, out stackPanel))
                {
                    // Space is made for the scrollbar: with MaxWidth 400 and ScrollWidth 17, Width
                    // becomes 383.
                    if (scrollViewer.ComputedVerticalScrollBarVisibility == Visibility.Visible)
                        stackPanel.Width = stackPanel.MaxWidth - SystemParameters.ScrollWidth;
                    else
                        stackPanel.Width = stackPanel.ActualWidth > stackPanel.MaxWidth ? stackPanel.MaxWidth - SystemParameters.ScrollWidth : stackPanel.MaxWidth;
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex.ToString());
            }
        }

        private void CurrencyBox_GotFocus(object sender, RoutedEventArgs e)
        {
            var ctl = (TextBox)sender;
            var fieldValue = (FieldValue)ctl.DataContext;

            // An empty value leaves the text as it is and skips SelectAll.
            if (string.IsNullOrEmpty(fieldValue.Value)) return;

            var currencyCulture = Utilities.CultureInfoUtils.GetCurrencyCultureFromFieldValue(fieldValue);

            decimal d;
            // Shown in edit form: the currency symbol and group separators are removed, so en-US
            // "$1,234.50" becomes "1234.50". If parsing fails, the typed text stays but is still
            // selected.
            if (decimal.TryParse(fieldValue.Value, NumberStyles.Currency, currencyCulture.NumberFormat, out d))
                ctl.Text = d.ToString("C", currencyCulture)
                    .Replace(currencyCulture.NumberFormat.CurrencySymbol,
                        string.Empty)
                    .Replace(currencyCulture.NumberFormat.CurrencyGroupSeparator,
                        string.Empty)
                    .Trim();
            
            ctl.SelectAll();
        }

        private void CurrencyBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (!(sender is TextBox textBox)) return;
            if (!(textBox.DataContext is FieldValue fieldValue)) return;

            var fieldValueString = fieldValue.Value;

            if (string.IsNullOrEmpty(fieldValueString)) return;

            // Remove all currency symbols.
            foreach (var match in Regex.Matches(fieldValueString, @"\p{Sc}", RegexOptions.None, TimeSpan.FromMilliseconds(100)))
            {
                if (!(match is Match matchRow)) continue;
                var matchedText = matchRow.Value;

                if (string.IsNullOrWhiteSpace(matchedText)) continue;
                // Replace removes every occurrence of that symbol in one pass.
                fieldValueString = fieldValueString.Replace(matchedText, string.Empty);
            }

            var currencyCulture = Utilities.CultureInfoUtils.GetCurrencyCultureFromFieldValue(fieldValue);

            // Unparseable input is left as typed so validation can flag it.
            if (!decimal.TryParse(fieldValueString, NumberStyles.Currency, currencyCulture.NumberFormat, out var result)) return;

            // Reformatted for display: 1234.5 in en-US becomes "$1,234.50". Through the binding,
            // this also updates Value.
            textBox.Text = result.ToString("C", currencyCulture);

            textBox.SelectAll();
        }

        /// <summary>
        /// Resizes the columns when the list view's size changes.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The e.</param>
        private void ListView_OnSizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (!(sender is ListView sv)) return;
            ResizeColumns(sv);
        }

        /// <summary>
        /// Resizes the columns when the list view has loaded.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The e.</param>
        private void ListView_OnLoaded(object sender, RoutedEventArgs e)
        {
            if (!(sender is ListView sv)) return;
            ResizeColumns(sv);
        }

        /// <summary>
        /// Resizes the columns when the list view's layout is updated.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The e.</param>
        private void ListView_OnLayoutUpdated(object sender, EventArgs e)
        {
            if (!(sender is ListView sv)) return;
            // LayoutUpdated fires very often, so ResizeColumns returns early whenever the layout
            // it needs is not there.
            ResizeColumns(sv);
        }

        /// <summary>
        /// Resizes the columns based on the <see cref="ListView"/>' width.
        /// </summary>
        /// <param name="listView">The list view.</param>
        private static void ResizeColumns(ListView listView)
        {
            if (listView == null) return;

            // The available width comes from the first DockPanel found in the ListView's template.
            // Without one, nothing is resized.
            if (!VisualHelper.TryGetChild(listView, out DockPanel dockPanel)) return;

            if (!(listView.View is GridView gv)) return;

            // Two or more columns are needed. Only the first two are adjusted.
            if (gv.Columns.Count <= 1) return;

            var column1 = gv.Columns[0];
            var column2 = gv.Columns[1];

            double width1 = dockPanel.ActualWidth;

            // Calc new width of 2nd Column
            double width = (Math.Floor(width1 - 0));

            // set width of 1st column
            if (column1.ActualWidth >= width)
            {
                // When the first column fills the panel, both columns take the full, floored panel
                // width.
                column1.Width = width;
                column2.Width = width;
            }
            else
            {
                // Otherwise the second column takes what is left: panel 500.7 and first column 150
                // give 350.7.
                column2.Width = width1 - 0 - column1.ActualWidth;
            }
        }

        private void DateTimeControlInfoButton_OnClick(object sender, RoutedEventArgs e)
        {
            DMFUtilities.FileHelper.OpenWebPageInBrowser("https://support.example/link/support/aboutDateTimeControl/");
        }
        /// <summary>
        /// Scrolls the field's row into view and focuses its editor. Any failure is logged as a
        /// warning and not rethrown.
        /// </summary>
        public void FocusField(ISPField field)
        {
            try
            {
                int focusIndex = 0;
                ItemsControl itemsControl = this.FieldsItemControl;
                foreach (var item in itemsControl.Items)
                {
                    // Matched on exact, case-sensitive internal name. If nothing matches, the
                    // index ends at Items.Count, no container is found, and nothing happens.
                    if (((FieldValue)item).Field.InternalName == field.InternalName)
                        break;
                    focusIndex++;
                }

                // Null when the row's container has not been generated, for example under
                // virtualization. In that case nothing is scrolled or focused.
                FrameworkElement fe = itemsControl.ItemContainerGenerator.ContainerFromIndex(focusIndex) as FrameworkElement;

                if (fe != null)
                {
                    // With logical scrolling, offsets count items, so the item index can be used
                    // directly as the offset.
                    if (ScrollViewer.GetCanContentScroll(itemsControl))
                    {
                        IScrollInfo iScrollInfo = VisualTreeHelper.GetParent(fe) as IScrollInfo;
                        if (iScrollInfo != null)
                        {
                            if ((iScrollInfo as StackPanel) != null && ((StackPanel)iScrollInfo).Orientation == Orientation.Horizontal 
                                 ||
                                 (iScrollInfo as VirtualizingStackPanel) != null && ((VirtualizingStackPanel)iScrollInfo).Orientation == Orientation.Horizontal)
                                iScrollInfo.SetHorizontalOffset(focusIndex);
                            else
                                iScrollInfo.SetVerticalOffset(focusIndex);
                        }
                    }
                    else
                    {
                        // The bounds are widened to the viewport size so BringIntoView centres the
                        // row. For example, a viewport 300 high and a row 40 high inflate by 130
                        // on each side.
                        Rect bounds = new Rect(new Point(), fe.RenderSize);
                        FrameworkElement element = fe;
                        do
                        {
                            element = VisualTreeHelper.GetParent(element) as FrameworkElement;
                        } while (element != null && element != itemsControl && !(element is ScrollContentPresenter));
                        if (element != null)
                        {
                            bounds.Inflate(Math.Max((element.ActualWidth - bounds.Width) / 2, 0), Math.Max((element.ActualHeight - bounds.Height) / 2, 0));
                        }
                        fe.BringIntoView(bounds);
                        itemsControl.InvalidateVisual();

                        // A TextBox is preferred for focus. Otherwise the first UserControl is
                        // focused, if any.
                        TextBox textBox = PropertyDiscovery.FindVisualChild<TextBox>(fe);
                        if (textBox != null)
                            textBox.Focus();
                        else
                        {
                            var uc = PropertyDiscovery.FindVisualChild<UserControl>(fe);
                            uc?.Focus();
                        }

                    }
                }
            }
            catch (Exception ex)
            {

                DMFUtilities.Trace.WriteWarning($"Unable to focus the Profiling dialog to the field that did not pass validation{ex}");
            }
        }

        private void TextBox_OnLoaded(object sender, RoutedEventArgs e)
        {
            if (!(sender is TextBox tb)) return;
            // Attached on Loaded and removed on Unloaded so each handler is added and removed in
            // pairs as templates are recycled.
            Validation.AddErrorHandler(tb, HandleValidationError);
        }

        private void TextBox_OnUnloaded(object sender, RoutedEventArgs e)
        {
            if (!(sender is TextBox tb)) return;
            Validation.RemoveErrorHandler(tb, HandleValidationError);
        }

        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            // CallerMemberName supplies the calling member's name when none is passed.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }

}
