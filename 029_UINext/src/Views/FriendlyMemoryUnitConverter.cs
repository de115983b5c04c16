/*
 * Turns a byte count into a short text with a binary unit. The largest unit the value reaches is
 * used, from TB down to plain bytes. TB, GB and MB show two decimals, while KB and Bytes show
 * whole numbers.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace UINext.Views
{
    public class FriendlyMemoryUnitConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var bytes = (long)value;
            // Each threshold is 1024 times the next, so 1572864 bytes becomes "1.50 MB".
            if (bytes >= 1099511627776)
            {
                double terabytes = bytes / 1099511627776.0;
                return string.Format("{0:0.00} TB", terabytes);
            } else if (bytes >= 1073741824)
            {
                double gigabytes = bytes / 1073741824.0;
                return string.Format("{0:0.00} GB", gigabytes);
            } else if (bytes >= 1048576)
            {
                double megabytes = bytes / 1048576.0;
                return string.Format("{0:0.00} MB", megabytes);
            } else if (bytes >= 1024)
            {
                // This division is on integers, so 1536 bytes shows as "1 KB" with the remainder
                // dropped.
                var kilobytes = bytes / 1024;
                return string.Format("{0} KB", kilobytes);
            } else
            {
                return string.Format("{0} Bytes", bytes);
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
