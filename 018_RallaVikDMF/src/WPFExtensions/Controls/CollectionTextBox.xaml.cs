/*
 * Collects typed strings into the Values collection and shows each value as an item with its own
 * text box in a WrapPanel. Enter or the add button appends the input unless it is blank or already
 * present by ordinal text match. Left and Right move focus between item text boxes, Back and
 * Delete remove the focused item, and Backspace in the empty input removes the last value. The
 * _removeItemOnNextDelete flag is shared by the key, focus, add and property-change handlers.
 * ShowAddButton and ShowClearButton are computed on demand and announced through PropertyChanged.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Input;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions.Controls
{
    
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
    public partial class CollectionTextBox : System.Windows.Controls.UserControl, System.ComponentModel.INotifyPropertyChanged
    {
        /// <summary>
        /// The metadata default is one collection instance held by the registration itself; the
        /// constructor replaces it per control.
        /// </summary>
        public static readonly DependencyProperty ValuesProperty = 
            DependencyProperty.Register(nameof(Values), typeof(ObservableCollection<object>), typeof(CollectionTextBox), new PropertyMetadata(new ObservableCollection<object>()));

        public ObservableCollection<object> Values
        {
            get => (ObservableCollection<object>)GetValue(ValuesProperty);
            set => SetValue(ValuesProperty, value);
        }

        
        public static readonly DependencyProperty AllowMultipleProperty =
            DependencyProperty.Register(nameof(AllowMultiple), typeof(bool), typeof(CollectionTextBox), new PropertyMetadata(true));

        public bool AllowMultiple
        {
            get => (bool)GetValue(AllowMultipleProperty);
            set => SetValue(AllowMultipleProperty, value);
        }

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        public static readonly DependencyProperty InputProperty =
            DependencyProperty.Register(nameof(Input), typeof (string), typeof (CollectionTextBox), new PropertyMetadata(string.Empty));

        public string Input
        {
            get => (string) GetValue(InputProperty);
            // Null is stored as empty only when set through this wrapper, so ShowAddButton and
            // AddNewItem can read Input as text.
            set => SetValue(InputProperty, value ?? string.Empty);
        }

        public static readonly DependencyProperty MinInputLengthProperty =
            DependencyProperty.Register(nameof(MinInputLength), typeof(int), typeof(CollectionTextBox), new PropertyMetadata(0));

        public int MinInputLength
        {
            get => (int) GetValue(MinInputLengthProperty);
            set => SetValue(MinInputLengthProperty, value);
        }

        /// <summary>
        /// The clear button appears only with two or more values; one value is removed through its
        /// own item instead.
        /// </summary>
        public bool ShowClearButton => Values.Count > 1;
        /// <summary>
        /// Example: with MinInputLength 3 and Values holding "abc", input "ab" hides the button
        /// (too short) and "abc" hides it (duplicate).
        /// </summary>
        public bool ShowAddButton => !string.IsNullOrWhiteSpace(Input) && Input.Length >= MinInputLength && !Values.Any(v => v.ToString().Equals(Input, StringComparison.Ordinal));

        public CollectionTextBox()
        {
            // Each control gets its own collection, and setting it here runs OnPropertyChanged,
            // which attaches the CollectionChanged handler to it.
            SetCurrentValue(ValuesProperty, new ObservableCollection<object>());
            InitializeComponent();
        }

        public void ClearAndHideInput()
        {
            Input = string.Empty;
            TextBoxInput.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Matches a value to its index by comparing it with each child's DataContext through
        /// Equals and returns the first match. Returns -1 for a null context, a missing panel or no
        /// match.
        /// </summary>
        private static int GetItemIndex(System.Windows.Controls.Panel panel, object currentItemDataContext)
        {
            if (currentItemDataContext == null)
            {
                return -1;
            }

            if (panel?.Children == null)
            {
                return -1;
            }

            var count = panel.Children.Count;
            for (var i = 0; i < count; i++)
            {
                var element = panel.Children[i] as FrameworkElement;
                if (currentItemDataContext.Equals(element?.DataContext))
                {
                    return i;
                }
            }

            return -1;
        }

        private void FocusOnItem(FrameworkElement currentItem, Func<int, int> mathOperation)
        {
            if (!VisualHelper.TryGetChild<System.Windows.Controls.WrapPanel>(this, out var wrapPanel))
            {
                return;
            }

            var itemIndex = GetItemIndex(wrapPanel, currentItem?.DataContext);
            FocusOnItem(wrapPanel, itemIndex, mathOperation);
        }

        /// <summary>
        /// A negative index means the starting item was not found, so nothing is focused.
        /// </summary>
        private void FocusOnItem(System.Windows.Controls.Panel panel, int index, Func<int, int> mathOperation)
        {
            var count = panel.Children.Count;
            if (count <= 0)
            {
                return;
            }

            if (index < 0)
            {
                return;
            }

            // The new index is clamped to the children. Example: with 3 children, Right from index
            // 2 gives 3, which becomes 2; Left from 0 gives -1, which becomes 0.
            index = mathOperation.Invoke(index);

            if (index >= count)
            {
                index = count - 1;
            }
            if (index < 0)
            {
                index = 0;
            }

            // Containers come from the ItemsControl generator, so the panel index must line up
            // with the item index.
            if (!(ItemsControl.ItemContainerGenerator.ContainerFromIndex(index) is FrameworkElement item))
            {
                return;
            }

            if (VisualHelper.TryGetChild<System.Windows.Controls.TextBox>(item, out var textBox))
            {
                textBox.Focus();
            }
            else
            {
                // A container whose text box is not found yet gets focus later from its Loaded
                // event, but only once the generator reports that containers exist.
                if (ItemsControl.ItemContainerGenerator.Status != System.Windows.Controls.Primitives.GeneratorStatus.ContainersGenerated)
                {
                    return;
                }

                item.Loaded += Container_OnLoaded;
            }
        }

        private void FocusOnNextItem(FrameworkElement currentElement)
        {
            FocusOnItem(currentElement, i => i + 1);
        }

        private void FocusOnPreviousItem(FrameworkElement currentElement)
        {
            FocusOnItem(currentElement, i => i - 1);
        }

        /// <summary>
        /// The index is read before the value is removed, and the identity operation then focuses
        /// whatever item sits at that slot, clamped to the last one.
        /// </summary>
        private void RemoveFocusedItem(object sender)
        {
            if (!VisualHelper.TryGetItemContext(sender, out object itemContext))
            {
                return;
            }

            var itemIndex = VisualHelper.TryGetChild(this, out System.Windows.Controls.WrapPanel wrapPanel) ? 
                GetItemIndex(wrapPanel, itemContext) : 
                -1;

            if (Values.Contains(itemContext))
            {
                Values.Remove(itemContext);
            }

            FocusOnItem(wrapPanel, itemIndex, index => index);
        }

        private void AddNewItem()
        {
            string input = Input;
            if (string.IsNullOrWhiteSpace(input))
            {
                return;
            }

            // Duplicates are compared by ToString with an ordinal match, as in ShowAddButton, and
            // the input is left in place when rejected.
            if (Values.Any(v => v.ToString().Equals(input, StringComparison.Ordinal)))
            {
                return;
            }

            // With AllowMultiple false, the old value is cleared first, so at most one value
            // remains.
            if (Values.Any() && !AllowMultiple)
            {
                Values.Clear();
            }

            Values.Add(input);
            Input = string.Empty;
            // Arming the flag here lets the next Backspace in the now empty input remove the value
            // just added.
            _removeItemOnNextDelete = true;

        }

        private void RemoveLastItem()
        {
            if (Values.Count <= 0)
            {
                return;
            }

            Values.RemoveAt(Values.Count - 1);
        }

        private void FocusOnInputTextBox(bool forceFocus)
        {
            // Without forceFocus, focus already inside the control, such as on an item text box,
            // is left alone.
            if (!forceFocus && IsKeyboardFocusWithin)
            {
                return;
            }

            TextBoxInput.Visibility = Visibility.Visible;
            TextBoxInput.Focus();
            // Puts the caret after any text kept in the input.
            TextBoxInput.CaretIndex = TextBoxInput.Text.Length;
        }

        private void UpdateCollectionHook(DependencyPropertyChangedEventArgs e)
        {
            // Called for every property other than Input, so it filters to Values itself.
            if (e.Property != ValuesProperty)
            {
                return;
            }

            // The handler moves from the old collection to the new one, so replacing Values leaves
            // the earlier collection unsubscribed.
            if (e.OldValue is ObservableCollection<object> oldValue)
            {
                oldValue.CollectionChanged -= Values_OnCollectionChanged;
            }

            if (e.NewValue is ObservableCollection<object> newValue)
            {
                newValue.CollectionChanged += Values_OnCollectionChanged;
            }

            OnPropertyChanged(nameof(ShowClearButton));
        }

        private static void Container_OnLoaded(object sender, RoutedEventArgs e)
        {
            if (!(sender is FrameworkElement container))
            {
                return;
            }

            // The handler removes itself, so it runs once for each container it was attached to.
            container.Loaded -= Container_OnLoaded;

            if (!VisualHelper.TryGetChild(container, out System.Windows.Controls.TextBox textBox))
            {
                return;
            }

            textBox.Focus();
        }

        private void MainBorder_OnGotFocus(object sender, RoutedEventArgs e)
        {
            FocusOnInputTextBox(false);
        }

        private void ItemTextBox_KeyUp(object sender, KeyEventArgs e)
        {
            try
            {
                switch (e.Key)
                {
                    case Key.Left:
                        FocusOnPreviousItem(sender as FrameworkElement);
                        break;
                    case Key.Right:
                        FocusOnNextItem(sender as FrameworkElement);
                        break;
                    case Key.Back:
                    case Key.Delete:
                        RemoveFocusedItem(sender);
                        break;
                }
            }
            catch (Exception ex)
            {
                // This blanket catch and trace will prevent memory dumps in standard users' environment.
                // The trace itself will allow the vendor to get notified (in DMF logs) in case of problems.
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        private void RemoveItem_OnClick(object sender, RoutedEventArgs e)
        {
            try
            {
                e.Handled = true;

                RemoveFocusedItem(sender);
            }
            catch (Exception ex)
            {
                // This blanket catch and trace will prevent memory dumps in standard users' environment.
                // The trace itself will allow the vendor to get notified (in DMF logs) in case of problems.
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        private void TextBoxInput_KeyUp(object sender, KeyEventArgs e)
        {
            try
            {
                switch (e.Key)
                {
                    case Key.Back:
                        // A non-empty input means Back only edited text, so the values are left
                        // alone.
                        if (!string.IsNullOrEmpty(Input))
                        {
                            return;
                        }

                        e.Handled = true;

                        // Two Back presses on empty input are needed after typing: the first only
                        // re-arms the flag, which was cleared when text was entered, and the
                        // second removes the last value. Example: type "a", press Back to clear
                        // it, press Back again to arm, and only the third press removes a value.
                        if (!_removeItemOnNextDelete)
                        {
                            _removeItemOnNextDelete = true;
                        }
                        else
                        {
                            RemoveLastItem();
                        }

                        break;

                    case Key.Return:
                        // Blank input leaves the Return key unhandled, so it keeps its default
                        // behaviour.
                        if (string.IsNullOrWhiteSpace(Input))
                        {
                            return;
                        }

                        AddNewItem();
                        e.Handled = true;
                        break;
                }
            }
            catch (Exception ex)
            {
                // This blanket catch and trace will prevent memory dumps in standard users' environment.
                // The trace itself will allow the vendor to get notified (in DMF logs) in case of problems.
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        private void MainBorder_OnMouseUp(object sender, MouseButtonEventArgs e)
        {
            FocusOnInputTextBox(true);
        }

        /// <summary>
        /// Entering an already empty input arms the flag, so one Backspace removes the last value.
        /// </summary>
        private void TextBoxInput_OnGotFocus(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrEmpty(Input))
            {
                _removeItemOnNextDelete = true;
            }
        }

        /// <summary>
        /// True when the next Backspace in an empty input should remove the last value. It is set
        /// after an add, on focus with empty input, or by the first Back, and it is cleared when
        /// Input becomes non-blank.
        /// </summary>
        private bool _removeItemOnNextDelete;
        private void AddFromInput_OnClick(object sender, RoutedEventArgs e)
        {
            AddNewItem();
        }

        private void Clear_OnClick(object sender, RoutedEventArgs e)
        {
            // Clearing raises CollectionChanged, which refreshes ShowClearButton through
            // Values_OnCollectionChanged.
            Values.Clear();
            Input = string.Empty;
            FocusOnInputTextBox(true);
        }

        /// <summary>
        /// CallerMemberName fills in the caller's name when no name is given, and the calls here
        /// pass the computed property names.
        /// </summary>
        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            if ( e.Property == InputProperty)
            {
                // Only non-blank text clears the flag, so setting Input to empty after an add
                // keeps it armed.
                if (!string.IsNullOrWhiteSpace(e.NewValue?.ToString()))
                {
                    _removeItemOnNextDelete = false;
                }

                // ShowAddButton depends on Input, so it is announced on every change of Input.
                OnPropertyChanged(nameof(ShowAddButton));
                return;
            }

            UpdateCollectionHook(e);
        }

        /// <summary>
        /// Any change to the collection can change Count, so ShowClearButton is announced again.
        /// </summary>
        private void Values_OnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            OnPropertyChanged(nameof(ShowClearButton));
        }
    }
}
