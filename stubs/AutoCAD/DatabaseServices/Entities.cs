// Stand-in for Autodesk.AutoCAD.DatabaseServices (AutoCAD .NET API): entities kept in memory.
// Curves decompose into straight and circular pieces, so lengths, parameters and offsets are the real maths.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class Entity : DBObject
    {
        internal string LayerName;
        public string Layer
        {
            get => LayerName ?? "0";
            set
            {
                if (Database != null && !((LayerTable)Database.LayerTableId.Target).Has(value)) throw new Runtime.Exception(ErrorStatus.KeyNotFound);
                LayerName = value;
            }
        }
        public ObjectId LayerId
        {
            get => Database == null ? ObjectId.Null : ((LayerTable)Database.LayerTableId.Target)[Layer];
            set => LayerName = ((LayerTableRecord)value.Target).Name;
        }
        public Color Color { get; set; } = Color.FromColorIndex(ColorMethod.ByLayer, 256);
        public int ColorIndex { get => Color.ColorIndex; set => Color = Color.FromColorIndex(ColorMethod.ByAci, (short)value); }
        public string Linetype { get; set; } = "ByLayer";
        public ObjectId LinetypeId { get; set; }
        public double LinetypeScale { get; set; } = 1;
        public LineWeight LineWeight { get; set; } = LineWeight.ByLayer;
        public Transparency Transparency { get; set; }
        public bool Visible { get; set; } = true;
        public ObjectId BlockId => OwnerId;
        public string BlockName => (OwnerId.Target as BlockTableRecord)?.Name;

        public void SetDatabaseDefaults() => SetDatabaseDefaults(Application_WorkingDatabase());
        public void SetDatabaseDefaults(Database db)
        {
            if (db == null) return;
            // Only the layer is taken from the drawing. AutoCAD's SetDatabaseDefaults also applies
            // the current color, linetype, linetype scale, lineweight and other defaults.
            LayerName = ((LayerTableRecord)db.Clayer.Target).Name;
        }
        private static Database Application_WorkingDatabase() => HostApplicationServices.WorkingDatabase;

        /// <summary>The points that bound the entity.</summary>
        internal abstract IEnumerable<Point3d> ExtentPoints();
        public Extents3d GeometricExtents => Extents3d.Of(ExtentPoints());
        public Extents3d? Bounds { get { var p = ExtentPoints().ToList(); return p.Count == 0 ? (Extents3d?)null : Extents3d.Of(p); } }

        public abstract void TransformBy(Matrix3d transform);
        public Entity GetTransformedCopy(Matrix3d transform) { var c = (Entity)Clone(); c.TransformBy(transform); return c; }

        /// <summary>Splits the entity into simpler ones (a polyline into lines and arcs, a block reference into its block's entities).</summary>
        public virtual void Explode(DBObjectCollection entitySet) => throw new Runtime.Exception(ErrorStatus.NotApplicable);

        /// <summary>Intersections of the two entities' straight and circular pieces.</summary>
        public void IntersectWith(Entity entityPointer, Intersect intersectType, Point3dCollection points, IntPtr thisGsMarker, IntPtr otherGsMarker)
        {
            // intersectType and the graphics markers are ignored. Only points lying on both
            // entities as drawn are found, as with Intersect.OnBothOperands, so intersections on
            // extensions are never reported. Entities other than curves give no points.
            if (!(this is Curve a) || !(entityPointer is Curve b)) return;
            foreach (var s in a.Segments())
                foreach (var t in b.Segments())
                    foreach (var p in Seg.Intersect(s, t))
                        if (!points.Any(q => q.IsEqualTo(p))) points.Add(p);
        }
        public void IntersectWith(Entity entityPointer, Intersect intersectType, Point3dCollection points, long thisGsMarker, long otherGsMarker) =>
            IntersectWith(entityPointer, intersectType, points, IntPtr.Zero, IntPtr.Zero);

        /// <summary>
        /// These do nothing here. In AutoCAD they change or refresh how the entity is displayed.
        /// </summary>
        public void Highlight() { }
        public void Unhighlight() { }
        public void Draw() { }
        public void RecordGraphicsModified(bool setModified) { }
    }

    /// <summary>A straight or circular piece of a curve.</summary>
    internal class Seg
    {
        public Point3d A, B;
        public bool IsArc;
        public Point3d C; public Vector3d N; public double R, A0, Sweep; // arc: centre, normal, radius, start angle, signed sweep about N
        public Vector3d Ref => new Plane(C, N).GetCoordinateSystem().Xaxis;
        public double Length => IsArc ? Math.Abs(Sweep) * R : A.DistanceTo(B);
        public Point3d At(double f)
        {
            if (!IsArc) return A + (B - A) * f;
            var cs = new Plane(C, N).GetCoordinateSystem(); var ang = A0 + Sweep * f;
            return C + cs.Xaxis * (R * Math.Cos(ang)) + cs.Yaxis * (R * Math.Sin(ang));
        }
        public Vector3d Tangent(double f)
        {
            if (!IsArc) return (B - A).GetNormal();
            var r = At(f) - C; return N.CrossProduct(r).GetNormal() * Math.Sign(Sweep);
        }
        /// <summary>Fraction (0..1) of the closest point.</summary>
        public double Closest(Point3d p)
        {
            if (!IsArc) { var d = B - A; return d.LengthSqrd == 0 ? 0 : Math.Max(0, Math.Min(1, (p - A).DotProduct(d) / d.LengthSqrd)); }
            var cs = new Plane(C, N).GetCoordinateSystem(); var v = p - C;
            var ang = Math.Atan2(v.DotProduct(cs.Yaxis), v.DotProduct(cs.Xaxis));
            double best = 0, bestD = double.MaxValue;
            for (int k = -2; k <= 2; k++)
            {
                var f = (ang + k * 2 * Math.PI - A0) / Sweep;
                if (f >= -1e-12 && f <= 1 + 1e-12) { var dd = At(f).DistanceTo(p); if (dd < bestD) { bestD = dd; best = f; } }
            }
            if (At(0).DistanceTo(p) < bestD) { bestD = At(0).DistanceTo(p); best = 0; }
            if (At(1).DistanceTo(p) < bestD) best = 1;
            return Math.Max(0, Math.Min(1, best));
        }
        public static Seg Line(Point3d a, Point3d b) => new Seg { A = a, B = b };
        /// <summary>Arc from a to b with the polyline bulge (tan of a quarter of the included angle, positive counter-clockwise about normal).</summary>
        public static Seg FromBulge(Point3d a, Point3d b, double bulge, Vector3d normal)
        {
            if (Math.Abs(bulge) < 1e-12) return Line(a, b);
            var theta = 4 * Math.Atan(bulge); var chord = a.DistanceTo(b);
            var r = chord / (2 * Math.Sin(Math.Abs(theta) / 2));
            var mid = a + (b - a) * 0.5; var dir = (b - a).GetNormal();
            var left = normal.CrossProduct(dir).GetNormal();
            // the centre lies left of the chord for a positive bulge under a half turn, right past it
            var c = mid + left * (r * Math.Cos(theta / 2) * Math.Sign(bulge));
            var cs = new Plane(c, normal).GetCoordinateSystem(); var v = a - c;
            var a0 = Math.Atan2(v.DotProduct(cs.Yaxis), v.DotProduct(cs.Xaxis));
            return new Seg { A = a, B = b, IsArc = true, C = c, N = normal, R = r, A0 = a0, Sweep = theta };
        }
        public IEnumerable<Point3d> Samples()
        {
            if (!IsArc) { yield return A; yield return B; yield break; }
            for (int i = 0; i <= 32; i++) yield return At(i / 32.0);
        }
        /// <summary>Intersections of two pieces (arcs taken as fine chords).</summary>
        public static IEnumerable<Point3d> Intersect(Seg s, Seg t)
        {
            var sp = s.Samples().ToList(); var tp = t.Samples().ToList();
            for (int i = 0; i + 1 < sp.Count; i++)
                for (int j = 0; j + 1 < tp.Count; j++)
                {
                    var p = SegSeg(sp[i], sp[i + 1], tp[j], tp[j + 1]);
                    if (p.HasValue) yield return p.Value;
                }
        }
        private static Point3d? SegSeg(Point3d p1, Point3d p2, Point3d q1, Point3d q2)
        {
            double d = (p2.X - p1.X) * (q2.Y - q1.Y) - (p2.Y - p1.Y) * (q2.X - q1.X);
            if (Math.Abs(d) < 1e-12) return null;
            double u = ((q1.X - p1.X) * (q2.Y - q1.Y) - (q1.Y - p1.Y) * (q2.X - q1.X)) / d;
            double v = ((q1.X - p1.X) * (p2.Y - p1.Y) - (q1.Y - p1.Y) * (p2.X - p1.X)) / d;
            const double e = 1e-9;
            if (u < -e || u > 1 + e || v < -e || v > 1 + e) return null;
            return p1 + (p2 - p1) * u;
        }
    }

    public abstract class Curve : Entity
    {
        internal abstract List<Seg> Segments();
        /// <summary>Piece index and fraction for a parameter; the default parameter is piece index + fraction.</summary>
        internal virtual double ParamToDist(double param)
        {
            var s = Segments(); if (s.Count == 0) return 0;
            int i = Math.Max(0, Math.Min(s.Count - 1, (int)Math.Floor(param)));
            return s.Take(i).Sum(x => x.Length) + (param - i) * s[i].Length;
        }
        internal virtual double DistToParam(double dist)
        {
            var s = Segments(); double acc = 0;
            for (int i = 0; i < s.Count; i++)
            {
                if (dist <= acc + s[i].Length + 1e-12 || i == s.Count - 1) return i + (s[i].Length == 0 ? 0 : (dist - acc) / s[i].Length);
                acc += s[i].Length;
            }
            return 0;
        }
        private (Seg seg, double f) Locate(double dist)
        {
            var s = Segments(); double acc = 0;
            if (s.Count == 0) throw new Runtime.Exception(ErrorStatus.InvalidInput);
            if (dist < -1e-9 || dist > s.Sum(x => x.Length) + 1e-9) throw new Runtime.Exception(ErrorStatus.InvalidInput);
            for (int i = 0; i < s.Count; i++)
            {
                if (dist <= acc + s[i].Length + 1e-12 || i == s.Count - 1) return (s[i], s[i].Length == 0 ? 0 : (dist - acc) / s[i].Length);
                acc += s[i].Length;
            }
            return (s[s.Count - 1], 1);
        }
        public virtual Point3d StartPoint { get => Segments()[0].A; set => throw new Runtime.Exception(ErrorStatus.NotApplicable); }
        public virtual Point3d EndPoint { get => Segments().Last().B; set => throw new Runtime.Exception(ErrorStatus.NotApplicable); }
        public virtual double StartParam => 0;
        public virtual double EndParam => DistToParam(Segments().Sum(x => x.Length));
        public virtual bool Closed { get; set; }
        public bool IsPeriodic => false;
        public double Area { get { var p = Segments().SelectMany(s => s.Samples()).ToList(); double a = 0; for (int i = 0; i < p.Count; i++) { var q = p[(i + 1) % p.Count]; a += p[i].X * q.Y - q.X * p[i].Y; } return Math.Abs(a) / 2; } }
        public Point3d GetPointAtParameter(double value) { var (s, f) = Locate(ParamToDist(value)); return s.At(f); }
        public Point3d GetPointAtDist(double value) { var (s, f) = Locate(value); return s.At(f); }
        public double GetDistanceAtParameter(double value) => ParamToDist(value);
        public double GetParameterAtDistance(double dist) => DistToParam(dist);
        public double GetDistAtPoint(Point3d point) => ParamToDist(GetParameterAtPoint(point));
        public double GetParameterAtPoint(Point3d point)
        {
            var s = Segments(); double acc = 0;
            for (int i = 0; i < s.Count; i++)
            {
                var f = s[i].Closest(point);
                if (s[i].At(f).DistanceTo(point) < 1e-6) return DistToParam(acc + f * s[i].Length);
                acc += s[i].Length;
            }
            throw new Runtime.Exception(ErrorStatus.PointNotOnEntity);
        }
        public Point3d GetClosestPointTo(Point3d givenPoint, bool extend)
        {
            // extend is ignored, so the result always lies on the curve as drawn. In AutoCAD, true
            // lets the point fall on the curve's extension.
            Point3d best = StartPoint; double bestD = double.MaxValue;
            foreach (var s in Segments()) { var p = s.At(s.Closest(givenPoint)); var d = p.DistanceTo(givenPoint); if (d < bestD) { bestD = d; best = p; } }
            return best;
        }
        /// <summary>
        /// The direction is ignored here. AutoCAD projects the point and curve along it before
        /// finding the closest point.
        /// </summary>
        public Point3d GetClosestPointTo(Point3d givenPoint, Vector3d direction, bool extend) => GetClosestPointTo(givenPoint, extend);
        public Vector3d GetFirstDerivative(double param) { var (s, f) = Locate(ParamToDist(param)); return s.Tangent(f); }
        public Vector3d GetFirstDerivative(Point3d point) => GetFirstDerivative(GetParameterAtPoint(point));
        internal override IEnumerable<Point3d> ExtentPoints() => Segments().SelectMany(s => s.Samples());

        /// <summary>The curve moved sideways by the distance: positive to the right of its direction (outward for arcs and circles).</summary>
        public virtual DBObjectCollection GetOffsetCurves(double offsetDist) => throw new Runtime.Exception(ErrorStatus.NotApplicable);

        /// <summary>The curve's vertices dropped onto the plane, as a polyline.</summary>
        public virtual Curve GetOrthoProjectedCurve(Plane planeToProjectOn)
        {
            var pl = new Polyline();
            int i = 0;
            foreach (var s in Segments())
            {
                pl.AddVertexAt(i++, planeToProjectOn.ClosestPointTo(s.A).Convert2d(new Plane()), s.IsArc ? Math.Tan(s.Sweep / 4) : 0, 0, 0);
            }
            if (Segments().Count > 0) pl.AddVertexAt(i, planeToProjectOn.ClosestPointTo(EndPoint).Convert2d(new Plane()), 0, 0, 0);
            pl.Closed = Closed;
            return pl;
        }

        public DBObjectCollection GetSplitCurves(DoubleCollection parameters)
        {
            // Every piece comes back as a simple Polyline3d, whatever the source type. AutoCAD
            // returns pieces of the source's kind, such as lines from a line and arcs from an arc.
            var r = new DBObjectCollection(); var ps = new List<double> { StartParam }; ps.AddRange(parameters); ps.Add(EndParam);
            for (int i = 0; i + 1 < ps.Count; i++)
            {
                var pts = new List<Point3d> { GetPointAtParameter(ps[i]) };
                for (int k = (int)Math.Floor(ps[i]) + 1; k < ps[i + 1]; k++) pts.Add(GetPointAtParameter(k));
                pts.Add(GetPointAtParameter(ps[i + 1]));
                var p3 = new Polyline3d(Poly3dType.SimplePoly, new Point3dCollection(pts.ToArray()), false);
                r.Add(p3);
            }
            return r;
        }
    }

    public class DoubleCollection : List<double> { public DoubleCollection() { } public DoubleCollection(double[] v) : base(v) { } }

    public class Line : Curve
    {
        public Line() { }
        public Line(Point3d start, Point3d end) { StartPoint = start; EndPoint = end; }
        private Point3d _s, _e;
        public override Point3d StartPoint { get => _s; set => _s = value; }
        public override Point3d EndPoint { get => _e; set => _e = value; }
        public Vector3d Delta => _e - _s;
        public double Length => _s.DistanceTo(_e);
        public double Angle { get { var a = Math.Atan2(_e.Y - _s.Y, _e.X - _s.X); return a < 0 ? a + 2 * Math.PI : a; } }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        public double Thickness { get; set; }
        internal override List<Seg> Segments() => new List<Seg> { Seg.Line(_s, _e) };
        internal override double ParamToDist(double param) => param;
        internal override double DistToParam(double dist) => dist;
        public override void TransformBy(Matrix3d m) { _s = _s.TransformBy(m); _e = _e.TransformBy(m); }
        public override DBObjectCollection GetOffsetCurves(double d)
        {
            var side = Delta.CrossProduct(Normal).GetNormal() * d;
            return new DBObjectCollection { new Line(_s + side, _e + side) };
        }
    }

    public class Circle : Curve
    {
        public Circle() { }
        public Circle(Point3d center, Vector3d normal, double radius) { Center = center; Normal = normal; Radius = radius; }
        public Point3d Center { get; set; }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        public double Radius { get; set; }
        public double Diameter => 2 * Radius;
        public double Circumference => 2 * Math.PI * Radius;
        public override bool Closed { get => true; set { } }
        internal override List<Seg> Segments() { var a = new Seg { IsArc = true, C = Center, N = Normal, R = Radius, A0 = 0, Sweep = 2 * Math.PI }; a.A = a.At(0); a.B = a.At(1); return new List<Seg> { a }; }
        internal override double ParamToDist(double param) => param * Radius;
        internal override double DistToParam(double dist) => dist / Radius;
        public override void TransformBy(Matrix3d m) { var s = m.Scale; Center = Center.TransformBy(m); Normal = Normal.TransformBy(m).GetNormal(); Radius *= s; }
        public override DBObjectCollection GetOffsetCurves(double d) => new DBObjectCollection { new Circle(Center, Normal, Radius + d) };
    }

    public class Arc : Curve
    {
        public Arc() { }
        public Arc(Point3d center, double radius, double startAngle, double endAngle) { Center = center; Radius = radius; StartAngle = startAngle; EndAngle = endAngle; }
        public Arc(Point3d center, Vector3d normal, double radius, double startAngle, double endAngle) : this(center, radius, startAngle, endAngle) { Normal = normal; }
        public Point3d Center { get; set; }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        public double Radius { get; set; }
        public double StartAngle { get; set; }
        public double EndAngle { get; set; }
        public double TotalAngle { get { var t = EndAngle - StartAngle; while (t < 0) t += 2 * Math.PI; return t; } }
        public double Length => TotalAngle * Radius;
        internal override List<Seg> Segments() { var a = new Seg { IsArc = true, C = Center, N = Normal, R = Radius, A0 = StartAngle, Sweep = TotalAngle }; a.A = a.At(0); a.B = a.At(1); return new List<Seg> { a }; }
        public override double StartParam => StartAngle;
        public override double EndParam => StartAngle + TotalAngle;
        internal override double ParamToDist(double param) => (param - StartAngle) * Radius;
        internal override double DistToParam(double dist) => StartAngle + dist / Radius;
        public override void TransformBy(Matrix3d m)
        {
            var sp = StartPoint.TransformBy(m); var ep = EndPoint.TransformBy(m);
            Center = Center.TransformBy(m); Normal = Normal.TransformBy(m).GetNormal(); Radius *= m.Scale;
            var cs = new Plane(Center, Normal).GetCoordinateSystem();
            double Ang(Point3d p) { var v = p - Center; var a = Math.Atan2(v.DotProduct(cs.Yaxis), v.DotProduct(cs.Xaxis)); return a < 0 ? a + 2 * Math.PI : a; }
            StartAngle = Ang(sp); EndAngle = Ang(ep);
        }
        public override DBObjectCollection GetOffsetCurves(double d) => new DBObjectCollection { new Arc(Center, Normal, Radius + d, StartAngle, EndAngle) };
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    using Autodesk.AutoCAD.Geometry;

    /// <summary>A half line from the base point; unbounded, so only its first unit is kept as geometry.</summary>
    public class Ray : Curve
    {
        public Point3d BasePoint { get; set; }
        public Vector3d UnitDir { get; set; } = Vector3d.XAxis;
        internal override List<Seg> Segments() => new List<Seg> { Seg.Line(BasePoint, BasePoint + UnitDir) };
        public override void TransformBy(Matrix3d m) { BasePoint = BasePoint.TransformBy(m); UnitDir = UnitDir.TransformBy(m).GetNormal(); }
    }

    /// <summary>A construction line through the base point, unbounded both ways.</summary>
    public class Xline : Ray { }
}
