/*
 * Makes the WPFExtensions ControlWidthConverter usable as a WPF multi-value converter through a
 * ProxyObject wrapper. Convert receives all bound values and ConvertBack returns one value per
 * target type, both by forwarding their arguments unchanged to the wrapped instance.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using RallaVik.DMF.WPFExtensions;

namespace RallaVik.DMF.Interop.Controls
{
    public class ControlWidthConverter : ProxyObject, IMultiValueConverter
    {
        #region Constructors

        public ControlWidthConverter()
            : base(new WPFExtensions.ControlWidthConverter())
        {
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Hides the base Object member so the wrapped converter comes back with its concrete type.
        /// </summary>
        protected new WPFExtensions.ControlWidthConverter Object
        {
            get
            {
                return base.Unwrap<WPFExtensions.ControlWidthConverter>();
            }
        }
        #endregion

        #region Public COM Methods

        public object Convert(
           object[] values,
           Type targetType,
           object parameter,
           CultureInfo culture)
        {
            return Object.Convert(values, targetType, parameter, culture);
        }

        public object[] ConvertBack(
           object value,
           Type[] targetTypes,
           object parameter,
           CultureInfo culture)
        {
            return Object.ConvertBack(value, targetTypes, parameter, culture);
        }

        #endregion
    }
}
