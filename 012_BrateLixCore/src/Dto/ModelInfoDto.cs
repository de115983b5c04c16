/*
 * Describes the model's time settings and named arrays: a primary duration and period, an optional
 * secondary pair of the same shape, and arrays each listing element names. Durations are nullable
 * so an unknown value is omitted when serialized.
 */
using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    public class ModelInfoDto
    {
        public int? Duration { get; set; }

        /// <summary>e.g. "Quarter".</summary>
        public string TimePeriod { get; set; }

        public SecondaryTimeDto Secondary { get; set; }

        public List<ArrayDto> Arrays { get; set; } = new List<ArrayDto>();
    }

    public class SecondaryTimeDto
    {
        public int? Duration { get; set; }

        /// <summary>e.g. "Month".</summary>
        public string TimePeriod { get; set; }
    }

    public class ArrayDto
    {
        public string Name { get; set; }

        public List<string> Elements { get; set; } = new List<string>();
    }
}
