using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// Draws a trace as text for trace's format "text": under a PRECEDENTS or DEPENDENTS banner,
    /// one line per item with its neighbours, grouped by level, then where the walk stopped.
    /// </summary>
    public static class TraceTextRenderer
    {
        public static string Render(ItemDto root, List<TraceTextSide> sides)
        {
            var text = new StringBuilder();
            foreach (TraceTextSide side in sides)
            {
                if (text.Length > 0)
                    text.Append('\n');
                bool downstream = side.Direction == "downstream";
                // Upstream lines read "item <- what it is calculated from", downstream lines
                // "item -> what uses it".
                string arrow = downstream ? " -> " : " <- ";
                text.Append(downstream ? "DEPENDENTS" : "PRECEDENTS").Append(" of [").Append(root.Name).Append("]: ")
                    .Append(side.ItemCount).Append(" item(s)");
                if (side.Ultimate)
                    text.Append(", ").Append(side.UltimateLabel);
                else
                    text.Append(", ").Append(side.Levels.Count).Append(" level(s)")
                        .Append(side.Depth > 0 ? ", depth " + side.Depth : string.Empty);
                text.Append('\n');

                for (int level = 0; level < side.Levels.Count; level++)
                {
                    if (!side.Ultimate)
                        text.Append("level ").Append(level + 1).Append(":\n");
                    foreach (TraceTextLine line in side.Levels[level])
                    {
                        text.Append("  [").Append(line.Name).Append(']');
                        if (line.IsInput)
                            text.Append(" (input)");
                        else if (line.IsPlaceholder)
                            text.Append(" (placeholder)");
                        if (!side.Ultimate && line.Neighbours != null && line.Neighbours.Count > 0)
                            text.Append(arrow).Append(string.Join(", ", line.Neighbours.Select(n => "[" + n + "]")));
                        text.Append('\n');
                    }
                }

                if (side.Truncated)
                {
                    text.Append("truncated by ").Append(side.TruncationReason == "max_nodes"
                        ? "max_nodes " + side.MaxNodes
                        : "depth " + side.Depth).Append('\n');
                    if (side.UnreturnedDirect != null && side.UnreturnedDirect.Count > 0)
                        text.Append("direct ").Append(downstream ? "dependents" : "precedents").Append(" not returned: ")
                            .Append(string.Join(", ", side.UnreturnedDirect.Select(n => "[" + n + "]"))).Append('\n');
                    if (side.Frontier != null && side.Frontier.Count > 0)
                        text.Append("continue from: ")
                            .Append(string.Join(", ", side.Frontier.Select(n => "[" + n + "]"))).Append('\n');
                    if (side.Beyond != null && side.Beyond.Total > 0)
                    {
                        text.Append("beyond: ").Append(side.Beyond.Total).Append(" more item(s)");
                        if (side.Beyond.BySection != null && side.Beyond.BySection.Count > 0)
                            text.Append(" (").Append(string.Join(", ", side.Beyond.BySection
                                .Select(s => (s.Key.Length == 0 ? "(no section)" : s.Key) + ": " + s.Value))).Append(')');
                        text.Append('\n');
                    }
                }
                if (side.Excluded > 0)
                    text.Append(side.Excluded).Append(" item(s) of excluded kinds left out\n");
            }
            return text.ToString();
        }
    }
}
