namespace RallaVik.DMF.WPFExtensions.Controls
{
    using System;
    using System.ComponentModel;
    using System.Globalization;
    using System.Runtime.CompilerServices;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;

    using Fluent;

    using RallaVik.DMF.WPFExtensions.Utilities;

    using RallaVik.SharePoint.Types.Utilities;

    /// <summary>
    /// Interaction logic for DateTimeControl.xaml.
    /// </summary>
    public partial class DateTimeControl : INotifyPropertyChanged
    {
        #region Dependecy Property

        /// <summary>
        /// Holds a handler rather than a routed event. It is invoked from
        /// DatePickerOnCalendarClosed only when the calendar changed the value.
        /// </summary>
        private static readonly DependencyProperty s_calendarDateChangedEventProperty =
            DependencyProperty.Register(
                "CalendarDateChangedEvent",
                typeof(RoutedEventHandler),
                typeof(DateTimeControl));

        /// <summary>
        /// The default is 0, which the getter treats as the current culture. A zero or negative
        /// value set from code is replaced with the current culture's LCID.
        /// </summary>
        private static readonly DependencyProperty s_toStringCultureInfoLcidProperty =
            DependencyProperty.Register(
                "ToStringCultureInfoLcid",
                typeof(int),
                typeof(DateTimeControl));

        private static readonly DependencyProperty DateAndTimeProperty =
            DependencyProperty.Register(
                "DateAndTime",
                typeof(bool),
                typeof(DateTimeControl),
                new PropertyMetadata(false));

        private static readonly DependencyProperty ISO8601ValueProperty =
            DependencyProperty.Register(
                "ISO8601Value",
                typeof(string),
                typeof(DateTimeControl),
                new PropertyMetadata(string.Empty));

        private static readonly DependencyProperty s_dateProperty =
            DependencyProperty.Register(
                "DateValue",
                typeof(DateTime?),
                typeof(DateTimeControl),
                new PropertyMetadata(null));

        private static readonly DependencyProperty TimeZoneKindProperty =
            DependencyProperty.Register(
                "TimeZoneKind",
                typeof(DateTimeKind),
                typeof(DateTimeControl),
                new PropertyMetadata(DateTimeKind.Unspecified));

        private static readonly DependencyProperty s_inputRadiusProperty =
            DependencyProperty.Register(
                "InputRadius",
                typeof(double),
                typeof(DateTimeControl),
                new PropertyMetadata(0.0));

        private static readonly DependencyProperty s_checkBoxVisibilityProperty =
            DependencyProperty.Register(
                "CheckBoxVisibility",
                typeof(Visibility),
                typeof(DateTimeControl),
                new PropertyMetadata(Visibility.Visible));

        private static readonly DependencyProperty IsDateSelectedProperty =
            DependencyProperty.Register(
                "IsDateSelected",
                typeof(bool),
                typeof(DateTimeControl),
                new PropertyMetadata(false));

        private static readonly DependencyProperty s_timeVisibilityProperty =
            DependencyProperty.Register(
                "TimeVisibility",
                typeof(Visibility),
                typeof(DateTimeControl),
                new PropertyMetadata(Visibility.Visible));

        #endregion

        #region Private Fields

        /// <summary>
        /// Last non-null date. It is restored when the checkbox is ticked again, and its time of
        /// day is carried into dates typed as text without a time.
        /// </summary>
        private DateTime? _prevDateValue;

        private string _dateValueText;

        /// <summary>
        /// True while DatePropertyChanged sets IsDateSelected itself, so that ToggleCheckbox does
        /// not clear or restore the value in response.
        /// </summary>
        private bool _settingDateSelected;

        /// <summary>
        /// Value captured when the calendar opens, so closing it can tell whether a new date was
        /// picked.
        /// </summary>
        private DateTime? _calenderOpenDateTimeValue;

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets CalendarDateChanged.
        /// </summary>
        public RoutedEventHandler CalendarDateChangedEvent
        {
            get => (RoutedEventHandler)this.GetValue(s_calendarDateChangedEventProperty);

            set => this.SetValue(s_calendarDateChangedEventProperty, value);
        }

        /// <summary>
        /// Gets or sets ToStringCultureInfo.
        /// </summary>
        public int ToStringCultureInfoLcid
        {
            get
            {
                int i = (int)this.GetValue(s_toStringCultureInfoLcidProperty);

                return i > 0 ? i : CultureInfo.CurrentCulture.LCID;
            }

            set => this.SetValue(s_toStringCultureInfoLcidProperty, value <= 0 ? CultureInfo.CurrentCulture.LCID : value);
        }

