// Stand-in for Autodesk.AutoCAD.DatabaseServices (AutoCAD .NET API): the drawing database kept in memory,
// object ids, transactions, tables, dictionaries, XDATA and result buffers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode { ForRead = 0, ForWrite = 1, ForNotify = 2 }
    public enum Intersect { OnBothOperands = 0, ExtendThis = 1, ExtendArgument = 2, ExtendBoth = 3 }
    public enum DwgVersion { Current = 29, Newest = 33, AC1800 = 23 }
    public enum FileOpenMode { OpenForReadAndReadShare = 1, OpenForReadAndWriteNoShare = 2, OpenForReadAndAllShare = 3, OpenTryForReadShare = 4 }

    public struct Handle
    {
        public Handle(long value) { Value = value; }
        public long Value { get; }
        public override string ToString() => Value.ToString("X");
        public static bool operator ==(Handle a, Handle b) => a.Value == b.Value;
        public static bool operator !=(Handle a, Handle b) => a.Value != b.Value;
        public override bool Equals(object o) => o is Handle h && h.Value == Value;
        public override int GetHashCode() => Value.GetHashCode();
    }

    /// <summary>
    /// Refers to an object of an in-memory database. Like AutoCAD's, it is a plain number (so it can be passed to
    /// native code); the stand-in looks the object up by that number.
    /// </summary>
    public struct ObjectId : IComparable<ObjectId>
    {
        private static readonly List<DBObject> _registry = new List<DBObject> { null };
        private readonly IntPtr m_id;
        public ObjectId(IntPtr id) { m_id = id; }
        internal ObjectId(DBObject target)
        {
            lock (_registry) { _registry.Add(target); m_id = new IntPtr(_registry.Count - 1); }
        }
        internal DBObject Target { get { lock (_registry) { var i = m_id.ToInt64(); return i > 0 && i < _registry.Count ? _registry[(int)i] : null; } } }
        public static ObjectId Null => default(ObjectId);
        public bool IsNull => m_id == IntPtr.Zero;
        public bool IsValid => Target != null;
        public bool IsErased => Target != null && Target.IsErased;
        public bool IsEffectivelyErased => IsErased;
        public Handle Handle => Target?.Handle ?? new Handle(0);
        public Database Database => Target?.Database;
        public RXClass ObjectClass => Target == null ? null : RXClass.GetClass(Target.GetType());
        public IntPtr OldIdPtr => m_id;
        /// <summary>Opens the object in the drawing's top transaction.</summary>
        public DBObject GetObject(OpenMode mode) { var o = Target; o?.Database?.TransactionManager.TopTransaction?.Track(o); return o; }
        public DBObject Open(OpenMode mode) => Target;
        public static bool operator ==(ObjectId a, ObjectId b) => a.m_id == b.m_id;
        public static bool operator !=(ObjectId a, ObjectId b) => a.m_id != b.m_id;
        public override bool Equals(object o) => o is ObjectId id && id == this;
        public override int GetHashCode() => m_id.GetHashCode();
        public int CompareTo(ObjectId other) => m_id.ToInt64().CompareTo(other.m_id.ToInt64());
        public override string ToString() => "(" + m_id + ")";
    }

    public class ObjectIdCollection : List<ObjectId>
    {
        public ObjectIdCollection() { }
        public ObjectIdCollection(ObjectId[] ids) : base(ids) { }
    }

    public class DBObjectCollection : List<DBObject>, IDisposable
    {
        public void Dispose() { }
    }

    public class DBObject : GraphicsInterface.Drawable
    {
        private bool _erased;
        internal Dictionary<string, List<TypedValue>> _xdata = new Dictionary<string, List<TypedValue>>();
        public ObjectId ObjectId { get; internal set; }
        public ObjectId Id => ObjectId;
        public Handle Handle { get; internal set; }
        public ObjectId OwnerId { get; internal set; }
        public Database Database { get; internal set; }
        public bool IsErased => _erased;
        /// <summary>
        /// Both flags are fixed at true, and DowngradeOpen below does nothing. In AutoCAD these
        /// reflect how the object was opened, so code that tests them always sees a writable object
        /// here.
        /// </summary>
        public bool IsWriteEnabled => true;
        public bool IsReadEnabled => true;
        public bool IsNewObject { get; internal set; }
        public ObjectId ExtensionDictionary { get; private set; }
        public void Erase() => Erase(true);
        public virtual void Erase(bool erasing) { _erased = erasing; }
        public void UpgradeOpen() => Database?.TransactionManager.TopTransaction?.Track(this);
        public void DowngradeOpen() { }
        public void CreateExtensionDictionary()
        {
            if (!ExtensionDictionary.IsNull) return;
            var d = new DBDictionary();
            Database.AddObject(d, ObjectId);
            ExtensionDictionary = d.ObjectId;
        }

        /// <summary>XDATA: 1001 (the application name) followed by its values, for each application.</summary>
        public ResultBuffer XData
        {
            get
            {
                if (_xdata.Count == 0) return null;
                var rb = new ResultBuffer();
                foreach (var kv in _xdata) { rb.Add(new TypedValue(1001, kv.Key)); foreach (var v in kv.Value) rb.Add(v); }
                return rb;
            }
            set
            {
                if (value == null) return;
                string app = null;
                foreach (TypedValue v in value)
                {
                    if (v.TypeCode == 1001)
                    {
                        app = (string)v.Value;
                        if (Database != null && !Database.RegApps.Contains(app))
                            throw new Runtime.Exception(ErrorStatus.RegappIdNotFound);
                        _xdata[app] = new List<TypedValue>();
                    }
                    else if (app != null) _xdata[app].Add(v);
                }
            }
        }

        public ResultBuffer GetXDataForApplication(string appName)
        {
            if (!_xdata.TryGetValue(appName, out var vals)) return null;
            var rb = new ResultBuffer(new TypedValue(1001, appName));
            foreach (var v in vals) rb.Add(v);
            return rb;
        }

        public override object Clone()
        {
            var c = (DBObject)MemberwiseClone();
            c.ObjectId = ObjectId.Null; c.Database = null; c.OwnerId = ObjectId.Null; c._erased = false;
            c._xdata = _xdata.ToDictionary(k => k.Key, k => new List<TypedValue>(k.Value));
            c.CloneChildren();
            return c;
        }

        internal virtual void CloneChildren() { }
        internal virtual void OnAddedToDatabase() { }

        /// <summary>Objects whose state goes with this one's when a transaction takes a snapshot (a polyline's vertices, a block reference's attributes).</summary>
        internal virtual IEnumerable<DBObject> Dependents => Enumerable.Empty<DBObject>();

        /// <summary>A copy of this object's state (its collections copied too) for rolling a transaction back.</summary>
        internal DBObject Snapshot()
        {
            var snap = (DBObject)MemberwiseClone();
            foreach (var f in Fields(GetType()))
            {
                var v = f.GetValue(snap);
                if (v == null || v is string || v.GetType().IsValueType || v is DBObject) continue;
                var t = v.GetType();
                if (!t.IsGenericType) continue;
                var def = t.GetGenericTypeDefinition();
                if (def == typeof(List<>)) f.SetValue(snap, Activator.CreateInstance(t, v));
                else if (def == typeof(Dictionary<,>) || def == typeof(SortedDictionary<,>)) f.SetValue(snap, Activator.CreateInstance(t, v, t.GetProperty("Comparer").GetValue(v)));
            }
            SnapshotChildren(snap);
            return snap;
        }

        internal virtual void SnapshotChildren(DBObject snap) { }

        /// <summary>Puts the state of the snapshot back.</summary>
        internal void RestoreFrom(DBObject snap)
        {
            foreach (var f in Fields(GetType())) f.SetValue(this, f.GetValue(snap));
        }

        private static IEnumerable<System.Reflection.FieldInfo> Fields(Type t)
        {
            for (; t != null && t != typeof(object); t = t.BaseType)
                foreach (var f in t.GetFields(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.DeclaredOnly))
                    yield return f;
        }
    }

    public struct TypedValue
    {
        public TypedValue(int typeCode, object value) { TypeCode = (short)typeCode; Value = value; }
        public TypedValue(int typeCode) : this(typeCode, null) { }
        public short TypeCode { get; }
        public object Value { get; }
        public override string ToString() => "(" + TypeCode + "," + Value + ")";
    }

    public class ResultBuffer : DisposableWrapper, IEnumerable
    {
        private readonly List<TypedValue> _values = new List<TypedValue>();
        public ResultBuffer() { }
        public ResultBuffer(params TypedValue[] values) { _values.AddRange(values); }
        public void Add(TypedValue value) => _values.Add(value);
        public TypedValue[] AsArray() => _values.ToArray();
        public IEnumerator GetEnumerator() => _values.GetEnumerator();
    }

    public enum DxfCode
    {
        Invalid = -9999, Operator = -4, Start = 0, Text = 1, XRefPath = 1, BlockName = 2, AttributeTag = 2, ShapeName = 2,
        SymbolTableName = 2, MlineStyleName = 2, SymbolTableRecordName = 2, Handle = 5, LinetypeName = 6, TextStyleName = 7,
        LayerName = 8, XCoordinate = 10, Real = 40, TxtSize = 40, Int16 = 70, Color = 62, LayoutName = 410, ExtendedDataAsciiString = 1000,
        ExtendedDataRegAppName = 1001, ExtendedDataXCoordinate = 1010, ExtendedDataReal = 1040, ExtendedDataInteger16 = 1070, ExtendedDataInteger32 = 1071
    }

    public enum LineWeight { ByLineWeightDefault = -3, ByBlock = -2, ByLayer = -1, LineWeight000 = 0, LineWeight025 = 25, LineWeight050 = 50 }

    public struct Extents3d
    {
        public Extents3d(Point3d min, Point3d max) { MinPoint = min; MaxPoint = max; }
        public Point3d MinPoint { get; private set; }
        public Point3d MaxPoint { get; private set; }
        public void AddPoint(Point3d p)
        {
            MinPoint = new Point3d(Math.Min(MinPoint.X, p.X), Math.Min(MinPoint.Y, p.Y), Math.Min(MinPoint.Z, p.Z));
            MaxPoint = new Point3d(Math.Max(MaxPoint.X, p.X), Math.Max(MaxPoint.Y, p.Y), Math.Max(MaxPoint.Z, p.Z));
        }
        public void AddExtents(Extents3d e) { AddPoint(e.MinPoint); AddPoint(e.MaxPoint); }
        internal static Extents3d Of(IEnumerable<Point3d> pts)
        {
            var l = pts.ToList();
            if (l.Count == 0) throw new Runtime.Exception(ErrorStatus.InvalidExtents);
            var e = new Extents3d(l[0], l[0]);
            foreach (var p in l) e.AddPoint(p);
            return e;
        }
    }

    /// <summary>
    /// A transaction: the objects it opens are kept as they were, so Abort (or Dispose without Commit) puts them back
    /// and erases the objects added in it, as AutoCAD does. A committed inner transaction hands its records to the outer one.
    /// </summary>
    public class Transaction : DisposableWrapper
    {
        private readonly TransactionManager _tm;
        private bool _ended;
        internal readonly Dictionary<DBObject, DBObject> Snapshots = new Dictionary<DBObject, DBObject>();
        internal readonly List<DBObject> Added = new List<DBObject>();
        internal Transaction(TransactionManager tm) { _tm = tm; }
        public TransactionManager TransactionManager => _tm;
        public DBObject GetObject(ObjectId id, OpenMode mode) => GetObject(id, mode, false, false);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) => GetObject(id, mode, openErased, false);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased, bool forceOpenOnLockedLayer)
        {
            if (id.IsNull) throw new Runtime.Exception(ErrorStatus.NullObjectId);
            if (id.IsErased && !openErased) throw new Runtime.Exception(ErrorStatus.WasErased);
            var o = id.Target;
            Track(o);
            return o;
        }
        internal void Track(DBObject o)
        {
            if (_ended || o == null || Snapshots.ContainsKey(o)) return;
            Snapshots[o] = o.Snapshot();
            foreach (var d in o.Dependents) Track(d);
        }
        public void AddNewlyCreatedDBObject(DBObject obj, bool add) { if (!add) obj.Erase(); }
        public void Commit()
        {
            if (_ended) return;
            var outer = _tm.Below(this);
            if (outer != null)
            {
                foreach (var kv in Snapshots) if (!outer.Snapshots.ContainsKey(kv.Key)) outer.Snapshots[kv.Key] = kv.Value;
                outer.Added.AddRange(Added);
            }
            _ended = true;
            _tm.End(this);
            // the outermost commit tells the drawing's reactors what the transaction opened
            if (outer == null) foreach (var o in Snapshots.Keys.ToList()) if (!o.IsErased) _tm.Database.RaiseObjectModified(o);
        }
        public void Abort()
        {
            if (_ended) return;
            _ended = true;
            foreach (var kv in Snapshots) kv.Key.RestoreFrom(kv.Value);
            foreach (var o in Added) o.Erase();
            _tm.End(this);
        }
        protected override void DeleteUnmanagedObject() => Abort();
    }

    public class OpenCloseTransaction : Transaction
    {
        internal OpenCloseTransaction(TransactionManager tm) : base(tm) { }
    }

    public class TransactionManager : RXObject
    {
        private readonly Stack<Transaction> _open = new Stack<Transaction>();
        internal TransactionManager(Database db) { Database = db; }
        internal Database Database { get; }
        public Transaction StartTransaction() { var t = new Transaction(this); _open.Push(t); return t; }
        public OpenCloseTransaction StartOpenCloseTransaction() { var t = new OpenCloseTransaction(this); _open.Push(t); return t; }
        public Transaction TopTransaction => _open.Count > 0 ? _open.Peek() : null;
        public int NumberOfActiveTransactions => _open.Count;
        /// <summary>
        /// These go through ObjectId.GetObject, so a null id gives null and an erased id gives the
        /// object, whatever openErased says. AutoCAD throws in both cases.
        /// </summary>
        public DBObject GetObject(ObjectId id, OpenMode mode) => id.GetObject(mode);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) => id.GetObject(mode);
        public void AddNewlyCreatedDBObject(DBObject obj, bool add) { if (!add) obj.Erase(); }
        /// <summary>
        /// Graphics flushing does nothing in this stub, so nothing is redrawn.
        /// </summary>
        public void QueueForGraphicsFlush() { }
        public void FlushGraphics() { }
        public void EnableGraphicsFlush(bool enable) { }
        internal Transaction Below(Transaction t)
        {
            var list = _open.ToList(); var i = list.IndexOf(t);
            return i >= 0 && i + 1 < list.Count ? list[i + 1] : null;
        }
        internal void End(Transaction t)
        {
            if (_open.Contains(t)) { while (_open.Count > 0 && _open.Pop() != t) { } }
        }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices.Filters
{
    /// <summary>Base of AutoCAD's block filters (spatial and layer filters of clipped references); none is applied here.</summary>
    public abstract class Filter : DBObject { }
}

