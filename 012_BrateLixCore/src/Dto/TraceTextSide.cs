using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>
    /// One side of a trace as the text format draws it: its walk, its limits and its levels of lines.
    /// </summary>
    public class TraceTextSide
    {
        public string Direction { get; set; }
        public bool Ultimate { get; set; }
        public string UltimateLabel { get; set; }
        public int ItemCount { get; set; }
        public bool Truncated { get; set; }
        public string TruncationReason { get; set; }
        public int Depth { get; set; }
        public int MaxNodes { get; set; }
        public List<string> Frontier { get; set; }
        public TraceBeyondDto Beyond { get; set; }
        public int Excluded { get; set; }

        /// <summary>The root's direct neighbours that a max_nodes cut left out; null otherwise.</summary>
        public List<string> UnreturnedDirect { get; set; }

        public List<List<TraceTextLine>> Levels { get; set; } = new List<List<TraceTextLine>>();
    }

    /// <summary>One item of a text trace with the neighbours it is drawn with.</summary>
    public class TraceTextLine
    {
        public string Name { get; set; }
        public List<string> Neighbours { get; set; }
        public bool IsInput { get; set; }
        public bool IsPlaceholder { get; set; }
    }
}
