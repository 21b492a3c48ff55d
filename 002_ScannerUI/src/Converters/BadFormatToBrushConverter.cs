/*
 * Turns a nullable BadFormatType into a background brush. No value gives transparent. Pink means
 * the flags other than NoBarcode are a non-empty subset of Err, and anything else is light gray.
 * ConvertBack always throws.
 */
using Kim.Common.Infrastructure.Enums;
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace Scanner.UI.Converters
{
    public class BadFormatToBrushConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            BadFormatType? result = value as BadFormatType?;

            if (!result.HasValue)
                return Brushes.Transparent;
            // Clearing NoBarcode first means a value of NoBarcode alone gives r == 0, so it stays
            // light gray.
            var r = result.Value & ~BadFormatType.NoBarcode;
            if (r != 0 && BadFormatType.Err.HasFlag(r))
                return Brushes.Pink;
            return Brushes.LightGray;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
