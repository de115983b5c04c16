using System;

namespace BrateLix.Core.Tools
{
    /// <summary>Matches dot-delimited section paths against a section-path filter.</summary>
    public static class SectionFilter
    {
        /// <summary>
        /// Return true when <paramref name="sectionPath"/> equals <paramref name="filter"/> or sits
        /// below it (i.e. starts with <c>filter + "."</c>). A null or empty filter matches everything;
        /// a null path never matches a non-empty filter.
        /// </summary>
        public static bool Matches(string sectionPath, string filter)
        {
            // Matching is ordinal and case-sensitive.
            if (string.IsNullOrEmpty(filter))
                return true;
            if (sectionPath == null)
                return false;
            if (string.Equals(sectionPath, filter, StringComparison.Ordinal))
                return true;
            // The added "." stops "a.b" from matching "a.bc", while "a.b.c" still matches.
            return sectionPath.StartsWith(filter + ".", StringComparison.Ordinal);
        }
    }
}
