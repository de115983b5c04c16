using System.Globalization;

namespace BrimeRix.ACADLib
{
    public static class NumberExtensions
    {
        /// <summary>The number as the user types it in AutoCAD's dialogs: up to eight decimals, in the current culture.</summary>
        public static string ToACADString(this double value)
        {
            return value.ToString("0.########", CultureInfo.CurrentCulture);
        }
    }
}
