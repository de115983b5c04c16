/*
 * Model-level time settings and named arrays, each array listing its element names.
 */
using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    // Null omitted on the wire.
    public class ModelInfoDto
    {
        public int? Duration { get; set; }
        public string TimePeriod { get; set; }
        public SecondaryTimeDto Secondary { get; set; }
        /// <summary>
        /// Lists start empty rather than null, while Duration, TimePeriod and Secondary may stay
        /// null.
        /// </summary>
        public List<ArrayDto> Arrays { get; set; } = new List<ArrayDto>();
    }

    public class SecondaryTimeDto
    {
        public int? Duration { get; set; }
        public string TimePeriod { get; set; }
    }

    public class ArrayDto
    {
        public string Name { get; set; }
        public List<string> Elements { get; set; } = new List<string>();
    }
}