namespace Autodesk.AutoCAD.Runtime
{
    using System;
    using System.Collections.Generic;

    public abstract class DisposableWrapper : IDisposable
    {
        public bool IsDisposed { get; private set; }
        public IntPtr UnmanagedObject { get; protected set; }
        public bool AutoDelete { get; protected set; }
        public void Dispose()
        {
            if (IsDisposed) return;
            IsDisposed = true;
            DeleteUnmanagedObject();
        }
        protected virtual void DeleteUnmanagedObject() { }
    }

    public abstract class RXObject : DisposableWrapper
    {
        public virtual object Clone() => MemberwiseClone();
    }

    public class RXClass
    {
        private static readonly Dictionary<Type, RXClass> _classes = new Dictionary<Type, RXClass>();
        private readonly Type _type;
        private RXClass(Type type) { _type = type; }
        public static RXClass GetClass(Type type)
        {
            lock (_classes)
            {
                if (!_classes.TryGetValue(type, out var c)) _classes[type] = c = new RXClass(type);
                return c;
            }
        }
        private static readonly Dictionary<string, string> _names = new Dictionary<string, string>
        {
            ["DBText"] = "AcDbText", ["Polyline"] = "AcDbPolyline", ["Polyline3d"] = "AcDb3dPolyline", ["Polyline2d"] = "AcDb2dPolyline",
            ["PolylineVertex3d"] = "AcDb3dPolylineVertex", ["Vertex2d"] = "AcDb2dVertex", ["DBPoint"] = "AcDbPoint", ["DBDictionary"] = "AcDbDictionary",
            ["AttributeReference"] = "AcDbAttribute", ["Wipeout"] = "AcDbWipeout", ["Xline"] = "AcDbXline"
        };
        public string Name => _names.TryGetValue(_type.Name, out var n) ? n : "AcDb" + _type.Name;
        /// <summary>
        /// This is only the upper-cased class name, for example POLYLINE for Polyline and DBTEXT
        /// for DBText. AutoCAD gives DXF names such as LWPOLYLINE and TEXT.
        /// </summary>
        public string DxfName => _type.Name.ToUpperInvariant();
        public bool IsDerivedFrom(RXClass other) => other._type.IsAssignableFrom(_type);
        public override string ToString() => Name;
    }

}
