/*
 * Inverse bool-to-Visibility converter for WPF bindings: true and null both give Collapsed, and
 * only false gives Visible. Because ProvideValue returns the instance itself, XAML can use it
 * inline as a markup extension without a resource entry.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Markup;

namespace UINext.Views.ValueConverters
{
    public class BoolToBackwardsVisibleOrCollapsedConverter : MarkupExtension, IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // A value that is neither a bool nor null makes this cast throw InvalidCastException.
            bool? b = (bool?)value;
            if (b == null) return Visibility.Collapsed;

            if (b == true) return Visibility.Collapsed;

            return Visibility.Visible;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return this;
        }
    }
}
