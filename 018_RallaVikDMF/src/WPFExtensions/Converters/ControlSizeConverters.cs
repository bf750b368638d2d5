using System;
using System.Globalization;
using System.Linq;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// The height left for a control: the bound height less the number given as parameter (never below zero).
    /// </summary>
    public class ControlHeightConverter : OneWayConverter
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            double height = System.Convert.ToDouble(value, culture);
            double margin = parameter == null ? 0 : System.Convert.ToDouble(parameter, CultureInfo.InvariantCulture);
            return Math.Max(0, height - margin);
        }
    }

    /// <summary>
    /// The width left for a control: the first bound width less the other bound widths and the number given as
    /// parameter (never below zero).
    /// </summary>
    public class ControlWidthConverter : OneWayMultiConverter
    {
        public override object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            var widths = values.Select(v => v is double d && !double.IsNaN(d) ? d : 0).ToList();
            double margin = parameter == null ? 0 : System.Convert.ToDouble(parameter, CultureInfo.InvariantCulture);
            return widths.Count == 0 ? 0 : Math.Max(0, widths[0] - widths.Skip(1).Sum() - margin);
        }
    }
}
