/*
 * Returns one page of a list after clamping offset and limit, and reports the full count through
 * total.
 */
using System.Collections.Generic;
using System.Linq;

namespace BrateLix.Core.Tools
{
    public static class Paging
    {
        public const int DefaultLimit = 200;
        public const int MaxLimit = 1000;

        public static List<T> Apply<T>(IList<T> list, int limit, int offset, out int total)
        {
            if (list == null)
            {
                total = 0;
                return new List<T>();
            }
            total = list.Count;
            if (offset < 0) offset = 0;
            // For example, limit 0 gives 200 and limit 5000 gives 1000.
            int lim = limit <= 0 ? DefaultLimit : (limit > MaxLimit ? MaxLimit : limit);
            return list.Skip(offset).Take(lim).ToList();
        }
    }
}
