// LinkLine.cs
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using System.Windows.Shapes;
using UINext.Helpers;

namespace UINext.Shapes
{
    /// <summary>
    /// A WPF shape that draws a straight line from (X1, Y1) to (X2, Y2), optionally with an
    /// arrowhead at the (X2, Y2) end, and rebuilds its geometry from the current property values
    /// whenever the geometry is read.
    /// </summary>
    public class LinkLine : Shape
    {
        /// <summary>
        /// Cached geometry returned by DefiningGeometry; the same instance is cleared and refilled
        /// on every read rather than replaced.
        /// </summary>
        PathGeometry g;

        /// <summary>
        /// Start point coordinates; like every property here, a change invalidates measure so
        /// layout reads the geometry again.
        /// </summary>
        public static readonly DependencyProperty X1Property =
                    DependencyProperty.Register(nameof(X1), typeof(double),
                        typeof(LinkLine),
                        new FrameworkPropertyMetadata((double)0,
                            FrameworkPropertyMetadataOptions.AffectsMeasure));

        public static readonly DependencyProperty Y1Property =
            DependencyProperty.Register(nameof(Y1), typeof(double),
                        typeof(LinkLine),
                        new FrameworkPropertyMetadata((double)0,
                            FrameworkPropertyMetadataOptions.AffectsMeasure));

        public static readonly DependencyProperty X2Property =
            DependencyProperty.Register(nameof(X2), typeof(double),
                        typeof(LinkLine),
                        new FrameworkPropertyMetadata((double)0,
                            FrameworkPropertyMetadataOptions.AffectsMeasure));

        public static readonly DependencyProperty Y2Property =
            DependencyProperty.Register(nameof(Y2), typeof(double),
                        typeof(LinkLine),
                        new FrameworkPropertyMetadata((double)0,
                            FrameworkPropertyMetadataOptions.AffectsMeasure));

        /// <summary>
        /// Sideways distance from the shaft to each arrowhead corner; zero turns the arrowhead off
        /// and leaves a plain line.
        /// </summary>
        public static readonly DependencyProperty ArrowWidthProperty =
            DependencyProperty.Register(nameof(ArrowWidth), typeof(double),
                        typeof(LinkLine),
                        new FrameworkPropertyMetadata((double)5,
                            FrameworkPropertyMetadataOptions.AffectsMeasure));

        /// <summary>
        /// Length of the arrowhead measured back from the end point along the line.
        /// </summary>
        public static readonly DependencyProperty ArrowHeightProperty =
            DependencyProperty.Register(nameof(ArrowHeight), typeof(double),
                        typeof(LinkLine),
                        new FrameworkPropertyMetadata((double)10,
                            FrameworkPropertyMetadataOptions.AffectsMeasure));

        /// <summary>
        /// True gives a closed, filled triangle head; false gives an open two-stroke head.
        /// </summary>
        public static readonly DependencyProperty ArrowFilledProperty =
            DependencyProperty.Register(nameof(ArrowFilled), typeof(bool),
                        typeof(LinkLine),
                        new FrameworkPropertyMetadata(true,
                            FrameworkPropertyMetadataOptions.AffectsMeasure));

        public double X1
        {
            get { return (double)GetValue(X1Property); }
            set { SetValue(X1Property, value); }
        }

        public double Y1
        {
            get { return (double)GetValue(Y1Property); }
            set { SetValue(Y1Property, value); }
        }

        public double X2
        {
            get { return (double)GetValue(X2Property); }
            set { SetValue(X2Property, value); }
        }

        public double Y2
        {
            get { return (double)GetValue(Y2Property); }
            set { SetValue(Y2Property, value); }
        }

        public double ArrowWidth
        {
            get { return (double)GetValue(ArrowWidthProperty); }
            set { SetValue(ArrowWidthProperty, value); }
        }

        public double ArrowHeight
        {
            get { return (double)GetValue(ArrowHeightProperty); }
            set { SetValue(ArrowHeightProperty, value); }
        }

        public bool ArrowFilled
        {
            get { return (bool)GetValue(ArrowFilledProperty); }
            set { SetValue(ArrowFilledProperty, value); }
        }

        protected override System.Windows.Media.Geometry DefiningGeometry
        {
            get
            {
                var p0 = new Point(X1, Y1);
                var p1 = new Point(X2, Y2);

                g = g ?? new PathGeometry();
                g.Figures.Clear();
                // Only ArrowWidth decides whether a head is drawn, so a zero ArrowHeight with
                // non-zero width still produces a head whose corners sit level with the end point.
                if (ArrowWidth != 0)
                {
                    var dir = new Vector(p1.X - p0.X, p1.Y - p0.Y);
                    var nDir = dir;
                    nDir.Normalize();
                    // Adding dir to p0 gives p1, so pLower is the point ArrowHeight back from the
                    // tip along the line, e.g. p0 (0,0), p1 (20,0), ArrowHeight 10 gives pLower
                    // (10,0).
                    var pLower = dir - (nDir * ArrowHeight) + new Vector(p0.X, p0.Y);
                    // The two head corners sit on opposite sides of the line, offset by ArrowWidth
                    // times the helper's perpendicular of the unit direction.
                    var vUpper = nDir.LeftPerpendicular() * ArrowWidth;
                    var vLower = -vUpper;

                    // The offsets are turned into absolute points by adding pLower, e.g. with
                    // ArrowWidth 5 the corners come out about (10,±5) in the example above.
                    vUpper += pLower;
                    vLower += pLower;

                    var seg = new PathFigure();

                    // The head runs corner, tip, corner; closing and filling it turns it into a
                    // triangle, otherwise it stays an open V.
                    seg.IsClosed = ArrowFilled;
                    seg.IsFilled = ArrowFilled;
                    seg.StartPoint = vUpper.AsPoint();
                    seg.Segments.Add(new LineSegment(p1, true));
                    seg.Segments.Add(new LineSegment(vLower.AsPoint(), true));

                    PathFigure endLine = null;
                    // With an open head the shaft must reach the tip itself, because the V strokes
                    // do not cover the line between pLower and p1.
                    if (ArrowFilled == false)
                    {
                        endLine = new PathFigure(p0, new List<LineSegment>()
                        {
                            new LineSegment(p1, true),
                        }, false);
                    }
                    else
                    {
                        // With a filled head the shaft stops at the triangle's base, since the
                        // triangle already covers the rest of the line up to the tip.
                        endLine = new PathFigure(p0, new List<LineSegment>()
                        {
                            new LineSegment(pLower.AsPoint(), true),
                        }, false);
                    }
                    // The shaft is added before the head, so the head figure comes after the line
                    // in the geometry.
                    g.Figures.Add(endLine);
                    g.Figures.Add(seg);
                }
                else
                {
                    // With no arrowhead the geometry is just one unfilled, open segment between
                    // the two points.
                    var endLine2 = new PathFigure(p0, new List<LineSegment>()
                    {
                        new LineSegment(p1, true),
                    }, false);
                    g.Figures.Add(endLine2);
                }

                return g;
            }
        }

    }
}
