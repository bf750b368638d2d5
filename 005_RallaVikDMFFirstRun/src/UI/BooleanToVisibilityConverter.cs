namespace RallaVik.DMF.FirstRun.UI
{
    using System;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Data;

    /// <summary>
    /// A simple value converter from boolean to Visibility. The visibility can be optionally reversed or switched between hidden and collapsed.
    /// </summary>
    /// <seealso cref="System.Windows.Data.IValueConverter" />
    /// <seealso cref="System.Windows.Data.IValueConverter" />
    public sealed class BooleanToVisibilityConverter : IValueConverter
    {
        /// <summary>
        /// Gets or sets a value indicating whether the conversion from boolean to visibility will be reversed.
        /// </summary>
        /// <value>
        /// <c>true</c> if the conversion should be reversed otherwise, <c>false</c>.
        /// </value>
        public bool IsReversed { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether to use hidden or collapsed if visibility is to be hidden.
        /// </summary>
        public bool UseHidden { get; set; }

        /// <summary>
        /// Converts a value.
        /// </summary>
        /// <param name="value">The value produced by the binding source.</param>
        /// <param name="targetType">The type of the binding target property.</param>
        /// <param name="parameter">The converter parameter to use.</param>
        /// <param name="culture">The culture to use in the converter.</param>
        /// <returns>
        /// A converted value. If the method returns <see langword="null" />, the valid null value is used.
        /// </returns>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // With the invariant culture, null reads as false, the strings "True" and "False"
            // parse, and any nonzero number is true. Other strings throw FormatException.
            var isVisible = System.Convert.ToBoolean(value, CultureInfo.InvariantCulture);
            if (IsReversed)
            {
                isVisible = !isVisible;
            }

            if (isVisible)
            {
                return Visibility.Visible;
            }

            // Hidden keeps the element's layout space, while Collapsed releases it. For example,
            // with IsReversed and UseHidden both set, an input of true gives Hidden and false
            // gives Visible.
            return UseHidden ? Visibility.Hidden : Visibility.Collapsed;
        }

        /// <summary>
        /// Converts a value.
        /// </summary>
        /// <param name="value">The value that is produced by the binding target.</param>
        /// <param name="targetType">The type to convert to.</param>
        /// <param name="parameter">The converter parameter to use.</param>
        /// <param name="culture">The culture to use in the converter.</param>
        /// <returns>
        /// A converted value. If the method returns <see langword="null" />, the valid null value is used.
        /// </returns>
        /// <exception cref="System.NotSupportedException"></exception>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Only one-way bindings are supported.
            throw new NotSupportedException();
        }
    }
}
