namespace BrateLix.Core.Dto
{
    /// <summary>
    /// One item line in an outline report — its name, its marker ("" = a plain item)
    /// and whether it carries the "!" negated marker.
    /// </summary>
    public class ReportLineDto
    {
        /// <summary>
        /// Item name as it appears in the outline; the marker and the negation flag are kept apart,
        /// so the "!" is never part of Marker.
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// An empty string means a plain item, so empty is a meaningful value here, distinct from
        /// null.
        /// </summary>
        public string Marker { get; set; }
        public bool Negated { get; set; }
    }

    /// <summary>One item that changed section between the two models.</summary>
    public class MovedItemDto
    {
        public string Name { get; set; }
        /// <summary>
        /// Section path the item sat in before the change; To is the section it sits in after.
        /// </summary>
        public string From { get; set; }
        public string To { get; set; }
    }

    /// <summary>One structural change not attributable to a single item — a timeline or unit line difference.</summary>
    public class ReportChangeDto
    {
        /// <summary>
        /// Section the change belongs to, since a timeline or unit line difference has no single
        /// item to name.
        /// </summary>
        public string Section { get; set; }
        public string Change { get; set; }
    }

    /// <summary>
    /// One numeric input whose value differs between two models at a common period.
    /// </summary>
    public class ValueChangeDto
    {
        public string Name { get; set; }
        public string Element { get; set; }
        /// <summary>
        /// Status says how the input differs; the numeric fields below may be null when a reading
        /// failed or the input is text-valued.
        /// </summary>
        public string Status { get; set; }
        /// <summary>
        /// Largest absolute difference across the common periods, null when no numeric comparison
        /// could be made.
        /// </summary>
        public double? MaxAbsDelta { get; set; }
        /// <summary>
        /// Earliest common period at which the values differ, which is the period Before and After
        /// are read at.
        /// </summary>
        public string FirstChangedPeriod { get; set; }
        public double? Before { get; set; }
        public double? After { get; set; }
        /// <summary>Why the old reading is absent.</summary>
        public string BeforeError { get; set; }
        /// <summary>Why the new reading is absent.</summary>
        public string AfterError { get; set; }
        /// <summary>The old value as a text-valued input's rendered string, where it has one.</summary>
        public string BeforeText { get; set; }
        /// <summary>The new value as a text-valued input's rendered string, where it has one.</summary>
        public string AfterText { get; set; }
    }

    /// <summary>One item-level difference — an item added, removed, dimension-changed, moved or renamed.</summary>
    public class ItemChangeDto
    {
        public string Name { get; set; }
        /// <summary>
        /// Kind of change; the other fields are filled according to that kind, for example OldName
        /// only for a rename and From/To only for a move.
        /// </summary>
        public string Change { get; set; }
        public string OldName { get; set; }
        public string Before { get; set; }
        public string After { get; set; }
        public string From { get; set; }
        public string To { get; set; }
    }

    /// <summary>The timeline comparison.</summary>
    public class TimelineChangeDto
    {
        public string Before { get; set; }
        public string After { get; set; }
    }

    /// <summary>Item counts for the whole outline.</summary>
    public class OutlineTotalsDto
    {
        /// <summary>
        /// Totals cover the whole outline, not only the sections returned in a single read.
        /// </summary>
        public int Sections { get; set; }
        public int Inputs { get; set; }
        public int Formulas { get; set; }
    }
}
