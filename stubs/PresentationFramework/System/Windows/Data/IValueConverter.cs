// Stand-in for System.Windows.Data.IValueConverter (PresentationFramework, absent in Mono): the interface of 018's
// OneWayConverter, so SearchResultConverter, which the Excel export of search results formats each cell with, loads; see the .csproj.
using System.Globalization;

namespace System.Windows.Data
{
    public interface IValueConverter
    {
        object Convert(object value, Type targetType, object parameter, CultureInfo culture);

        object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture);
    }
}
