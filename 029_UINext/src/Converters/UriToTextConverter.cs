/*
 * Two-way binding converter between a Uri and its text: a null Uri shows as an empty string, and
 * text that is not a well-formed absolute URI converts back to null.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace UINext.Converters
{
    public class UriToTextConverter: IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            System.Uri intendedDomain = (System.Uri)value;
            if (intendedDomain == null)
            {
                return "";
            }
            return intendedDomain.ToString();
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            string uriAsText = (string)value;
            // Relative text such as "docs/a.html" fails this absolute check, so it also binds back
            // as null.
            if (System.Uri.IsWellFormedUriString(uriAsText, UriKind.Absolute))
            {
                return new System.Uri(uriAsText);
            }
            else
            {
                return null;
            }
        }
    }
}
