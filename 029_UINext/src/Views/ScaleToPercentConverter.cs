/*
 * Converts between a zoom scale factor and its percent text for WPF bindings.
 */
using System;
using System.Windows.Data;

namespace UINext.Views
{
    public class ScaleToPercentConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            var zoom = (double) value;
            // The percent format multiplies by 100 and rounds to a whole number: 1.25 becomes
            // "125%".
            return string.Format("{0:0%}", zoom);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            var text = value as string;

            if (string.IsNullOrWhiteSpace(text))
            {
                // Blank input falls back to a scale of 1.0, that is 100%.
                return 1.0;
            }

            text = text.Replace("%", "");
            double val;
            if (!double.TryParse(text, out val))
            {
                return 1.0;
            }
            // Example: "125%" loses the sign, parses as 125 and returns 1.25; unparseable text
            // returns 1.0.
            return val / 100.0;
        }
    }
}
