/*
 * Makes a WPF single-value converter available through a ProxyObject wrapper. Both conversion
 * directions forward their arguments unchanged to the wrapped WPFExtensions
 * ControlHeightConverter, calling it through its OneWayConverter type.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using RallaVik.DMF.WPFExtensions;

namespace RallaVik.DMF.Interop.Controls
{
    public class ControlHeightConverter : ProxyObject, IValueConverter
    {
        #region Constructors

        public ControlHeightConverter()
            : base(new WPFExtensions.ControlHeightConverter())
        {
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Hides the base Object member so the wrapped converter comes back with its concrete type.
        /// </summary>
        protected new WPFExtensions.ControlHeightConverter Object
        {
            get
            {
                return base.Unwrap<WPFExtensions.ControlHeightConverter>();
            }
        }

        #endregion

        #region Public COM Methods

        public object Convert(
           object value,
           Type targetType,
           object parameter,
           CultureInfo culture)
        {
            // The cast means the call goes through the OneWayConverter type rather than the
            // concrete converter type.
            return ((OneWayConverter)Object).Convert(value, targetType, parameter, culture);
        }

        public object ConvertBack(
           object value,
           Type targetType,
           object parameter,
           CultureInfo culture)
        {
            return ((OneWayConverter)Object).ConvertBack(value, targetType, parameter, culture);
        }

        #endregion
    }
}
