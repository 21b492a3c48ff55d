using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Scanner.UI.ValueConverters
{
    /// <summary>
    /// Visible when the value is set (a string, when not empty), else collapsed.
    /// </summary>
    public class NullToVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) =>
            value == null || value is string text && text.Length == 0 ? Visibility.Collapsed : Visibility.Visible;

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) =>
            throw new NotSupportedException();
    }
}
