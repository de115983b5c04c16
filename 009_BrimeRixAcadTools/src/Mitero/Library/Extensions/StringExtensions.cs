using System.Globalization;

namespace Mitero.Library.Extensions
{
    public static class StringExtensions
    {
        /// <summary>
        /// Reads a number written with either a decimal point or a decimal comma; a text that is no
        /// number throws FormatException.
        /// </summary>
        public static double ToDouble(this string text)
        {
            return double.Parse(text.Trim().Replace(',', '.'), NumberStyles.Float, CultureInfo.InvariantCulture);
        }
    }
}
