namespace BrateLix.Core.Tools
{
    /// <summary>
    /// Section-prefix matching for tool paging and outline depth filters.
    /// </summary>
    public static class SectionFilter
    {
        /// <summary>
        /// An empty filter matches everything; an exact match or a dotted-prefix child matches, a sibling sharing the
        /// same string prefix does not. A null section path (a sheet-level item) never matches a non-empty filter.
        /// </summary>
        public static bool Matches(string sectionPath, string filter)
        {
            if (string.IsNullOrEmpty(filter))
            {
                return true;
            }

            // Sheet-level items have no section path, so any non-empty filter excludes them.
            if (sectionPath == null)
            {
                return false;
            }

            if (string.Equals(sectionPath, filter, System.StringComparison.Ordinal))
            {
                return true;
            }

            // Appending the dot stops "Costs" from matching "CostsExtra" while still matching
            // "Costs.Fixed".
            return sectionPath.StartsWith(filter + ".", System.StringComparison.Ordinal);
        }
    }
}