        /// <summary>
        /// useUserOverride is false, so the patterns are the culture's defaults, unaffected by the
        /// user's regional customisations. A new instance is built on every access.
        /// </summary>
        private CultureInfo ToStringCultureInfo => new CultureInfo(this.ToStringCultureInfoLcid, false);

        /// <summary>
        /// Gets or sets the format of the control which includes a time.
        /// </summary>
        public bool DateAndTime
        {
            get => (bool)this.GetValue(DateAndTimeProperty);

            set => this.SetValue(DateAndTimeProperty, value);
        }

        /// <summary>
        /// Gets or sets the value of ISO8601.
        /// </summary>
        public string ISO8601Value
        {
            get => (string)this.GetValue(ISO8601ValueProperty) ?? string.Empty;

            set => this.SetValue(ISO8601ValueProperty, value ?? string.Empty);
        }

        /// <summary>
        /// Gets or sets the current value as a date time.
        /// </summary>
        public DateTime? DateValue
        {
            get => (DateTime?)this.GetValue(s_dateProperty);

            // Relabels the Kind to TimeZoneKind. Bindings bypass this setter, so
            // DatePropertyChanged repeats the relabelling.
            set => this.SetValue(s_dateProperty, this.EnsureDateTimeKind(value));
        }

        /// <summary>
        /// Gets or sets the current value as a date time string.
        /// </summary>
        public string DateValueText
        {
            get => string.IsNullOrWhiteSpace(this._dateValueText) ? string.Empty : this._dateValueText;

            set
            {
                // Blank or whitespace text clears the date and unticks nothing by itself;
                // ClearDateValue remembers the old value.
                if (string.IsNullOrWhiteSpace(value))
                {
                    this._dateValueText = string.Empty;
                    this.ClearDateValue();
                    this.OnPropertyChanged("DateValueWarningVisibility");
                    this.OnPropertyChanged("IsDateSelected");
                    return;
                }

                this._dateValueText = value;

                // Parsing only succeeds when the text matches exactly what DateTimeToString would
                // produce, so partial or differently formatted input leaves DateValue null.
                if (this.TryParseDateStringValue(value, out DateTime pDate))
                {
                    if (!this.DateAndTime && this._prevDateValue.HasValue)
                    {
                        // A date typed without a time keeps the non-midnight time of the previous
                        // value, and milliseconds are dropped. For example, a previous time of
                        // 14:30:15.250 makes the typed date 14:30:15. A typed time is kept.
                        if (this._prevDateValue.Value.TimeOfDay != TimeSpan.Zero)
                        {
                            TimeSpan time = this._prevDateValue.Value.TimeOfDay;
                            pDate = new DateTime(pDate.Year, pDate.Month, pDate.Day, time.Hours, time.Minutes, time.Seconds);
                        }
                    }
                    
                    this.DateValue = pDate;
                }
                else
                {
                    // The text is kept as typed while the value is cleared, which makes the format
                    // warning visible.
                    this.DateValue = null;
                }

                this.OnPropertyChanged("DateValueWarningVisibility");
                this.OnPropertyChanged("IsDateSelected");
            }
        }

        /// <summary>
        /// Gets or sets TimeZoneKind
        /// This sets the expectation of TextBox text values being entered and displayed.
        /// </summary>
        public DateTimeKind TimeZoneKind
        {
            get => (DateTimeKind)this.GetValue(TimeZoneKindProperty);

            set => this.SetValue(TimeZoneKindProperty, value);
        }

        /// <summary>
        /// Local maps to AssumeLocal, Utc maps to AssumeUniversal with AdjustToUniversal, and
        /// Unspecified adds nothing beyond AllowWhiteSpaces.
        /// </summary>
        private DateTimeStyles TextBoxParseDateTimeStyle
        {
            get
            {
                DateTimeStyles result = DateTimeStyles.AllowWhiteSpaces;
                switch (this.TimeZoneKind)
                {
                    case DateTimeKind.Local:
                        result |= System.Globalization.DateTimeStyles.AssumeLocal;
                        break;
                    case DateTimeKind.Utc:
                        result |= System.Globalization.DateTimeStyles.AssumeUniversal | System.Globalization.DateTimeStyles.AdjustToUniversal;
                        break;
                    case DateTimeKind.Unspecified:
                        break;
                }

                return result;
            }
        }

        /// <summary>
        /// Gets the format of the control.
        /// </summary>
        public string DateValueFormat => this.ToStringCultureInfo.DateTimeFormat.ShortDatePattern;

