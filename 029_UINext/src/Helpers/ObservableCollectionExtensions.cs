/*
 * Sorts an ObservableCollection in place using Move calls, so the collection instance and its
 * items stay the same.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.ObjectModel;

namespace UINext.Helpers
{
    public static class ObservableCollectionExtensions
    {
        public static void Sort<T>(this ObservableCollection<T> collection, IComparer<T> comparer)
        {
            List<T> sorted = collection.ToList();
            sorted.Sort(comparer);
            for (int i = 0; i < sorted.Count; i++)
            {
                int index = i;
                // Searches forward from i for the item that belongs at i. Positions before i are
                // already in their sorted place.
                while (!EqualityComparer<T>.Default.Equals(collection[index], sorted[i]))
                {
                    index++;
                }
                collection.Move(index, i);
            }
        }
    }
}
