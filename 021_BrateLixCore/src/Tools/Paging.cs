using System.Collections.Generic;
using System.Linq;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// Bounds how many items a tool returns at once: a default page size of 200, a hard cap of 1000,
    /// and an offset so callers can page through large collections.
    /// </summary>
    public static class Paging
    {
        /// <summary>The page size used when the caller does not specify one.</summary>
        public const int DefaultLimit = 200;

        /// <summary>The largest page size a caller can request; larger values are clamped down to this.</summary>
        public const int MaxLimit = 1000;

        /// <summary>
        /// Applies an offset and limit to <paramref name="list"/>, reporting the unsliced length through <paramref name="total"/>.
        /// </summary>
        /// <param name="list">The collection to page through.</param>
        /// <param name="limit">The requested page size; non-positive becomes <see cref="DefaultLimit"/>, values above <see cref="MaxLimit"/> are clamped.</param>
        /// <param name="offset">Items to skip before the page starts; negative becomes 0.</param>
        /// <param name="total">Receives the length of <paramref name="list"/> before slicing; 0 when the list is null.</param>
        public static List<T> Apply<T>(IList<T> list, int limit, int offset, out int total)
        {
            if (list == null)
            {
                total = 0;
                return new List<T>();
            }

            total = list.Count;
            // A negative offset is clamped to 0 rather than rejected.
            if (offset < 0)
            {
                offset = 0;
            }

            // A limit of 0 or below means the default of 200, not an empty page.
            if (limit <= 0)
            {
                limit = DefaultLimit;
            }

            // With 1500 items, limit 5000 and offset 1200, the limit becomes 1000 and the page
            // holds items 1200 to 1499, with total still 1500.
            if (limit > MaxLimit)
            {
                limit = MaxLimit;
            }

            // An offset past the end yields an empty page while total still reports the full
            // count.
            return list.Skip(offset).Take(limit).ToList();
        }
    }
}
