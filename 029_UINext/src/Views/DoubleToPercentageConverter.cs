using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace UINext.Views
{
    /// <summary>Implements the DoubleToPercentageConverter class. </summary>
    /// <remarks>This converter encapsulates number 
    /// conversions between real numbers and percentage strings.</remarks>
    internal sealed class DoubleToPercentageConverter : IValueConverter
    {
        /// <summary>
        /// No sign, exponent or currency symbol is accepted, so a negative percentage such as "-5%"
        /// fails to parse and gives UnsetValue.
        /// </summary>
        private const NumberStyles NumberStyle = NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands;

        /// <summary>
        /// The standard "P" format multiplies by 100 and uses the culture's percent pattern, for
        /// example 0.125 shows as "12.50 %" in the invariant culture.
        /// </summary>
        private const string PercentageFormat = "P";
        
        /// <summary>Converts a number to a string formatted as a percentage. </summary>
        /// <param name="value">The number to convert to a percentage string.</param>
        /// <param name="targetType">The target string type.</param>
        /// <param name="parameter">An optional parameter used to customize the string 
        /// conversion.</param>
        /// <param name="culture">The culture info used to format the output percentage 
        /// string.</param>
        /// <returns>
        /// The number represented as a formatted percentage string value.
        /// </returns>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null)
            {
                return DependencyProperty.UnsetValue;
            }

            if (targetType == null)
            {
                return DependencyProperty.UnsetValue;
            }

            // Only a boxed double is formatted; floats, decimals and ints give UnsetValue, and so
            // do NaN and infinities.
            if (value is double)
            {
                var number = (double) value;

                if (!double.IsNaN(number) && !double.IsInfinity(number))
                {
                    if (targetType == typeof (string) || targetType == typeof (object))
                    {
                        return number.ToString(PercentageFormat, culture);
                    }
                }
            }

            return DependencyProperty.UnsetValue;
        }

        /// <summary>
        /// Converts a percentage to a real number value.
        /// </summary>
        /// <param name="value">The percentage string value to convert to a real number.</param>
        /// <param name="targetType">The target number type.</param>
        /// <param name="parameter">An optional parameter used to customize the number conversion.
        /// </param>
        /// <param name="culture">The culture info used to parse the input number string.</param>
        /// <returns>
        /// A real number that represents the percentage input string value.
        /// </returns>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null)
            {
                return DependencyProperty.UnsetValue;
            }

            if (targetType == null || targetType != typeof (double))
            {
                return DependencyProperty.UnsetValue;
            }

            var text = value as string;
            if (text != null)
            {
                text = text.Trim();

                // Only one trailing percent sign is removed, after trimming, so "12.5 %" and
                // "12.5" both parse, and 12.5 is returned as 0.125.
                if (text.EndsWith("%"))
                {
                    text = text.Remove(text.Length - 1);
                }

                double number;
                // Parsing uses the binding culture, so the decimal and group separators must match
                // it; "1,5" is 1.5 in a culture that uses a comma decimal.
                if (double.TryParse(text, NumberStyle, culture, out number))
                {
                    return (number/100);
                }
            }

            return DependencyProperty.UnsetValue;
        }
    }
}
