/*
 * Turns an enum value into its text through the GetDescription extension, and passes any other
 * value, null included, through unchanged. ConvertBack throws, so it only fits one-way bindings.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using Kim.Extension;

namespace Scanner.UI.ValueConverters
{
    /// <summary>
    /// The [Description] text of an enum value.
    /// </summary>
    public class DescriptionConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) =>
            value is Enum e ? e.GetDescription() : value;

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) =>
            throw new NotSupportedException();
    }
}
