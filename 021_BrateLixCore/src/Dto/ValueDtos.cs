using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>How one formula's values changed between two reads.</summary>
    public class ValueChangeDto
    {
        public string Name { get; set; }
        public string Element { get; set; }
        public string Status { get; set; }
        /// <summary>
        /// Null when there is no numeric difference to measure.
        /// </summary>
        public double? MaxAbsDelta { get; set; }
        /// <summary>
        /// Null when no period changed.
        /// </summary>
        public string FirstChangedPeriod { get; set; }
        public double? Before { get; set; }
        public double? After { get; set; }
    }

    /// <summary>
    /// One output series: named values of a formula across the model's periods, as returned by <c>read_values</c>.
    /// </summary>
    public class SeriesDto
    {
        public string Name { get; set; }
        public string Element { get; set; }
        public string Units { get; set; }
        public List<string> Periods { get; set; } = new List<string>();
        /// <summary>
        /// Values line up by index with Periods, and null marks a period with no numeric value.
        /// </summary>
        public List<double?> Values { get; set; } = new List<double?>();
    }
}
