/*
 * Reroutes diagram edges so they pass through the gaps between horizontal bands of vertically
 * overlapping nodes. BuildBands groups each connected component's nodes into bands ordered from
 * top to bottom. Route then finds the bands holding each edge's ends. When those bands differ,
 * Build replaces the edge's curve with vertical runs joined by S-shaped crossings of the gaps.
 * Self-loops and edges within a single band keep their existing curve.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Msagl.Core.Geometry;
using Microsoft.Msagl.Core.Geometry.Curves;
using Microsoft.Msagl.Core.Layout;

namespace UINext.Diagram.Layout
{
    internal static class LayeredEdgeRouter
    {
        /// <summary>
        /// Larger Y is higher here: Top is the maximum and Bottom the minimum over the member
        /// boxes, and bands are filled in descending Top order.
        /// </summary>
        private sealed class Band
        {
            public readonly HashSet<Node> Nodes = new HashSet<Node>();
            public double Top { get; private set; } = double.NegativeInfinity;
            public double Bottom { get; private set; } = double.PositiveInfinity;
            public double Middle => (Top + Bottom) / 2;

            /// <summary>
            /// A positive step walks to later, lower bands, so a route enters a band at its Top and
            /// leaves at its Bottom.
            /// </summary>
            public double Near(int step) => step > 0 ? Top : Bottom;
            public double Far(int step) => step > 0 ? Bottom : Top;
            public void Add(Node node)
            {
                Nodes.Add(node);
                Top = Math.Max(Top, node.BoundingBox.Top);
                Bottom = Math.Min(Bottom, node.BoundingBox.Bottom);
            }
            /// <summary>
            /// Sweeps left in descending Left order and right in ascending order, so a push past
            /// one box carries into any box next to it.
            /// </summary>
            public double ClearRow(double x)
            {
                double left = x, right = x;
                foreach (var n in Nodes.OrderByDescending(n => n.BoundingBox.Left))
                    if (left > n.BoundingBox.Left - Clearance && left < n.BoundingBox.Right + Clearance) left = n.BoundingBox.Left - Clearance;
                foreach (var n in Nodes.OrderBy(n => n.BoundingBox.Left))
                    if (right > n.BoundingBox.Left - Clearance && right < n.BoundingBox.Right + Clearance) right = n.BoundingBox.Right + Clearance;
                // Ties go left: x = 10 inside a box spanning 0 to 20 gives -5 and 25, both 15
                // away, so -5 is returned.
                return x - left <= right - x ? left : right;
            }
        }
        private const double Clearance = 5, Tolerance = 1e-6;
        public static void Route(IEnumerable<Node> nodes, IReadOnlyCollection<Edge> edges)
        {
            var bands = BuildBands(nodes, edges);
            foreach (var edge in edges.Where(e => e.Source != e.Target))
            {
                var sourceBands = bands[edge.Source];
                int from = sourceBands.FindIndex(b => b.Nodes.Contains(edge.Source));
                int to = sourceBands.FindIndex(b => b.Nodes.Contains(edge.Target));
                // Both ends can be looked up in the source's list because BuildBands gives every
                // node of a component the same list.
                if (from != to) edge.Curve = Build(edge, sourceBands, from, to);
            }
        }
        private static ICurve Build(Edge edge, List<Band> bands, int from, int to)
        {
            int step = to > from ? 1 : -1;
            // With step 1 the target is lower, so the route starts at the source's bottom face and
            // ends at the target's top face.
            double outward = step > 0 ? -1 : 1;
            var start = new Point(edge.Source.Center.X, edge.Source.Center.Y + outward * edge.Source.Height / 2);
            var end = new Point(edge.Target.Center.X, edge.Target.Center.Y - outward * edge.Target.Height / 2);
            var curve = new Microsoft.Msagl.Core.Geometry.Curves.Curve();
            var previous = new Point(start.X, bands[from].Far(step));
            AddLine(curve, start, previous);
            for (int i = from + step; i != to; i += step)
            {
                // edge.Curve still holds the previous curve here, because Route assigns the result
                // only after Build returns, so the old route guides each crossing.
                double x = bands[i].ClearRow(RowThrough(edge.Curve, bands[i].Middle, start, end));
                var arrive = new Point(x, bands[i].Near(step));
                var leave = new Point(x, bands[i].Far(step));
                AddGapCrossing(curve, previous, arrive);
                AddLine(curve, arrive, leave);
                previous = leave;
            }
            var ultimate = new Point(end.X, bands[to].Near(step));
            AddGapCrossing(curve, previous, ultimate);
            AddLine(curve, ultimate, end);
            return curve;
        }
        /// <summary>
        /// Uses the first intersection of a horizontal line at y with the curve; otherwise it
        /// interpolates between start and end, e.g. start (0,100), end (40,0), y 50 gives 20.
        /// </summary>
        private static double RowThrough(ICurve layered, double y, Point start, Point end)
        {
            if (layered != null)
            {
                var box = layered.BoundingBox;
                var row = new LineSegment(new Point(box.Left - 1, y), new Point(box.Right + 1, y));
                var hit = Microsoft.Msagl.Core.Geometry.Curves.Curve.GetAllIntersections(layered, row, false).FirstOrDefault();
                if (hit != null) return hit.IntersectionPoint.X;
            }
            return start.X + (end.X - start.X) * (y - start.Y) / (end.Y - start.Y);
        }
        private static void AddGapCrossing(Microsoft.Msagl.Core.Geometry.Curves.Curve curve, Point from, Point to)
        {
            if (Math.Abs(from.X - to.X) < Tolerance) { AddLine(curve, from, to); return; }
            double y = (from.Y + to.Y) / 2;
            // Control points at mid-height make the curve leave and arrive vertically, so it
            // matches the vertical runs on both sides.
            curve.AddSegment(new CubicBezierSegment(from, new Point(from.X, y), new Point(to.X, y), to));
        }
        private static void AddLine(Microsoft.Msagl.Core.Geometry.Curves.Curve curve, Point from, Point to)
        { if ((from - to).Length > Tolerance) curve.AddSegment(new LineSegment(from, to)); }

        /// <summary>
        /// Breadth-first search gives each component one shared list. A node opens a new band when
        /// its Top is at or below the current Bottom, e.g. boxes 100–60 and 80–40 share a band
        /// ending at 40.
        /// </summary>
        private static Dictionary<Node, List<Band>> BuildBands(IEnumerable<Node> nodes, IEnumerable<Edge> edges)
        {
            var neighbours = nodes.ToDictionary(n => n, n => new List<Node>());
            foreach (var edge in edges) { neighbours[edge.Source].Add(edge.Target); neighbours[edge.Target].Add(edge.Source); }
            var result = new Dictionary<Node, List<Band>>();
            foreach (var root in neighbours.Keys)
            {
                if (result.ContainsKey(root)) continue;
                var members = new List<Node> { root };
                var bands = new List<Band>();
                result.Add(root, bands);
                for (int i = 0; i < members.Count; i++)
                    foreach (var n in neighbours[members[i]].Where(n => !result.ContainsKey(n))) { result.Add(n, bands); members.Add(n); }
                foreach (var n in members.OrderByDescending(n => n.BoundingBox.Top))
                { if (bands.Count == 0 || n.BoundingBox.Top <= bands[bands.Count - 1].Bottom) bands.Add(new Band()); bands[bands.Count - 1].Add(n); }
            }
            return result;
        }
    }
}
