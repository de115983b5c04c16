/*
 * Lays out a diagram's visible nodes and edges with MSAGL's layered (Sugiyama) layout and writes
 * node positions and edge paths back into the diagram model. Layout builds a GeometryGraph that
 * mirrors the visible nodes and edges and runs MSAGL under a cancel token driven by the caller's
 * CancellationToken. CopyBack then converts the results to WPF coordinates and shifts everything
 * so the smallest X and Y become zero. Walk and AddPieces turn each routed curve into straight and
 * cubic pieces, which CopyBack offsets and stores on the edge. In left-to-right orientation, node
 * rectangles are built with width and height swapped, and points are rotated a quarter turn on the
 * way back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows;
using Microsoft.Msagl.Core;
using Microsoft.Msagl.Core.Geometry.Curves;
using Microsoft.Msagl.Core.Layout;
using Microsoft.Msagl.Core.Routing;
using Microsoft.Msagl.Layout.Layered;
using Microsoft.Msagl.Miscellaneous;
using UINext.Diagram.Model;
namespace UINext.Diagram.Layout
{
    public sealed class MsaglLayoutEngine : IDiagramLayoutEngine
    {
        public void Layout(DiagramGraph graph, LayoutOptions options, CancellationToken token)
        {
            if (graph == null)
            {
                throw new ArgumentNullException(nameof(graph));
            }

            if (options == null)
            {
                throw new ArgumentNullException(nameof(options));
            }

            // Hidden edges get no new route below, so their segments are cleared here.
            foreach (var edge in graph.Edges.Where(e => !e.IsVisible))
            {
                edge.Segments = Array.Empty<DiagramEdgeSegment>();
            }

            var nodes = graph.VisibleNodes.ToList();
            // With no visible nodes, it returns before any graph is built, and visible edges keep
            // whatever segments they already had.
            if (nodes.Count == 0)
            {
                return;
            }

            var horizontal = options.Orientation == DiagramOrientation.LeftToRight;
            // Example: the MSAGL point (10, 20) maps to (-20, 10) when horizontal and to (10, -20)
            // otherwise. Either way the Y-up MSAGL space becomes Y-down, and CopyBack later
            // removes the negative values.
            Func<Microsoft.Msagl.Core.Geometry.Point, Point> toWpf = horizontal
                ? p => new Point(-p.Y, p.X)
                : p => new Point(p.X, -p.Y);

            var graphModel = new GeometryGraph();
            var msaglNodes = new Dictionary<DiagramNode, Node>();
            foreach (var node in nodes)
            {
                // Clamping to 1 keeps zero or negative sizes from producing a degenerate
                // rectangle. For example, a width of 0 becomes 1.
                var width = Math.Max(node.Width, 1.0);
                var height = Math.Max(node.Height, 1.0);
                // When horizontal, the rectangle is height wide and width tall. The quarter turn
                // in toWpf maps MSAGL's Y extent onto WPF's X axis, so the node ends up with its
                // own width along X.
                var curve = horizontal
                    ? CurveFactory.CreateRectangle(height, width, new Microsoft.Msagl.Core.Geometry.Point())
                    : CurveFactory.CreateRectangle(width, height, new Microsoft.Msagl.Core.Geometry.Point());
                var msaglNode = new Node(curve, node);
                graphModel.Nodes.Add(msaglNode);
                // Dictionary.Add throws if the same node appears twice among the visible nodes.
                msaglNodes.Add(node, msaglNode);
            }

            var msaglEdges = new List<(DiagramEdge, Edge)>();
            foreach (var edge in graph.VisibleEdges)
            {
                // The indexer throws if an edge endpoint is not a visible node.
                var source = msaglNodes[edge.Source];
                var target = msaglNodes[edge.Target];
                var msaglEdge = new Edge(source, target) { Weight = 1, UserData = edge };

                // The ports sit at the source's bottom and the target's top in Y-up MSAGL space,
                // offset by half the MSAGL node height. Self-loops are left with default ports.
                // The lambdas read BoundaryCurve and Center when called, so each port follows its
                // node after layout moves it.
                if (options.FlowSidePorts && options.Routing != EdgeRouting.Layout && source != target)
                {
                    msaglEdge.SourcePort = new RelativeFloatingPort(
                        () => source.BoundaryCurve, () => source.Center,
                        new Microsoft.Msagl.Core.Geometry.Point(0, -source.Height / 2));
                    msaglEdge.TargetPort = new RelativeFloatingPort(
                        () => target.BoundaryCurve, () => target.Center,
                        new Microsoft.Msagl.Core.Geometry.Point(0, target.Height / 2));
                }

                graphModel.Edges.Add(msaglEdge);
                msaglEdges.Add((edge, msaglEdge));
            }

            // The registration is disposed once layout finishes, so a later cancellation no longer
            // touches the MSAGL token.
            var cancelToken = new CancelToken();
            using (var registration = token.Register(() => { cancelToken.Canceled = true; }))
            {
                var settings = CreateSettings(options);
                LayoutHelpers.CalculateLayout(graphModel, settings, cancelToken);

                // Layout routing maps to Sugiyama splines and sets no ports above. When side ports
                // are requested, every node and edge is then handed to LayeredEdgeRouter.
                if (options.FlowSidePorts && options.Routing == EdgeRouting.Layout)
                {
                    LayeredEdgeRouter.Route(msaglNodes.Values, msaglEdges.Select(pair => pair.Item2).ToList());
                }
            }

            // If cancellation was requested, this throws before CopyBack, so the model receives no
            // positions from an interrupted layout.
            token.ThrowIfCancellationRequested();
            CopyBack(nodes, msaglNodes, msaglEdges, toWpf);
        }

        /// <summary>
        /// This is the number of straight pieces used to sample an elliptical arc in AddPieces.
        /// </summary>
        private const int EllipseSteps = 5;

        private static SugiyamaLayoutSettings CreateSettings(LayoutOptions options)
        {
            var settings = new SugiyamaLayoutSettings
            {
                LayerSeparation = options.LayerSeparation,
                NodeSeparation = options.NodeSeparation,
                EdgeRoutingSettings = new EdgeRoutingSettings { EdgeRoutingMode = ToRoutingMode(options.Routing) },
            };
            // Only bundled routing gets BundlingSettings. Other modes leave the property unset.
            if (options.Routing == EdgeRouting.Bundled)
            {
                settings.EdgeRoutingSettings.BundlingSettings = new BundlingSettings();
            }
            return settings;
        }

        private static EdgeRoutingMode ToRoutingMode(EdgeRouting routing)
        {
            switch (routing)
            {
                // Layout and Spline use the same MSAGL mode. They differ only in the extra
                // LayeredEdgeRouter pass in Layout.
                case EdgeRouting.Layout:
                case EdgeRouting.Spline:
                    return EdgeRoutingMode.SugiyamaSplines;
                case EdgeRouting.Rectilinear:
                    return EdgeRoutingMode.Rectilinear;
                case EdgeRouting.Straight:
                    return EdgeRoutingMode.StraightLine;
                case EdgeRouting.Bundled:
                    return EdgeRoutingMode.SplineBundling;
                default:
                    throw new ArgumentOutOfRangeException(nameof(routing), routing, null);
            }
        }

        private static void CopyBack(
            List<DiagramNode> nodes,
            Dictionary<DiagramNode, Node> msaglNodes,
            List<(DiagramEdge Edge, Edge MsaglEdge)> msaglEdges,
            Func<Microsoft.Msagl.Core.Geometry.Point, Point> toWpf)
        {
            // MSAGL coordinates are Y-up; WPF is Y-down and starts at (0,0) top-left, so all
            // WPF coordinates are shifted by a common offset to keep the content inside (0,0).
            var routed = new List<(DiagramEdge Edge, Point Start, List<(Point? C1, Point? C2, Point P)> Pieces)>();
            // All edges are flattened first because the shared offset depends on every curve
            // point, not just the node corners.
            foreach (var pair in msaglEdges)
            {
                var (edge, msglEdge) = pair;
                var pieces = new List<(Point?, Point?, Point)>();
                var start = Walk(msglEdge, pieces, toWpf);
                routed.Add((edge, start, pieces));
            }

            // The minimum covers node corners, edge starts, end points and control points.
            // Example: a minimum of (-120, -40) gives an offset of (120, 40).
            double minX = double.PositiveInfinity;
            double minY = double.PositiveInfinity;
            void include(Point p)
            {
                minX = Math.Min(minX, p.X);
                minY = Math.Min(minY, p.Y);
            }

            foreach (var node in nodes)
            {
                include(TopLeft(msaglNodes[node], toWpf));
            }
            foreach (var item in routed)
            {
                include(item.Start);
                foreach (var piece in item.Pieces)
                {
                    if (piece.C1 != null)
                    {
                        include(piece.C1.Value);
                    }
                    if (piece.C2 != null)
                    {
                        include(piece.C2.Value);
                    }
                    include(piece.P);
                }
            }

            var offset = new Vector(-minX, -minY);
            foreach (var node in nodes)
            {
                var topLeft = TopLeft(msaglNodes[node], toWpf) + offset;
                node.X = topLeft.X;
                node.Y = topLeft.Y;
            }

            // A piece with C1 becomes cubic and relies on C2 being set too. AddPieces always sets
            // both control points or neither.
            Func<(Point? C1, Point? C2, Point P), DiagramEdgeSegment> shift = p => p.C1 != null
                ? DiagramEdgeSegment.Cubic(p.C1.Value + offset, p.C2.Value + offset, p.P + offset)
                : DiagramEdgeSegment.Straight(p.P + offset);

            foreach (var item in routed)
            {
                item.Edge.Start = item.Start + offset;
                item.Edge.Segments = item.Pieces.Select(shift).ToList();
            }
        }

        private static Point TopLeft(Node node, Func<Microsoft.Msagl.Core.Geometry.Point, Point> toWpf)
        {
            // The transform can swap which corner is smaller, so the minimum of both is taken.
            // Example, vertical: Left 0, Top 50, Right 30, Bottom 10 gives a = (0, -50) and b =
            // (30, -10), so the top-left is (0, -50).
            var a = toWpf(new Microsoft.Msagl.Core.Geometry.Point(node.BoundingBox.Left, node.BoundingBox.Top));
            var b = toWpf(new Microsoft.Msagl.Core.Geometry.Point(node.BoundingBox.Right, node.BoundingBox.Bottom));
            return new Point(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y));
        }

        /// <summary>
        /// Flattens the MSAGL routed edge curve into straight and cubic Bezier pieces in WPF coordinates and
        /// returns the curve start.
        /// </summary>
        private static Point Walk(
            Edge edge, List<(Point? C1, Point? C2, Point P)> pieces, Func<Microsoft.Msagl.Core.Geometry.Point, Point> toWpf)
        {
            // Without a routed curve, the edge becomes one straight piece from the source center
            // to the target center.
            var curve = edge.Curve;
            if (curve == null)
            {
                pieces.Add((null, null, toWpf(edge.Target.Center)));
                return toWpf(edge.Source.Center);
            }

            // Each piece stores only its end point, because its start is the previous piece's end
            // or the returned curve start.
            var composite = curve as Curve;
            if (composite != null)
            {
                foreach (var segment in composite.Segments)
                {
                    AddPieces(segment, pieces, toWpf);
                }
            }
            else
            {
                AddPieces(curve, pieces, toWpf);
            }

            return toWpf(curve.Start);
        }

        private static void AddPieces(
            ICurve segment, List<(Point? C1, Point? C2, Point P)> pieces, Func<Microsoft.Msagl.Core.Geometry.Point, Point> toWpf)
        {
            switch (segment)
            {
                case Microsoft.Msagl.Core.Geometry.Curves.LineSegment line:
                    pieces.Add((null, null, toWpf(line.End)));
                    break;
                case CubicBezierSegment bezier:
                    // B(0) is the segment start, already reached by the previous piece, so only
                    // B(1) to B(3) are kept.
                    pieces.Add((toWpf(bezier.B(1)), toWpf(bezier.B(2)), toWpf(bezier.B(3))));
                    break;
                case Microsoft.Msagl.Core.Geometry.Curves.Ellipse ellipse:
                {
                    // Example: ParStart 0 and ParEnd π give a step of π/5, so points are sampled
                    // at π/5, 2π/5, and so on up to π. The arc start is not repeated.
                    var step = (ellipse.ParEnd - ellipse.ParStart) / EllipseSteps;
                    for (var i = 1; i <= EllipseSteps; i++)
                    {
                        pieces.Add((null, null, toWpf(ellipse[ellipse.ParStart + (i * step)])));
                    }
                    break;
                }
                case Microsoft.Msagl.Core.Geometry.Curves.Polyline polyline:
                    // The first vertex is the current point, so it is skipped. A closed polyline
                    // gets an extra piece back to its start.
                    foreach (var vertex in polyline.Skip(1))
                    {
                        pieces.Add((null, null, toWpf(vertex)));
                    }
                    if (polyline.Closed)
                    {
                        pieces.Add((null, null, toWpf(polyline.Start)));
                    }
                    break;
                default:
                    // Any other curve type becomes a straight chord to its end point.
                    pieces.Add((null, null, toWpf(segment.End)));
                    break;
            }
        }
    }
}
