// Stand-in for Autodesk.AutoCAD.DatabaseServices (AutoCAD .NET API): polylines, texts, blocks and attributes,
// viewports, wipeouts, hatches and layouts, kept in memory.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>
    /// In-memory imitation of AutoCAD polylines, vertices, texts, attributes, block references,
    /// viewports, wipeouts, hatches and points. Geometry such as extents, offsets and explosion is
    /// worked out directly from the stored points, and some editing calls only set a value or do
    /// nothing, as noted where they occur.
    /// </summary>
    public enum Poly3dType { SimplePoly = 0, /* the plug-in's name for the same value */ SimplePoly3d = 0, QuadSplinePoly = 1, CubicSplinePoly = 2 }
    public enum Poly2dType { SimplePoly = 0, FitCurvePoly = 1, QuadSplinePoly = 2, CubicSplinePoly = 3 }
    public enum Vertex3dType { SimpleVertex = 0, ControlVertex = 1, FitVertex = 2 }

    /// <summary>The lightweight 2D polyline: vertices with bulges at an elevation.</summary>
    public class Polyline : Curve
    {
        private class V { public Point2d P; public double Bulge, Sw, Ew; }
        private List<V> _v = new List<V>();
        public Polyline() { }
        public Polyline(int vertices) { }
        public int NumberOfVertices => _v.Count;
        public double Elevation { get; set; }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        public override bool Closed { get; set; }
        public double ConstantWidth { get; set; }
        public bool HasBulges => _v.Any(v => v.Bulge != 0);
        public bool IsOnlyLines => !HasBulges;
        public double Length => Segments().Sum(s => s.Length);
        public void AddVertexAt(int index, Point2d pt, double bulge, double startWidth, double endWidth) =>
            _v.Insert(index, new V { P = pt, Bulge = bulge, Sw = startWidth, Ew = endWidth });
        public void RemoveVertexAt(int index) => _v.RemoveAt(index);
        public Point2d GetPoint2dAt(int index) => _v[index].P;
        public Point3d GetPoint3dAt(int index) => new Point3d(_v[index].P.X, _v[index].P.Y, Elevation);
        public void SetPointAt(int index, Point2d pt) => _v[index].P = pt;
        public double GetBulgeAt(int index) => _v[index].Bulge;
        public void SetBulgeAt(int index, double bulge) => _v[index].Bulge = bulge;
        public double GetStartWidthAt(int index) => _v[index].Sw;
        public double GetEndWidthAt(int index) => _v[index].Ew;
        public override Point3d StartPoint { get => GetPoint3dAt(0); set => _v[0].P = new Point2d(value.X, value.Y); }
        public override Point3d EndPoint { get => Closed ? GetPoint3dAt(0) : GetPoint3dAt(_v.Count - 1); set => _v[_v.Count - 1].P = new Point2d(value.X, value.Y); }
        internal override List<Seg> Segments()
        {
            var r = new List<Seg>(); int n = _v.Count;
            for (int i = 0; i < (Closed ? n : n - 1); i++) r.Add(Seg.FromBulge(GetPoint3dAt(i), GetPoint3dAt((i + 1) % n), _v[i].Bulge, Normal));
            return r;
        }
        public override void TransformBy(Matrix3d m)
        {
            var flip = m.Apply(Vector3d.ZAxis).Z < 0;
            foreach (var v in _v) { var p = new Point3d(v.P.X, v.P.Y, Elevation).TransformBy(m); v.P = new Point2d(p.X, p.Y); if (flip) v.Bulge = -v.Bulge; }
            if (_v.Count > 0) Elevation = new Point3d(0, 0, Elevation).TransformBy(m).Z;
        }
        internal override void CloneChildren() { _v = _v.Select(v => new V { P = v.P, Bulge = v.Bulge, Sw = v.Sw, Ew = v.Ew }).ToList(); }
        internal override void SnapshotChildren(DBObject snap) => ((Polyline)snap).CloneChildren();

        /// <summary>Straight pieces moved sideways and joined at their crossings; arcs change radius.</summary>
        public override DBObjectCollection GetOffsetCurves(double d)
        {
            var segs = Segments(); var pl = new Polyline { Elevation = Elevation, Closed = Closed, Normal = Normal, Layer = LayerName ?? "0" };
            if (segs.Count == 0) return new DBObjectCollection();
            var moved = segs.Select(s =>
            {
                if (s.IsArc) { var f = (s.R + (s.Sweep > 0 ? d : -d)) / s.R; return (s.C + (s.A - s.C) * f, s.C + (s.B - s.C) * f, s); }
                var side = (s.B - s.A).CrossProduct(Normal).GetNormal() * d; return (s.A + side, s.B + side, s);
            }).ToList();
            var pts = new List<Point3d>();
            for (int i = 0; i < moved.Count; i++)
            {
                if (i == 0 && !Closed) { pts.Add(moved[0].Item1); continue; }
                var prev = moved[(i - 1 + moved.Count) % moved.Count]; var cur = moved[i];
                var x = !prev.Item3.IsArc && !cur.Item3.IsArc ? new Line3d(prev.Item1, prev.Item2).IntersectWith(new Line3d(cur.Item1, cur.Item2)) : new Point3d[0];
                pts.Add(x.Length > 0 ? x[0] : cur.Item1);
            }
            if (!Closed) pts.Add(moved.Last().Item2);
            for (int i = 0; i < pts.Count; i++) pl.AddVertexAt(i, new Point2d(pts[i].X, pts[i].Y), i < segs.Count ? segs[i].IsArc ? Math.Tan(segs[i].Sweep / 4) : 0 : 0, 0, 0);
            return new DBObjectCollection { pl };
        }

        public override void Explode(DBObjectCollection entitySet)
        {
            foreach (var s in Segments())
            {
                if (!s.IsArc) entitySet.Add(new Line(s.A, s.B) { LayerName = LayerName });
                else
                {
                    var cs = new Plane(s.C, s.N).GetCoordinateSystem();
                    double a0 = s.Sweep > 0 ? s.A0 : s.A0 + s.Sweep, a1 = a0 + Math.Abs(s.Sweep);
                    entitySet.Add(new Arc(s.C, s.N, s.R, Norm(a0), Norm(a1)) { LayerName = LayerName });
                }
            }
        }
        private static double Norm(double a) { while (a < 0) a += 2 * Math.PI; while (a >= 2 * Math.PI) a -= 2 * Math.PI; return a; }

        /// <summary>
        /// Empty here: AutoCAD's ConvertFrom turns an old-style 2D polyline into this lightweight
        /// polyline, taking over its vertices and optionally its ObjectId.
        /// </summary>
        public void ConvertFrom(Entity entity, bool transferId) { }
    }

    public abstract class Vertex : Entity
    {
        public Point3d Position { get; set; }
        internal override IEnumerable<Point3d> ExtentPoints() { yield return Position; }
        public override void TransformBy(Matrix3d m) => Position = Position.TransformBy(m);
    }

    public class PolylineVertex3d : Vertex
    {
        public PolylineVertex3d() { }
        public PolylineVertex3d(Point3d position) { Position = position; }
        public Vertex3dType VertexType { get; set; } = Vertex3dType.SimpleVertex;
    }

    public class Vertex2d : Vertex
    {
        public Vertex2d() { }
        /// <summary>
        /// The start width, end width and tangent arguments are dropped in this stub; AutoCAD keeps
        /// them on the vertex.
        /// </summary>
        public Vertex2d(Point3d position, double bulge, double startWidth, double endWidth, double tangent) { Position = position; Bulge = bulge; }
        public double Bulge { get; set; }
    }

    /// <summary>A polyline made of vertex objects owned by it (3D and old-style 2D polylines).</summary>
    public abstract class VertexPolyline<TV> : Curve, IEnumerable where TV : Vertex
    {
        internal List<TV> Vertices = new List<TV>();
        public override bool Closed { get; set; }
        protected IEnumerable<TV> Live => Vertices.Where(v => !v.IsErased);
        public ObjectId AppendVertex(TV vertex)
        {
            if (Database == null) throw new Runtime.Exception(ErrorStatus.NotInDatabase);
            Database.AddObject(vertex, ObjectId);
            vertex.LayerName = LayerName;
            Vertices.Add(vertex);
            return vertex.ObjectId;
        }
        public void InsertVertexAt(ObjectId indexVertexId, TV newVertex)
        {
            Database.AddObject(newVertex, ObjectId);
            var i = indexVertexId.IsNull ? -1 : Vertices.IndexOf((TV)indexVertexId.Target);
            Vertices.Insert(i + 1, newVertex);
        }
        public void InsertVertexAt(TV indexVertex, TV newVertex) => InsertVertexAt(indexVertex?.ObjectId ?? ObjectId.Null, newVertex);
        public IEnumerator GetEnumerator() => Live.Select(v => v.ObjectId).ToList().GetEnumerator();
        public double Length => Segments().Sum(s => s.Length);
        internal virtual Seg SegFrom(TV a, TV b) => Seg.Line(a.Position, b.Position);
        internal override List<Seg> Segments()
        {
            var v = Live.ToList(); var r = new List<Seg>();
            for (int i = 0; i < (Closed ? v.Count : v.Count - 1); i++) r.Add(SegFrom(v[i], v[(i + 1) % v.Count]));
            return r;
        }
        public override Point3d StartPoint { get => Live.First().Position; set => Live.First().Position = value; }
        public override Point3d EndPoint { get => Closed ? Live.First().Position : Live.Last().Position; set => Live.Last().Position = value; }
        public override void TransformBy(Matrix3d m) { foreach (var v in Vertices) v.TransformBy(m); }
        internal override void CloneChildren() { Vertices = Vertices.Where(v => !v.IsErased).Select(v => (TV)v.Clone()).ToList(); }
        internal override void OnAddedToDatabase() { foreach (var v in Vertices) if (v.ObjectId.IsNull) Database.AddObject(v, ObjectId); }
        internal override IEnumerable<DBObject> Dependents => Vertices;
        public override void Erase(bool erasing) { base.Erase(erasing); }
        public override void Explode(DBObjectCollection entitySet) { foreach (var s in Segments()) entitySet.Add(new Line(s.A, s.B) { LayerName = LayerName }); }
    }

    public class Polyline3d : VertexPolyline<PolylineVertex3d>
    {
        public Polyline3d() { }
        public Polyline3d(Poly3dType type, Point3dCollection vertices, bool closed)
        {
            PolyType = type; Closed = closed;
            foreach (Point3d p in vertices) Vertices.Add(new PolylineVertex3d(p));
        }
        public Poly3dType PolyType { get; set; }
        /// <summary>
        /// Only the type changes here; AutoCAD regenerates the spline-fit vertices, while in this
        /// stub the segments stay straight between the stored vertices.
        /// </summary>
        public void ConvertToPolyType(Poly3dType newVal) => PolyType = newVal;
        /// <summary>
        /// AutoCAD removes the fit vertices when straightening; this stub just resets the type.
        /// </summary>
        public void Straighten() => PolyType = Poly3dType.SimplePoly;
    }

    public class Polyline2d : VertexPolyline<Vertex2d>
    {
        public Polyline2d() { }
        /// <summary>
        /// The startWidth and endWidth arguments are ignored in this stub, unlike AutoCAD, which
        /// applies them to the segments.
        /// </summary>
        public Polyline2d(Poly2dType type, Point3dCollection vertices, double elevation, bool closed, double startWidth, double endWidth, DoubleCollection bulges)
        {
            PolyType = type; Elevation = elevation; Closed = closed; int i = 0;
            foreach (Point3d p in vertices) { Vertices.Add(new Vertex2d(p, bulges != null && i < bulges.Count ? bulges[i] : 0, 0, 0, 0)); i++; }
        }
        public Poly2dType PolyType { get; set; }
        public double Elevation { get; set; }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        /// <summary>
        /// Only the type is stored; no curve fitting happens, so Segments still follows the
        /// vertices and bulges.
        /// </summary>
        public void ConvertToPolyType(Poly2dType newVal) => PolyType = newVal;
        internal override Seg SegFrom(Vertex2d a, Vertex2d b) => Seg.FromBulge(a.Position, b.Position, a.Bulge, Normal);
    }

    public enum TextHorizontalMode { TextLeft = 0, TextCenter = 1, TextRight = 2, TextAlign = 3, TextMid = 4, TextFit = 5 }
    public enum TextVerticalMode { TextBase = 0, TextBottom = 1, TextVerticalMid = 2, TextTop = 3 }
    public enum AttachmentPoint { TopLeft = 1, TopCenter = 2, TopRight = 3, MiddleLeft = 4, MiddleCenter = 5, MiddleRight = 6, BottomLeft = 7, BottomCenter = 8, BottomRight = 9, BaseLeft = 10, BaseCenter = 11, BaseRight = 12 }

    public class DBText : Entity
    {
        public string TextString { get; set; } = "";
        public Point3d Position { get; set; }
        public Point3d AlignmentPoint { get; set; }
        public double Height { get; set; } = 2.5;
        public double Rotation { get; set; }
        public double WidthFactor { get; set; } = 1;
        public double Oblique { get; set; }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        public ObjectId TextStyleId { get; set; }
        public string TextStyleName => (TextStyleId.Target as TextStyleTableRecord)?.Name ?? "Standard";
        public TextHorizontalMode HorizontalMode { get; set; }
        public TextVerticalMode VerticalMode { get; set; }
        public AttachmentPoint Justify { get; set; } = AttachmentPoint.BaseLeft;
        public bool IsDefaultAlignment => HorizontalMode == TextHorizontalMode.TextLeft && VerticalMode == TextVerticalMode.TextBase;
        /// <summary>
        /// AutoCAD recomputes the position from the alignment point and justification for any
        /// alignment; this stub only copies Position into AlignmentPoint for the default
        /// left-baseline case and otherwise does nothing.
        /// </summary>
        public void AdjustAlignment(Database db) { if (IsDefaultAlignment) AlignmentPoint = Position; }
        internal override IEnumerable<Point3d> ExtentPoints()
        {
            var w = Height * WidthFactor * 0.8 * TextString.Length; var d = new Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0); var u = new Vector3d(-d.Y, d.X, 0);
            yield return Position; yield return Position + d * w; yield return Position + u * Height; yield return Position + d * w + u * Height;
        }
        public override void TransformBy(Matrix3d m)
        {
            var dir = new Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0).TransformBy(m);
            Position = Position.TransformBy(m); AlignmentPoint = AlignmentPoint.TransformBy(m); Height *= m.Scale;
            Rotation = Math.Atan2(dir.Y, dir.X); if (Rotation < 0) Rotation += 2 * Math.PI;
        }
    }

    public class MText : Entity
    {
        public string Contents { get; set; } = "";
        public string Text => System.Text.RegularExpressions.Regex.Replace(Contents.Replace("\\P", "\n"), @"\\[A-Za-z][^;]*;|[{}]", "");
        public Point3d Location { get; set; }
        public double TextHeight { get; set; } = 2.5;
        public double Width { get; set; }
        public double Rotation { get; set; }
        public AttachmentPoint Attachment { get; set; } = AttachmentPoint.TopLeft;
        public ObjectId TextStyleId { get; set; }
        internal override IEnumerable<Point3d> ExtentPoints() { yield return Location; yield return Location + new Vector3d(Width, -TextHeight, 0); }
        public override void TransformBy(Matrix3d m) { Location = Location.TransformBy(m); TextHeight *= m.Scale; Width *= m.Scale; }
    }

    public class AttributeDefinition : DBText
    {
        public string Tag { get; set; } = "";
        public string Prompt { get; set; } = "";
        public bool Invisible { get; set; }
        public bool Constant { get; set; }
    }

    public class AttributeReference : DBText
    {
        public string Tag { get; set; } = "";
        public bool Invisible { get; set; }
        public void SetAttributeFromBlock(AttributeDefinition def, Matrix3d blockTransform)
        {
            Tag = def.Tag; TextString = def.TextString; Invisible = def.Invisible; Height = def.Height; Rotation = def.Rotation;
            Position = def.Position.TransformBy(blockTransform); AlignmentPoint = def.AlignmentPoint.TransformBy(blockTransform); LayerName = def.LayerName;
        }
    }

    public class AttributeCollection : IEnumerable
    {
        internal readonly List<ObjectId> Ids = new List<ObjectId>();
        private readonly BlockReference _owner;
        internal AttributeCollection(BlockReference owner) { _owner = owner; }
        public ObjectId AppendAttribute(AttributeReference attr)
        {
            var id = _owner.Database.AddObject(attr, _owner.ObjectId);
            Ids.Add(id); return id;
        }
        public int Count => Ids.Count(i => !i.IsErased);
        public ObjectId this[int index] => Ids.Where(i => !i.IsErased).ElementAt(index);
        public IEnumerator GetEnumerator() => Ids.Where(i => !i.IsErased).ToList().GetEnumerator();
    }

    public class DynamicBlockReferenceProperty
    {
        public DynamicBlockReferenceProperty(string name, object value) { PropertyName = name; Value = value; }
        public string PropertyName { get; }
        public object Value { get; set; }
        public bool ReadOnly { get; set; }
        public string Description { get; set; } = "";
        /// <summary>
        /// This stub returns an empty array every time; AutoCAD lists the allowed values of list
        /// and lookup parameters.
        /// </summary>
        public object[] GetAllowedValues() => new object[0];
    }

    public class DynamicBlockReferencePropertyCollection : List<DynamicBlockReferenceProperty> { }

    public class BlockReference : Entity
    {
        public BlockReference(Point3d position, ObjectId blockTableRecord) { Position = position; BlockTableRecord = blockTableRecord; AttributeCollection = new AttributeCollection(this); }
        public Point3d Position { get; set; }
        public ObjectId BlockTableRecord { get; set; }
        /// <summary>
        /// AutoCAD gives the dynamic block definition here, which differs from BlockTableRecord for
        /// anonymous block instances; this stub always returns the same id.
        /// </summary>
        public ObjectId DynamicBlockTableRecord => BlockTableRecord;
        public string Name => (BlockTableRecord.Target as BlockTableRecord)?.Name;
        public double Rotation { get; set; }
        public Scale3d ScaleFactors { get; set; } = new Scale3d(1);
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        /// <summary>
        /// AutoCAD decides this from the block definition; this stub treats a reference as dynamic
        /// only when properties have been added to its collection.
        /// </summary>
        public bool IsDynamicBlock => DynamicBlockReferencePropertyCollection.Count > 0;
        public AttributeCollection AttributeCollection { get; private set; }
        public DynamicBlockReferencePropertyCollection DynamicBlockReferencePropertyCollection { get; } = new DynamicBlockReferencePropertyCollection();
        /// <summary>
        /// Only the X scale factor is used, so non-uniform scaling is lost, unlike AutoCAD's
        /// transform, which uses all three factors.
        /// </summary>
        public Matrix3d BlockTransform =>
            Matrix3d.Displacement(Position.GetAsVector()) * Matrix3d.Rotation(Rotation, Normal, Point3d.Origin) * Matrix3d.Scaling(ScaleFactors.X, Point3d.Origin);
        private IEnumerable<Entity> BlockEntities => BlockTableRecord.Target is BlockTableRecord b ? b.Cast<ObjectId>().Select(i => i.Target).OfType<Entity>().Where(e => !(e is AttributeDefinition)) : Enumerable.Empty<Entity>();
        internal override IEnumerable<Point3d> ExtentPoints()
        {
            var pts = BlockEntities.SelectMany(e => e.ExtentPoints()).Select(p => p.TransformBy(BlockTransform)).ToList();
            return pts.Count > 0 ? pts : new List<Point3d> { Position };
        }
        public override void TransformBy(Matrix3d m)
        {
            var dir = new Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0).TransformBy(m);
            Position = Position.TransformBy(m); ScaleFactors = new Scale3d(ScaleFactors.X * m.Scale);
            Rotation = Math.Atan2(dir.Y, dir.X); if (Rotation < 0) Rotation += 2 * Math.PI;
            foreach (ObjectId id in AttributeCollection) ((Entity)id.Target).TransformBy(m);
        }
        public override void Explode(DBObjectCollection entitySet) { foreach (var e in BlockEntities) entitySet.Add(e.GetTransformedCopy(BlockTransform)); }
        internal override void CloneChildren() { AttributeCollection = new AttributeCollection(this); }
        internal override IEnumerable<DBObject> Dependents => AttributeCollection.Ids.Select(i => i.Target);
        internal override void SnapshotChildren(DBObject snap)
        {
            var b = (BlockReference)snap;
            b.AttributeCollection = new AttributeCollection(this);
            b.AttributeCollection.Ids.AddRange(AttributeCollection.Ids);
        }
    }

    public class Viewport : Entity
    {
        public Point3d CenterPoint { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }
        public double CustomScale { get; set; } = 1;
        public Point2d ViewCenter { get; set; }
        public Point3d ViewTarget { get; set; }
        public Vector3d ViewDirection { get; set; } = Vector3d.ZAxis;
        public double ViewHeight { get => Height / CustomScale; set => CustomScale = Height / value; }
        public double TwistAngle { get; set; }
        public bool Locked { get; set; }
        public bool On { get; set; }
        public int Number { get; internal set; }
        public ObjectId NonRectClipEntityId { get; set; }
        public void UpdateDisplay() { }
        public bool NonRectClipOn { get; set; }
        internal override IEnumerable<Point3d> ExtentPoints() { yield return CenterPoint - new Vector3d(Width / 2, Height / 2, 0); yield return CenterPoint + new Vector3d(Width / 2, Height / 2, 0); }
        public override void TransformBy(Matrix3d m) { CenterPoint = CenterPoint.TransformBy(m); Width *= m.Scale; Height *= m.Scale; }
    }

    /// <summary>An area that hides what lies behind it, bounded by a closed outline.</summary>
    public class Wipeout : Entity
    {
        private Point2dCollection _boundary = new Point2dCollection();
        public Vector3d Normal { get; private set; } = Vector3d.ZAxis;
        public double Elevation { get; private set; }
        public bool Frame { get; set; }
        public void SetFrom(Point2dCollection points, Vector3d normal) { _boundary = new Point2dCollection(points.ToArray()); Normal = normal; }
        public Point2dCollection GetClipBoundary() => new Point2dCollection(_boundary.ToArray());
        public Point3dCollection GetVertices() => new Point3dCollection(_boundary.Select(p => new Point3d(p.X, p.Y, Elevation)).ToArray());
        internal override IEnumerable<Point3d> ExtentPoints() => GetVertices();
        public override void TransformBy(Matrix3d m) { _boundary = new Point2dCollection(_boundary.Select(p => { var q = new Point3d(p.X, p.Y, Elevation).TransformBy(m); return new Point2d(q.X, q.Y); }).ToArray()); }
    }

    public enum HatchPatternType { UserDefined = 0, PreDefined = 1, CustomDefined = 2 }
    public enum HatchLoopTypes { Default = 0, External = 1, Polyline = 2, Outermost = 16 }

    public class Hatch : Entity
    {
        public string PatternName { get; private set; } = "SOLID";
        public HatchPatternType PatternType { get; private set; } = HatchPatternType.PreDefined;
        public double PatternScale { get; set; } = 1;
        public double PatternAngle { get; set; }
        public bool Associative { get; set; }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        internal readonly List<ObjectIdCollection> Loops = new List<ObjectIdCollection>();
        public int NumberOfLoops => Loops.Count;
        public void SetHatchPattern(HatchPatternType type, string name) { PatternType = type; PatternName = name; }
        /// <summary>
        /// The loop type is ignored in this stub; only the boundary ids are kept.
        /// </summary>
        public void AppendLoop(HatchLoopTypes type, ObjectIdCollection ids) => Loops.Add(ids);
        /// <summary>
        /// Empty here, whereas AutoCAD computes the hatch's pattern lines or fill.
        /// </summary>
        public void EvaluateHatch(bool underEstimateNumLines) { }
        internal override IEnumerable<Point3d> ExtentPoints() => Loops.SelectMany(l => l).Select(i => i.Target).OfType<Entity>().SelectMany(e => e.ExtentPoints());
        /// <summary>
        /// Does nothing in this stub, so the hatch does not move, while AutoCAD transforms its
        /// loops and pattern.
        /// </summary>
        public override void TransformBy(Matrix3d m) { }
    }

    public class DBPoint : Entity
    {
        public DBPoint() { }
        public DBPoint(Point3d position) { Position = position; }
        public Point3d Position { get; set; }
        internal override IEnumerable<Point3d> ExtentPoints() { yield return Position; }
        public override void TransformBy(Matrix3d m) => Position = Position.TransformBy(m);
    }
}
