using System;
using System.Collections.Generic;
using System.Linq;

namespace UINext.ViewModels.FileSystem
{
    /// <summary>
    /// Compares two lists of names: what the new list adds and what it drops. Both lists are read
    /// once, here, so a lazy list over a collection may be changed after the call.
    /// </summary>
    public static class NameDiffer
    {
        public static void Diff(IEnumerable<string> oldNames, IEnumerable<string> newNames, out IEnumerable<string> added, out IEnumerable<string> removed)
        {
            var oldSet = new HashSet<string>(oldNames ?? Enumerable.Empty<string>(), StringComparer.OrdinalIgnoreCase);
            var newSet = new HashSet<string>(newNames ?? Enumerable.Empty<string>(), StringComparer.OrdinalIgnoreCase);
            added = newSet.Where(n => !oldSet.Contains(n)).ToList();
            removed = oldSet.Where(n => !newSet.Contains(n)).ToList();
        }
    }
}
