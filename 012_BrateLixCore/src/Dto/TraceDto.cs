using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>
    /// The dependency trace of one item — its upstream/downstream dependency levels.
    /// </summary>
    public class TraceResult
    {
        /// <summary>The traced item.</summary>
        public ItemDto Root { get; set; }

        /// <summary>The dependency levels.</summary>
        public List<List<ItemDto>> Levels { get; set; } = new List<List<ItemDto>>();

        /// <summary>Set when the trace stopped before its full depth.</summary>
        public bool Truncated { get; set; }

        /// <summary>The model's format, when known.</summary>
        public string Format { get; set; }

        /// <summary>The model's graph name, when it has one.</summary>
        public string Graph { get; set; }

        /// <summary>The items the trace stopped at, when truncated.</summary>
        public List<string> Frontier { get; set; }

        /// <summary>The count of model references beyond the stop.</summary>
        public TraceBeyondDto Beyond { get; set; }

        /// <summary>The count of items the trace skipped.</summary>
        public int? Excluded { get; set; }

        /// <summary>The upstream trace; null when not requested.</summary>
        public TraceSideDto Upstream { get; set; }

        /// <summary>The downstream trace; null when not requested.</summary>
        public TraceSideDto Downstream { get; set; }

        /// <summary>Advisory notices for the caller.</summary>
        public List<string> Warnings { get; set; } = new List<string>();
    }

    /// <summary>One directional trace side — its dependency levels, possibly truncated.</summary>
    public class TraceSideDto
    {
        /// <summary>The dependency levels.</summary>
        public List<List<ItemDto>> Levels { get; set; }

        /// <summary>Whether this side stopped early.</summary>
        public bool Truncated { get; set; }

        /// <summary>The items this side stopped at, when truncated.</summary>
        public List<string> Frontier { get; set; }

        /// <summary>This side's own beyond count.</summary>
        public TraceBeyondDto Beyond { get; set; }
    }

    /// <summary>Counts of model references past the trace's stop items.</summary>
    public class TraceBeyondDto
    {
        /// <summary>Total model references past the stops.</summary>
        public int Total { get; set; }

        /// <summary>Counts by model section, when any.</summary>
        public Dictionary<string, int> BySection { get; set; }
    }
}
