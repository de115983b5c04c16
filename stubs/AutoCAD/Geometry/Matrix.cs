// Stand-in for Autodesk.AutoCAD.Geometry (AutoCAD .NET API): matrices, planes, coordinate systems and 3D curves, with the real maths.
using System;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.Geometry
{
    [Serializable]
    public struct Matrix3d
    {
        private readonly double[] _m; // row-major 4x4

        private Matrix3d(double[] m) { _m = m; }

        private double[] M => _m ?? new double[] { 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1 };

        public double this[int row, int col] => M[row * 4 + col];

        public static Matrix3d Identity => new Matrix3d(null);

        public static Matrix3d Displacement(Vector3d v) =>
            new Matrix3d(new double[] { 1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1 });

        public static Matrix3d Scaling(double s, Point3d center) =>
            new Matrix3d(new double[] { s, 0, 0, center.X * (1 - s), 0, s, 0, center.Y * (1 - s), 0, 0, s, center.Z * (1 - s), 0, 0, 0, 1 });

        /// <summary>Rotation by angle (radians, right-handed) about the axis through center.</summary>
        public static Matrix3d Rotation(double angle, Vector3d axis, Point3d center)
        {
            var n = axis.GetNormal();
            double c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c;
            double x = n.X, y = n.Y, z = n.Z;
            var r = new Matrix3d(new double[]
            {
                t * x * x + c, t * x * y - s * z, t * x * z + s * y, 0,
                t * x * y + s * z, t * y * y + c, t * y * z - s * x, 0,
                t * x * z - s * y, t * y * z + s * x, t * z * z + c, 0,
                0, 0, 0, 1
            });
            return Displacement(center.GetAsVector()) * r * Displacement(-center.GetAsVector());
        }

        public static Matrix3d Mirroring(Plane plane)
        {
            var n = plane.Normal; var o = plane.Origin;
            double x = n.X, y = n.Y, z = n.Z;
            var r = new Matrix3d(new double[] { 1 - 2 * x * x, -2 * x * y, -2 * x * z, 0, -2 * x * y, 1 - 2 * y * y, -2 * y * z, 0, -2 * x * z, -2 * y * z, 1 - 2 * z * z, 0, 0, 0, 0, 1 });
            return Displacement(o.GetAsVector()) * r * Displacement(-o.GetAsVector());
        }

        /// <summary>Maps the world system onto the given one (origin and axes).</summary>
        public static Matrix3d AlignCoordinateSystem(Point3d fromOrigin, Vector3d fromX, Vector3d fromY, Vector3d fromZ,
            Point3d toOrigin, Vector3d toX, Vector3d toY, Vector3d toZ)
        {
            var from = FromAxes(fromOrigin, fromX, fromY, fromZ);
            var to = FromAxes(toOrigin, toX, toY, toZ);
            return to * from.Inverse();
        }

        private static Matrix3d FromAxes(Point3d o, Vector3d x, Vector3d y, Vector3d z) =>
            new Matrix3d(new double[] { x.X, y.X, z.X, o.X, x.Y, y.Y, z.Y, o.Y, x.Z, y.Z, z.Z, o.Z, 0, 0, 0, 1 });

        public static Matrix3d PlaneToWorld(Vector3d normal) => PlaneToWorld(new Plane(Point3d.Origin, normal));

        public static Matrix3d PlaneToWorld(Plane plane)
        {
            var cs = plane.GetCoordinateSystem();
            return FromAxes(cs.Origin, cs.Xaxis, cs.Yaxis, cs.Zaxis);
        }

        public static Matrix3d WorldToPlane(Plane plane) => PlaneToWorld(plane).Inverse();
        public static Matrix3d WorldToPlane(Vector3d normal) => PlaneToWorld(normal).Inverse();

        public CoordinateSystem3d CoordinateSystem3d =>
            new CoordinateSystem3d(new Point3d(this[0, 3], this[1, 3], this[2, 3]),
                new Vector3d(this[0, 0], this[1, 0], this[2, 0]), new Vector3d(this[0, 1], this[1, 1], this[2, 1]));

        public Vector3d Translation => new Vector3d(this[0, 3], this[1, 3], this[2, 3]);

        public Matrix3d PostMultiplyBy(Matrix3d m) => this * m;
        public Matrix3d PreMultiplyBy(Matrix3d m) => m * this;

        public static Matrix3d operator *(Matrix3d a, Matrix3d b)
        {
            var r = new double[16];
            for (int i = 0; i < 4; i++)
                for (int j = 0; j < 4; j++)
                {
                    double s = 0;
                    for (int k = 0; k < 4; k++) s += a[i, k] * b[k, j];
                    r[i * 4 + j] = s;
                }
            return new Matrix3d(r);
        }

        public Matrix3d Inverse()
        {
            var a = (double[])M.Clone();
            var inv = new double[] { 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1 };
            for (int c = 0; c < 4; c++)
            {
                int p = c;
                for (int r = c + 1; r < 4; r++) if (Math.Abs(a[r * 4 + c]) > Math.Abs(a[p * 4 + c])) p = r;
                if (Math.Abs(a[p * 4 + c]) < 1e-15) throw new InvalidOperationException("Singular matrix");
                for (int k = 0; k < 4; k++)
                {
                    (a[c * 4 + k], a[p * 4 + k]) = (a[p * 4 + k], a[c * 4 + k]);
                    (inv[c * 4 + k], inv[p * 4 + k]) = (inv[p * 4 + k], inv[c * 4 + k]);
                }
                double d = a[c * 4 + c];
                for (int k = 0; k < 4; k++) { a[c * 4 + k] /= d; inv[c * 4 + k] /= d; }
                for (int r = 0; r < 4; r++)
                {
                    if (r == c) continue;
                    double f = a[r * 4 + c];
                    for (int k = 0; k < 4; k++) { a[r * 4 + k] -= f * a[c * 4 + k]; inv[r * 4 + k] -= f * inv[c * 4 + k]; }
                }
            }
            return new Matrix3d(inv);
        }

        internal Point3d Apply(Point3d p) => new Point3d(
            this[0, 0] * p.X + this[0, 1] * p.Y + this[0, 2] * p.Z + this[0, 3],
            this[1, 0] * p.X + this[1, 1] * p.Y + this[1, 2] * p.Z + this[1, 3],
            this[2, 0] * p.X + this[2, 1] * p.Y + this[2, 2] * p.Z + this[2, 3]);

        internal Vector3d Apply(Vector3d v) => new Vector3d(
            this[0, 0] * v.X + this[0, 1] * v.Y + this[0, 2] * v.Z,
            this[1, 0] * v.X + this[1, 1] * v.Y + this[1, 2] * v.Z,
            this[2, 0] * v.X + this[2, 1] * v.Y + this[2, 2] * v.Z);

        /// <summary>Uniform scale factor of the matrix.</summary>
        internal double Scale => Apply(Vector3d.XAxis).Length;
    }

    public struct CoordinateSystem3d
    {
        public CoordinateSystem3d(Point3d origin, Vector3d xAxis, Vector3d yAxis) { Origin = origin; Xaxis = xAxis; Yaxis = yAxis; }
        public Point3d Origin { get; }
        public Vector3d Xaxis { get; }
        public Vector3d Yaxis { get; }
        public Vector3d Zaxis => Xaxis.CrossProduct(Yaxis);
    }

    /// <summary>
    /// Dispose does nothing in this stub, whereas AutoCAD's geometry entities wrap native objects
    /// that Dispose releases.
    /// </summary>
    public abstract class Entity3d : IDisposable
    {
        public void Dispose() { }
        public abstract Entity3d TransformBy(Matrix3d m);
    }

    public class Plane : Entity3d
    {
        public Plane() : this(Point3d.Origin, Vector3d.ZAxis) { }
        public Plane(Point3d origin, Vector3d normal) { Origin = origin; Normal = normal.GetNormal(); }
        public Plane(Point3d origin, Vector3d uAxis, Vector3d vAxis) : this(origin, uAxis.CrossProduct(vAxis)) { }
        internal Point3d Origin { get; private set; }
        public Vector3d Normal { get; private set; }
        public Point3d PointOnPlane => Origin;

        /// <summary>The plane's axes the way AutoCAD builds them from a normal (the arbitrary axis algorithm).</summary>
        public CoordinateSystem3d GetCoordinateSystem()
        {
            var n = Normal;
            var x = Math.Abs(n.X) < 1.0 / 64 && Math.Abs(n.Y) < 1.0 / 64 ? Vector3d.YAxis.CrossProduct(n) : Vector3d.ZAxis.CrossProduct(n);
            x = x.GetNormal();
            return new CoordinateSystem3d(Origin, x, n.CrossProduct(x).GetNormal());
        }

        internal Point3d PointOnPlaneAt(Point2d p) { var cs = GetCoordinateSystem(); return cs.Origin + cs.Xaxis * p.X + cs.Yaxis * p.Y; }
        internal Point2d PointToPlane(Point3d p) { var cs = GetCoordinateSystem(); var v = p - cs.Origin; return new Point2d(v.DotProduct(cs.Xaxis), v.DotProduct(cs.Yaxis)); }
        internal Point3d Project(Point3d p) => p - Normal * (p - Origin).DotProduct(Normal);
        public double DistanceTo(Point3d p) => Math.Abs((p - Origin).DotProduct(Normal));
        public double SignedDistanceTo(Point3d p) => (p - Origin).DotProduct(Normal);
        public Point3d ClosestPointTo(Point3d p) => Project(p);

        public override Entity3d TransformBy(Matrix3d m) { Origin = m.Apply(Origin); Normal = m.Apply(Normal).GetNormal(); return this; }
    }

    public class PointOnCurve3d
    {
        public PointOnCurve3d(Curve3d curve, double parameter) { Curve = curve; Parameter = parameter; }
        public Curve3d Curve { get; }
        public double Parameter { get; }
        public Point3d Point => Curve.EvaluatePoint(Parameter);
        public Point3d GetPoint() => Point;
    }

    public abstract class Curve3d : Entity3d
    {
        public abstract Point3d EvaluatePoint(double parameter);
        public abstract double GetParameterOf(Point3d point);
        public abstract Point3d StartPoint { get; }
        public abstract Point3d EndPoint { get; }
        /// <summary>
        /// This stub returns the closest Point3d itself, found by evaluating the curve at
        /// GetParameterOf(p); AutoCAD's GetClosestPointTo returns a PointOnCurve3d instead.
        /// </summary>
        public virtual Point3d GetClosestPointTo(Point3d p) => EvaluatePoint(GetParameterOf(p));
    }

    public class LinearEntity3d : Curve3d
    {
        protected Point3d _p; protected Vector3d _d;
        public LinearEntity3d(Point3d p, Vector3d dir) { _p = p; _d = dir; }
        public Point3d PointOnLine => _p;
        public Vector3d Direction => _d.GetNormal();
        public override Point3d StartPoint => _p;
        public override Point3d EndPoint => _p + _d;
        public override Point3d EvaluatePoint(double t) => _p + _d * t;
        public override double GetParameterOf(Point3d q) => (q - _p).DotProduct(_d) / _d.LengthSqrd;

        /// <summary>Intersection with a plane (empty when parallel).</summary>
        public Point3d[] IntersectWith(Plane plane)
        {
            var den = _d.DotProduct(plane.Normal);
            if (Math.Abs(den) < 1e-12) return new Point3d[0];
            var t = (plane.Origin - _p).DotProduct(plane.Normal) / den;
            return new[] { _p + _d * t };
        }

        /// <summary>Intersection with another line (closest approach within tolerance).</summary>
        public Point3d[] IntersectWith(LinearEntity3d other)
        {
            var w = _p - other._p;
            double a = _d.DotProduct(_d), b = _d.DotProduct(other._d), c = other._d.DotProduct(other._d), d = _d.DotProduct(w), e = other._d.DotProduct(w);
            var den = a * c - b * b;
            if (Math.Abs(den) < 1e-12) return new Point3d[0];
            double s = (b * e - c * d) / den, t = (a * e - b * d) / den;
            var p1 = _p + _d * s; var p2 = other._p + other._d * t;
            return p1.DistanceTo(p2) < 1e-6 ? new[] { p1 } : new Point3d[0];
        }

        public override Entity3d TransformBy(Matrix3d m) { _p = m.Apply(_p); _d = m.Apply(_d); return this; }
    }

    public class Line3d : LinearEntity3d
    {
        public Line3d(Point3d point, Vector3d direction) : base(point, direction) { }
        public Line3d(Point3d p1, Point3d p2) : base(p1, p2 - p1) { }
    }

    public class LineSegment3d : LinearEntity3d
    {
        public LineSegment3d(Point3d p1, Point3d p2) : base(p1, p2 - p1) { }
        public double Length => _d.Length;
        public Point3d MidPoint => _p + _d * 0.5;
    }

    /// <summary>A circular arc in 3D; the parameter is the angle from the reference vector.</summary>
    public class CircularArc3d : Curve3d
    {
        public CircularArc3d(Point3d center, Vector3d normal, Vector3d referenceVector, double radius, double startAngle, double endAngle)
        {
            Center = center; Normal = normal.GetNormal(); ReferenceVector = referenceVector.GetNormal(); Radius = radius; StartAngle = startAngle; EndAngle = endAngle;
        }
        public CircularArc3d(Point3d center, Vector3d normal, double radius)
            : this(center, normal, new Plane(center, normal).GetCoordinateSystem().Xaxis, radius, 0, 2 * Math.PI) { }
        /// <summary>Arc through three points.</summary>
        public CircularArc3d(Point3d p1, Point3d p2, Point3d p3)
        {
            Vector3d a = p1 - p3, b = p2 - p3; var axb = a.CrossProduct(b);
            var c = p3 + (b * a.LengthSqrd - a * b.LengthSqrd).CrossProduct(axb) / (2 * axb.LengthSqrd);
            Center = c; Normal = axb.GetNormal(); Radius = c.DistanceTo(p1); ReferenceVector = (p1 - c).GetNormal();
            StartAngle = 0; var a2 = AngleOf(p2); var a3 = AngleOf(p3);
            if (a2 > a3) { Normal = -Normal; a3 = AngleOf(p3); }
            EndAngle = a3;
        }
        public Point3d Center { get; private set; }
        public Vector3d Normal { get; private set; }
        public Vector3d ReferenceVector { get; private set; }
        public double Radius { get; private set; }
        public double StartAngle { get; private set; }
        public double EndAngle { get; private set; }
        public override Point3d StartPoint => EvaluatePoint(StartAngle);
        public override Point3d EndPoint => EvaluatePoint(EndAngle);
        private Vector3d Y => Normal.CrossProduct(ReferenceVector);
        public override Point3d EvaluatePoint(double a) => Center + ReferenceVector * (Radius * Math.Cos(a)) + Y * (Radius * Math.Sin(a));
        private double AngleOf(Point3d p)
        {
            var v = p - Center; var a = Math.Atan2(v.DotProduct(Y), v.DotProduct(ReferenceVector));
            return a < 0 ? a + 2 * Math.PI : a;
        }
        public override double GetParameterOf(Point3d p) => AngleOf(p);

        /// <summary>Points from fromParam to toParam, spaced so no chord strays further than the mid-ordinate distance from the arc.</summary>
        public PointOnCurve3d[] GetSamplePoints(double fromParam, double toParam, double approxEps)
        {
            double step = approxEps > 0 && approxEps < Radius ? 2 * Math.Acos(1 - approxEps / Radius) : Math.PI / 4;
            int n = Math.Max(1, (int)Math.Ceiling(Math.Abs(toParam - fromParam) / step));
            var r = new PointOnCurve3d[n + 1];
            for (int i = 0; i <= n; i++) r[i] = new PointOnCurve3d(this, fromParam + (toParam - fromParam) * i / n);
            return r;
        }

        public void SetAxes(Vector3d normal, Vector3d referenceVector) { Normal = normal.GetNormal(); ReferenceVector = referenceVector.GetNormal(); }

        public override Entity3d TransformBy(Matrix3d m)
        {
            Center = m.Apply(Center); Normal = m.Apply(Normal).GetNormal(); ReferenceVector = m.Apply(ReferenceVector).GetNormal(); Radius *= m.Scale; return this;
        }
    }
}