        /// <summary>
        /// Gets the warning of the control.
        /// </summary>
        public string DateValueFormatWarning => $"* {System.Windows.Application.Current.Resources["_DMF_DateFormat"]} {this.DateValueFormat}";

        /// <summary>
        /// Gets today.
        /// </summary>
        public string TodayText => System.Windows.Application.Current.Resources["_DMF_Today"]?.ToString() ?? "Today";

        /// <summary>
        /// Gets a value indicating whether the warning is visable.
        /// </summary>
        public Visibility DateValueWarningVisibility
        {
            // Collapsed for empty text. Otherwise it is visible whenever the text differs from the
            // formatted value, including when the value is null because parsing failed.
            get
            {
                if (string.IsNullOrEmpty(this.DateValueText))
                {
                    return Visibility.Collapsed;
                }

                return
                    !this.DateTimeToString(this.DateValue)
                         .Equals(this.DateValueText, StringComparison.OrdinalIgnoreCase)
                        ? Visibility.Visible
                        : Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Gets or sets the inputRadious.
        /// </summary>
        public double InputRadius
        {
            get => (double)this.GetValue(s_inputRadiusProperty);

            set => this.SetValue(s_inputRadiusProperty, value);
        }

        /// <summary>
        /// The setter raises its notifications only for assignments from code. Binding and style
        /// changes are handled in the OnPropertyChanged override.
        /// </summary>
        public Visibility CheckBoxVisibility
        {
            get => (Visibility)this.GetValue(s_checkBoxVisibilityProperty);

            set
            {
                this.SetValue(s_checkBoxVisibilityProperty, value);
                this.OnPropertyChanged("CheckBoxVisibility");
                this.OnPropertyChanged("InputColumnIndex");
                this.OnPropertyChanged("InputColumnSpan");
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether dateis selected.
        /// </summary>
        public bool IsDateSelected
        {
            get => (bool)this.GetValue(IsDateSelectedProperty);

            set => this.SetValue(IsDateSelectedProperty, value);
        }

        /// <summary>
        /// Gives internal code the key for bindings or value checks without making the registration
        /// public.
        /// </summary>
        internal DependencyProperty IsDateSelectedDependencyProperty
        {
            get => IsDateSelectedProperty;
        }

        public Visibility TimeVisibility
        {
            get => (Visibility)this.GetValue(s_timeVisibilityProperty);

            set
            {
                this.SetValue(s_timeVisibilityProperty, value);
                this.OnPropertyChanged("TimeVisibility");
            }
        }

        /// <summary>
        /// Column 0 with span 2 when the checkbox is collapsed, so the input takes both columns.
        /// Otherwise it takes column 1 with span 1.
        /// </summary>
        public double InputColumnIndex
        {
            get => this.CheckBoxVisibility == Visibility.Collapsed ? 0 : 1;
        }

        public double InputColumnSpan
        {
            get => this.CheckBoxVisibility == Visibility.Collapsed ? 2 : 1;
        }

        #endregion

        #region Public Methods

        public DateTimeControl()
        {
            this.InitializeComponent();
            // The control starts with no date and the checkbox unticked.
            this.DatePicker.SelectedDate = null;
        }
        #endregion

        #region Static Methods
        /// <summary>
        /// Hides the picker's own text box so typing goes only through InputTextBox. A missing
        /// template part or any exception is logged and leaves the picker unchanged.
        /// </summary>
        private static void InitDatePickerTextBox(Control picker)
        {
            try
            {
                if (picker == null)
                {
                    return;
                }

                // This is undocumented against datepicker.
                // To set the textbox associated with the actual picker.
                // PART_TextBox is the name specified in the Generic.xaml of the datepicker
                // Only way to find this out is to open the dotPeek and open the Generic.xaml of the datepicker.
                // http://www.jetbrains.com/decompiler/
                // This should have been a bit better document then this.
                // I had to tweek the Generic.xaml to keep the default style,
                // set the visibility to collapsed so that the real texbox in the tweeked control was not visible.
                // really did not need the tweeked control for this but let it stay.
                if (!(picker.Template.FindName("PART_TextBox", picker) is DatePickerTextBox dateTextBox))
                {
                    // Probably could happen.
                    return;
                }

                dateTextBox.Visibility = Visibility.Collapsed;
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError(e);
            }
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// The formatted result is compared back to the input. A date-only entry fails when
        /// DateAndTime adds a time to the pattern, and so does text whose digits lack leading zeros
        /// the pattern requires.
        /// </summary>
        private bool TryParseDateStringValue(string value, out DateTime result)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                result = DateTime.MinValue;
                return false;
            }

            if (!DateTime.TryParse(value, this.ToStringCultureInfo, this.TextBoxParseDateTimeStyle, out result))
            {
                return false;
            }

            // SpecifyKind only relabels the value; the clock time is not shifted.
            result = DateTime.SpecifyKind(result, this.TimeZoneKind);

            return this.DateTimeToString(result).Equals(value, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Null stays null. A value with a different Kind keeps its ticks and only gets
        /// TimeZoneKind as its label.
        /// </summary>
        private DateTime? EnsureDateTimeKind(DateTime? value)
        {
            if (!value.HasValue)
            {
                return null;
            }

            return value.Value.Kind == this.TimeZoneKind ? value : DateTime.SpecifyKind(value.Value, this.TimeZoneKind);
        }

        private string DateTimeToString(DateTime? value)
        {
            CultureInfo ci = this.ToStringCultureInfo;

            // Need to use the correct formatting dependent on the culture.
            string showDatePattern = ci.DateTimeFormat.ShortDatePattern;
            string showTimePattern = ci.DateTimeFormat.ShortTimePattern;
            // The date and time patterns are joined with a single space. Typed text must use that
            // same separator to pass the round-trip check.
            string showDateTimePattern = this.DateAndTime ? showDatePattern + " " + showTimePattern : showDatePattern;

            return value?.ToString(showDateTimePattern, ci) ?? string.Empty;
        }

        /// <summary>
        /// If there is no value, only the text is reset. Otherwise the value is cleared first and
        /// then remembered in _prevDateValue, so a later tick can bring it back.
        /// </summary>
        internal void ClearDateValue()
        {
            if (!this.DateValue.HasValue)
            {
                this._dateValueText = string.Empty;
                this.OnPropertyChanged("DateValueText");
                this.OnPropertyChanged("IsDateSelected");
                this.OnPropertyChanged("DateValueWarningVisibility");
                return;
            }

            DateTime? prevDateTime = this.DateValue;
            this.DateValue = null;
            this._dateValueText = string.Empty;
            this._prevDateValue = prevDateTime;
            this.OnPropertyChanged("DateValueText");
            this.OnPropertyChanged("DateValueWarningVisibility");
        }

        /// <summary>
        /// Runs on every IsDateSelected change. Unticking clears the date; ticking without a date
        /// restores the previous date, or the current local time if there never was one.
        /// </summary>
        private void ToggleCheckbox()
        {
            try
            {
                if (this._settingDateSelected)
                {
                    return;
                }

                if (!this.IsDateSelected)
                {
                    this.ClearDateValue();
                    return;
                }

                if (!this._prevDateValue.HasValue)
                {
                    this._prevDateValue = DateTime.Now;
                }

                if (this.DateValue == null)
                {
                    this.DateValue = this._prevDateValue;
                    return;
                }   

                this.OnPropertyChanged("DateValueText");
                this.OnPropertyChanged("IsDateSelected");
                this.OnPropertyChanged("DateValueWarningVisibility");
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        private void DatePicker_Loaded(object sender, RoutedEventArgs e)
        {
            InitDatePickerTextBox(sender as Control);
            this.DatePicker.CalendarOpened += this.DatePickerOnCalendarOpened;
            this.DatePicker.CalendarClosed += this.DatePickerOnCalendarClosed;
        }

        private void DatePickerOnCalendarOpened(object sender, RoutedEventArgs e)
        {
            this._calenderOpenDateTimeValue = this.DateValue;
        }

        private void DatePickerOnCalendarClosed(object sender, RoutedEventArgs e)
        {
            // There is no showing the entire text in a textbox.
            // Where do you think you are ...
            this.InputTextBox.CaretIndex = this.InputTextBox.Text.Length;
            // Moves the caret to the end and scrolls there, so the end of a long value stays in
            // view after the calendar closes.
            System.Windows.Rect rect = this.InputTextBox.GetRectFromCharacterIndex(this.InputTextBox.CaretIndex);
            this.InputTextBox.ScrollToHorizontalOffset(rect.Right);
            this.InputTextBox.Focus();

            // DateTime equality compares ticks only, so a change of Kind alone does not count as a
            // new date.
            if (this._calenderOpenDateTimeValue == this.DateValue)
            {
                return;
            }
            
            this._calenderOpenDateTimeValue = this.DateValue;
            this.CalendarDateChangedEvent?.Invoke(this, e);
        }
        /// <summary>
        /// Todays Click.
        /// </summary>
        /// <param name="sender">The Button.</param>
        /// <param name="e">The EventArgs.</param>
        private void TodayButton_OnClick(object sender, RoutedEventArgs e)
        {
            // Sets the current local date and time, not midnight. The DateValue setter applies
            // TimeZoneKind, and closing the drop-down runs the calendar-closed handling.
            this.DateValue = DateTime.Now;
            this.DatePicker.IsDropDownOpen = false;
        }

        private void FluentTextBox_OnLoaded(object sender, RoutedEventArgs e)
        {
            // Hide Fluent.TextBox ContextMenu and Icon
            var textbox = sender as Fluent.TextBox;
            if (textbox == null)
            {
                return;
            }

            // When no StackPanel is found, the text box is left as it is.
            if (!VisualHelper.TryGetSelfOrChild(textbox, out StackPanel targetItem))
            {
                return;                
            }

            targetItem.Visibility = Visibility.Collapsed;
        }

        #endregion

        #region Method Overrides

        /// <summary>
        /// Dependency property changes from any source arrive here, which is why the date, ISO and
        /// checkbox logic runs here rather than in the CLR setters.
        /// </summary>
        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            if (e.Property == s_dateProperty)
            {
                this.DatePropertyChanged();
                return;
            }

            if (e.Property == ISO8601ValueProperty)
            {
                this.ISO8601ValuePropertyChanged();
                return;
            }

            if (e.Property == IsDateSelectedProperty)
            {
                this.ToggleCheckbox();
                return;
            }

            // Only notifications are raised here; the stored text is not reformatted until
            // DateValue changes.
            if (e.Property == s_toStringCultureInfoLcidProperty)
            {
                this.OnPropertyChanged("DateValueText");
                this.OnPropertyChanged("DateValueFormat");
                this.OnPropertyChanged("DateValueFormatWarning");
            }

            if (e.Property == s_checkBoxVisibilityProperty)
            {
                this.OnPropertyChanged("InputColumnIndex");
                this.OnPropertyChanged("InputColumnSpan");
            }
        }

        /// <summary>
        /// Assigning DateValue inside this method re-enters it once. On that second pass the Kind
        /// already matches, so the work is not repeated.
        /// </summary>
        private void DatePropertyChanged()
        {
            DateTime? pDate = this.DateValue;

            if (pDate.HasValue && pDate.Value.Kind != this.TimeZoneKind)
            {
                pDate = this.EnsureDateTimeKind(pDate);
                this.DateValue = pDate;
            }

            if (pDate.HasValue)
            {
                // Each non-null value becomes the remembered previous value, and the text is
                // rewritten in the culture's pattern.
                this._prevDateValue = pDate;
                this._dateValueText = this.DateTimeToString(pDate);
                this.OnPropertyChanged("DateValueText");
            }

            bool isDateSelected = pDate.HasValue;
            if (this.IsDateSelected != isDateSelected)
            {
                this._settingDateSelected = true;
                this.IsDateSelected = true;
                this._settingDateSelected = false;
            }

            // ISO8601Value is only written when it differs, so ISO8601ValuePropertyChanged sees an
            // equal string and returns without setting DateValue again.
            string isoValue = this.DateValue?.ToRoundtripISO8601String() ?? string.Empty;
            if (!isoValue.Equals(this.ISO8601Value))
            {
                this.ISO8601Value = isoValue;
                this.OnPropertyChanged("ISO8601Value");
            }

            this.OnPropertyChanged("IsDateSelected");
            this.OnPropertyChanged("DateValueWarningVisibility");
        }

        /// <summary>
        /// Inbound ISO value. Blank or unparsable text clears the date. Parsing uses the current
        /// culture; a UTC marker keeps its clock time unless TimeZoneKind is Local, and DateValue
        /// then applies TimeZoneKind.
        /// </summary>
        private void ISO8601ValuePropertyChanged()
        {
            string isoValue = this.ISO8601Value;

            string currentIsoValue = this.DateValue?.ToRoundtripISO8601String() ?? string.Empty;
            if (currentIsoValue.Equals(isoValue))
            {
                return;
            }

            this._dateValueText = string.IsNullOrWhiteSpace(isoValue) ? string.Empty : this.DateTimeToString(this.DateValue);

            if (!(!string.IsNullOrWhiteSpace(isoValue) && DateTime.TryParse(isoValue, CultureInfo.CurrentCulture, this.TimeZoneKind == DateTimeKind.Local ? DateTimeStyles.None : DateTimeStyles.RoundtripKind, out DateTime pDate)))
            {
                this.DateValue = null;
                return;
            }

            this.DateValue = pDate;
        }
        #endregion

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
    }
}
