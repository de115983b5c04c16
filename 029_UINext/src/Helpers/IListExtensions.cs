/*
 * Adds list helpers that append when the target index is out of range, and that add many items in
 * one call.
 */
using System.Collections.Generic;

namespace UINext.Helpers
{
    public static class IListExtensions
    {
        public static void AddOrInsert<T>(this IList<T> list, int index, T item)
        {
            // An index below zero, or at or past Count, appends instead of throwing; index 7 on a
            // 3-item list adds the item at the end.
            if ((index >= list.Count) || (index < 0))
            {
                list.Add(item);
            }
            else
            {
                list.Insert(index, item);
            }
        }

        public static void AddOrInsert<T>(this IList<T> list, int index, IEnumerable<T> items)
        {
            foreach (T item in items)
            {
                // The post-increment keeps the input order: inserting a and b at index 1 of [x,y]
                // gives [x,a,b,y].
                list.AddOrInsert(index++, item);
            }
        }

        public static void AddOrInsert<T>(this IList<T> list, int index, params T[] items)
        {
            list.AddOrInsert(index, (IEnumerable<T>)items);
        }

        public static void AddRange<T>(this IList<T> list, IEnumerable<T> items)
        {
            foreach (T item in items)
            {
                list.Add(item);
            }
        }

        public static void AddRange<T>(this IList<T> list, params T[] items)
        {
            list.AddRange((IEnumerable<T>)items);
        }
    }
}
