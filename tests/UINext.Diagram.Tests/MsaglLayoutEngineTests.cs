/*
 * Five named boxes wired as precedents are laid out by MsaglLayoutEngine, and the tests check the
 * geometry it writes back onto the nodes and edges. The theory runs one layout for each routing
 * and orientation pair, then checks that layers are ordered, that no boxes overlap, and that each
 * edge's route has endpoints near its boxes. A second test lays out the same engine twice with a
 * node hidden in between, and a third passes a token that is already cancelled.
 */
using System.Linq;
using System.Threading;
using UINext.Diagram.Layout;
using UINext.Diagram.Model;
using Xunit;

namespace UINext.Diagram.Tests
{
    public class MsaglLayoutEngineTests
    {
        // revenue = price * volume, profit = revenue - cost: two layers of precedents.
        private static (DiagramGraph Graph, DiagramNode[] Nodes) SmallGraph()
        {
            var graph = new DiagramGraph();
            var names = new[] { "price", "volume", "cost", "revenue", "profit" };
            // Every box is 120 by 40, and nodes keeps the order of names, so nodes[2] is cost,
            // which the hiding test relies on.
            var nodes = names.Select(n => graph.AddNode(n, 120, 40)).ToArray();
            // Edges point from a precedent to the item computed from it, so the layout should put
            // price, volume and cost before revenue, and revenue before profit.
            graph.AddEdge(nodes[0], nodes[3]);
            graph.AddEdge(nodes[1], nodes[3]);
            graph.AddEdge(nodes[3], nodes[4]);
            graph.AddEdge(nodes[2], nodes[4]);
            return (graph, nodes);
        }

        [Theory]
        [InlineData(EdgeRouting.Layout, DiagramOrientation.TopToBottom)]
        [InlineData(EdgeRouting.Spline, DiagramOrientation.TopToBottom)]
        [InlineData(EdgeRouting.Rectilinear, DiagramOrientation.TopToBottom)]
        [InlineData(EdgeRouting.Straight, DiagramOrientation.TopToBottom)]
        [InlineData(EdgeRouting.Bundled, DiagramOrientation.TopToBottom)]
        [InlineData(EdgeRouting.Layout, DiagramOrientation.LeftToRight)]
        [InlineData(EdgeRouting.Straight, DiagramOrientation.LeftToRight)]
        public void LaysOutNodesInLayersAndRoutesEveryEdge(EdgeRouting routing, DiagramOrientation orientation)
        {
            var (graph, nodes) = SmallGraph();
            new MsaglLayoutEngine().Layout(graph, new LayoutOptions { Routing = routing, Orientation = orientation }, CancellationToken.None);

            // The two helpers read the flow axis, which is Y for top-to-bottom and X for
            // left-to-right; for example, price at Y=0 with height 40 ends at 40, so revenue's Y
            // must be at least 40.
            bool horizontal = orientation == DiagramOrientation.LeftToRight;
            double Along(DiagramNode n) => horizontal ? n.X : n.Y;
            double Length(DiagramNode n) => horizontal ? n.Width : n.Height;
            foreach (var n in nodes)
                Assert.True(n.X >= 0 && n.Y >= 0, n.ToString());
            // The layout must keep the size given at AddNode rather than resize the box.
            Assert.Equal(120, nodes[0].Width);
            // Each precedent lies a whole layer before the item that uses it.
            foreach (var e in graph.Edges)
                Assert.True(Along(e.Source) + Length(e.Source) <= Along(e.Target), e.ToString());
            // No two boxes overlap.
            foreach (var a in nodes)
                foreach (var b in nodes.Where(b => b != a))
                    Assert.False(a.X < b.X + b.Width && b.X < a.X + a.Width && a.Y < b.Y + b.Height && b.Y < a.Y + a.Height, $"{a} overlaps {b}");
            // Every edge runs from near its source's box to near its target's box.
            foreach (var e in graph.Edges)
            {
                // An empty Segments list would mean the edge was never routed.
                Assert.NotEmpty(e.Segments);
                Assert.True(Near(e.Start, e.Source), $"{e} starts at {e.Start}");
                Assert.True(Near(e.End, e.Target), $"{e} ends at {e.End}");
            }
        }

        private static bool Near(System.Windows.Point p, DiagramNode n)
        {
            // This accepts an endpoint up to 15 units outside the box on any side, so a box at
            // X=100 with width 120 accepts X from 85 to 235.
            const double slack = 15;
            return p.X >= n.X - slack && p.X <= n.X + n.Width + slack && p.Y >= n.Y - slack && p.Y <= n.Y + n.Height + slack;
        }

        [Fact]
        public void HiddenNodesAreLeftOutAndTheirEdgesCleared()
        {
            var (graph, nodes) = SmallGraph();
            var engine = new MsaglLayoutEngine();
            // The first pass routes every edge, including cost to profit, so the later check
            // proves that the second pass empties those segments and does not just leave them
            // unset.
            engine.Layout(graph, new LayoutOptions(), CancellationToken.None);
            nodes[2].IsVisible = false;
            engine.Layout(graph, new LayoutOptions(), CancellationToken.None);
            // Single also asserts that exactly one edge leaves cost.
            Assert.Empty(graph.Edges.Single(e => e.Source == nodes[2]).Segments);
            Assert.All(graph.VisibleEdges, e => Assert.NotEmpty(e.Segments));
        }

        [Fact]
        public void ACancelledLayoutThrowsAndLeavesTheGraphUntouched()
        {
            var (graph, nodes) = SmallGraph();
            var cancelled = new CancellationTokenSource();
            cancelled.Cancel();
            // ThrowsAny accepts OperationCanceledException or any type derived from it.
            Assert.ThrowsAny<System.OperationCanceledException>(() => new MsaglLayoutEngine().Layout(graph, new LayoutOptions(), cancelled.Token));
            // Cancellation must come before any coordinate is written, so every node still reads
            // zero.
            Assert.All(nodes, n => Assert.True(n.X == 0 && n.Y == 0));
        }
    }
}
