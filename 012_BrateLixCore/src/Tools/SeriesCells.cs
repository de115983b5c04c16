using System.Linq;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// Reads cells out of a <see cref="SeriesDto"/>. A cell holds a number ("0.24"), an
    /// error (a NaN value, named in its <c>errors</c> map) or a label; the three
    /// must be told apart, and this class is what does it, once, so the handlers do not
    /// each reinvent it.
    /// </summary>
    public static class SeriesCells
    {
        /// <summary>True when the cell at <paramref name="index"/> holds an error rather than a value.</summary>
        public static bool IsError(SeriesDto series, int index)
        {
            // An out-of-range index or a missing series counts as "not an error" rather than
            // throwing.
            if (series == null || series.Values == null || index < 0 || index >= series.Values.Count)
                return false;
            var value = series.Values[index];
            // A null value is not an error; it is a label cell or an empty cell.
            return value.HasValue && double.IsNaN(value.Value);
        }

        /// <summary>True when the cell at <paramref name="index"/> holds a label rather than a number or an error.</summary>
        public static bool IsText(SeriesDto series, int index)
        {
            return TextAt(series, index) != null;
        }

        /// <summary>The label in the cell at <paramref name="index"/>, or null when the cell holds a number or an error.</summary>
        public static string TextAt(SeriesDto series, int index)
        {
            // A cell is a label only when its number is null and the Text map has an entry for
            // that index. A null value with no entry is neither text nor error.
            if (series == null || series.Values == null || series.Text == null
                || index < 0 || index >= series.Values.Count)
                return null;
            var value = series.Values[index];
            if (value != null)
                return null;
            string text;
            return series.Text.TryGetValue(index, out text) ? text : null;
        }

        /// <summary>The error name in the cell ("NaN" when none is recorded), or null when it holds a value or a label.</summary>
        public static string ErrorAt(SeriesDto series, int index)
        {
            if (!IsError(series, index))
                return null;
            string name;
            // A NaN with no recorded or null name still reports "NaN", so callers never lose an
            // error through a missing map entry.
            return series.Errors != null && series.Errors.TryGetValue(index, out name) && name != null ? name : "NaN";
        }

        /// <summary>The first error in the series, or null when there is none.</summary>
        public static string FirstError(SeriesDto series)
        {
            if (series == null || series.Values == null)
                return null;
            // This is a linear scan that returns the earliest error by index.
            for (int i = 0; i < series.Values.Count; i++)
            {
                var name = ErrorAt(series, i);
                if (name != null)
                    return name;
            }
            return null;
        }
    }
}
