using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>
    /// One settled series — an item's value across the timeline. <em>values[i]</em> is the
    /// reading at <em>periods[i]</em>, absent where that reading failed; <em>errors</em> holds
    /// the fail text at those indexes, keyed by index. <em>text</em> is a text-valued input's
    /// rendered string per index, keyed like errors — absent for a numeric input.
    /// </summary>
    public class SeriesDto
    {
        public string Name { get; set; }

        public string Element { get; set; }

        public string Units { get; set; }

        public List<string> Periods { get; set; } = new List<string>();

        public List<double?> Values { get; set; } = new List<double?>();

        /// <summary>
        /// Keyed by index into Periods; for example an entry at key 2 explains why Values[2] is
        /// null.
        /// </summary>
        public Dictionary<int, string> Errors { get; set; }

        /// <summary>
        /// Null for a numeric input; otherwise keyed like Errors.
        /// </summary>
        public Dictionary<int, string> Text { get; set; }
    }
}
