// Stand-in for Autodesk.AutoCAD.DatabaseServices (AutoCAD .NET API): the drawing database kept in memory,
// with its symbol tables, named-object dictionary and layouts.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Database : DisposableWrapper
    {
        private long _nextHandle = 0x20;
        private readonly Dictionary<long, DBObject> _objects = new Dictionary<long, DBObject>();
        internal HashSet<string> RegApps => new HashSet<string>(((RegAppTable)RegAppTableId.Target).Names, StringComparer.OrdinalIgnoreCase);

        public Database() : this(true, true) { }

        /// <summary>A new drawing: the tables, layer 0, the standard text style and line types, model space and one paper-space layout.</summary>
        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            TransactionManager = new TransactionManager(this);
            BlockTableId = AddObject(new BlockTable(), ObjectId.Null);
            LayerTableId = AddObject(new LayerTable(), ObjectId.Null);
            TextStyleTableId = AddObject(new TextStyleTable(), ObjectId.Null);
            LinetypeTableId = AddObject(new LinetypeTable(), ObjectId.Null);
            RegAppTableId = AddObject(new RegAppTable(), ObjectId.Null);
            NamedObjectsDictionaryId = AddObject(new DBDictionary(), ObjectId.Null);
            LayoutDictionaryId = AddObject(new DBDictionary(), NamedObjectsDictionaryId);
            ((DBDictionary)NamedObjectsDictionaryId.Target).SetAt("ACAD_LAYOUT", LayoutDictionaryId.Target);
            // Both arguments are ignored. This stub always builds the default drawing, while
            // AutoCAD with buildDefaultDrawing set to false gives an empty database meant to be
            // filled by ReadDwgFile.
            Clayer = AddRecord(LayerTableId, new LayerTableRecord { Name = "0" });
            Textstyle = AddRecord(TextStyleTableId, new TextStyleTableRecord { Name = "Standard" });
            foreach (var lt in new[] { "ByBlock", "ByLayer", "Continuous" }) AddRecord(LinetypeTableId, new LinetypeTableRecord { Name = lt });
            AddRecord(RegAppTableId, new RegAppTableRecord { Name = "ACAD" });
            var ms = AddRecord(BlockTableId, new BlockTableRecord { Name = BlockTableRecord.ModelSpace });
            var ps = AddRecord(BlockTableId, new BlockTableRecord { Name = BlockTableRecord.PaperSpace });
            var model = new Layout { LayoutName = "Model", TabOrder = 0 };
            AddObject(model, LayoutDictionaryId); model.BlockTableRecordId = ms;
            ((BlockTableRecord)ms.Target).LayoutId = model.ObjectId;
            ((DBDictionary)LayoutDictionaryId.Target).SetAt("Model", model);
            var l1 = new Layout { LayoutName = "Layout1", TabOrder = 1 };
            AddObject(l1, LayoutDictionaryId); l1.BlockTableRecordId = ps;
            ((BlockTableRecord)ps.Target).LayoutId = l1.ObjectId;
            ((DBDictionary)LayoutDictionaryId.Target).SetAt("Layout1", l1);
            CurrentSpaceId = ms;
        }

        private ObjectId _tableStyles, _tablestyle;
        /// <summary>The table styles (made with the Standard style when first asked for).</summary>
        public ObjectId TableStyleDictionaryId
        {
            get
            {
                if (!_tableStyles.IsNull) return _tableStyles;
                var d = new DBDictionary();
                _tableStyles = ((DBDictionary)NamedObjectsDictionaryId.Target).SetAt("ACAD_TABLESTYLE", d);
                _tablestyle = d.SetAt("Standard", new TableStyle { Name = "Standard" });
                return _tableStyles;
            }
        }
        public ObjectId Tablestyle { get { var _ = TableStyleDictionaryId; return _tablestyle; } set => _tablestyle = value; }

        /// <summary>Raised for each object that an outermost transaction opened, when it commits.</summary>
        public event ObjectEventHandler ObjectModified;
        internal void RaiseObjectModified(DBObject o) => ObjectModified?.Invoke(this, new ObjectEventArgs(o));

        private ObjectId AddRecord(ObjectId tableId, SymbolTableRecord r) => ((SymbolTable)tableId.Target).Add(r);

        /// <summary>Gives the object a handle and an id in this drawing.</summary>
        internal ObjectId AddObject(DBObject obj, ObjectId owner)
        {
            if (obj.Database == this && !obj.ObjectId.IsNull) return obj.ObjectId;
            obj.Database = this;
            obj.Handle = new Handle(_nextHandle++);
            obj.ObjectId = new ObjectId(obj);
            obj.OwnerId = owner;
            obj.IsNewObject = true;
            _objects[obj.Handle.Value] = obj;
            TransactionManager?.TopTransaction?.Added.Add(obj);
            obj.OnAddedToDatabase();
            return obj.ObjectId;
        }

        public TransactionManager TransactionManager { get; }
        public ObjectId BlockTableId { get; }
        public ObjectId LayerTableId { get; }
        public ObjectId TextStyleTableId { get; }
        public ObjectId LinetypeTableId { get; }
        public ObjectId RegAppTableId { get; }
        public ObjectId NamedObjectsDictionaryId { get; }
        public ObjectId LayoutDictionaryId { get; }
        public ObjectId CurrentSpaceId { get; set; }
        public ObjectId Clayer { get; set; }
        public ObjectId Textstyle { get; set; }
        public ObjectId Celtype { get; set; }
        public string Filename { get; set; } = "";
        public string OriginalFileName => Filename;
        public bool TileMode { get; set; } = true;
        public double Ltscale { get; set; } = 1;
        public double Pdsize { get; set; }
        public int Pdmode { get; set; }
        public int Lunits { get; set; } = 2;
        public int Luprec { get; set; } = 4;
        public int Auprec { get; set; }
        public Point3d Ucsorg { get; set; }
        public Vector3d Ucsxdir { get; set; } = Vector3d.XAxis;
        public Vector3d Ucsydir { get; set; } = Vector3d.YAxis;
        public double Elevation { get; set; }
        public bool Pickstyle { get; set; }
        public object Insunits { get; set; }

        public ObjectId GetObjectId(bool createIfNotFound, Handle handle, int reserved)
        {
            if (_objects.TryGetValue(handle.Value, out var o)) return o.ObjectId;
            // The stub throws for any unknown handle and ignores createIfNotFound, whereas AutoCAD
            // can make a new id for the handle when that argument is true.
            throw new Runtime.Exception(ErrorStatus.UnknownHandle);
        }

        public bool TryGetObjectId(Handle handle, out ObjectId id)
        {
            id = _objects.TryGetValue(handle.Value, out var o) ? o.ObjectId : ObjectId.Null;
            return !id.IsNull;
        }

        /// <summary>Every object of the drawing (not erased), in the order they were added.</summary>
        internal IEnumerable<DBObject> Objects => _objects.Values.Where(o => !o.IsErased);

        /// <summary>
        /// Writes a one-line text file instead of a DWG drawing and ignores the version argument,
        /// where AutoCAD writes the drawing in the requested DWG format.
        /// </summary>
        public void SaveAs(string fileName, DwgVersion version) { Filename = fileName; System.IO.File.WriteAllText(fileName, "in-memory drawing of the AutoCAD stand-in\n"); }
        /// <summary>
        /// Opens a drawing file. The stand-in cannot read AutoCAD's DWG format: the file must exist, and the drawing
        /// read from it is empty. Windows paths (with \) are taken as paths of this machine.
        /// </summary>
        public void ReadDwgFile(string fileName, FileOpenMode mode, bool allowCPConversion, string password)
        {
            fileName = fileName.Replace('\\', System.IO.Path.DirectorySeparatorChar);
            if (!System.IO.File.Exists(fileName)) throw new Runtime.Exception(ErrorStatus.FileNotFound, "File not found: " + fileName);
            Filename = fileName;
        }
        public void ReadDwgFile(string fileName, System.IO.FileShare share, bool allowCPConversion, string password) => ReadDwgFile(fileName, FileOpenMode.OpenForReadAndAllShare, allowCPConversion, password);
        /// <summary>
        /// Empty in this stub. In AutoCAD it loads every object still in the file into memory and,
        /// when closeFile is true, releases the file.
        /// </summary>
        public void CloseInput(bool closeFile) { }

        public ObjectContextManager ObjectContextManager { get; } = new ObjectContextManager();

        /// <summary>Copies the model space of the source drawing into a new block of this one; "*U" makes it anonymous.</summary>
        public ObjectId Insert(string blockName, Database dataBase, bool preserveSourceDatabase)
        {
            // preserveSourceDatabase is ignored and only the source's model-space entities are
            // copied. AutoCAD's Insert also brings in the layers, styles and other records those
            // entities refer to.
            var bt = (BlockTable)BlockTableId.Target;
            if (blockName == "*U") { int i = 1; while (bt.Has("*U" + i)) i++; blockName = "*U" + i; }
            var btr = new BlockTableRecord { Name = blockName };
            var id = bt.Add(btr);
            var srcMs = (BlockTableRecord)((BlockTable)dataBase.BlockTableId.Target)[BlockTableRecord.ModelSpace].Target;
            foreach (ObjectId e in srcMs) btr.AppendEntity((Entity)e.Target.Clone());
            return id;
        }

        /// <summary>Copies block definitions (with their entities) of another drawing into this one's block table.</summary>
        public void WblockCloneObjects(ObjectIdCollection identifiers, ObjectId id, IdMapping mapping, DuplicateRecordCloning cloning, bool deferTranslation)
        {
            var bt = (BlockTable)id.Target;
            foreach (ObjectId src in identifiers)
            {
                if (!(src.Target is BlockTableRecord s)) continue;
                // With Replace the existing record is not overwritten as in AutoCAD: bt.Add below
                // then throws DuplicateRecordName. The mapping and deferTranslation arguments are
                // ignored, and no source-to-clone pairs are recorded.
                if (bt.Has(s.Name) && cloning == DuplicateRecordCloning.Ignore) continue;
                var btr = new BlockTableRecord { Name = s.Name, Origin = s.Origin };
                bt.Add(btr);
                foreach (ObjectId e in s) btr.AppendEntity((Entity)e.Target.Clone());
            }
        }
    }

    public enum DuplicateRecordCloning { NotApplicable = 0, Ignore = 1, Replace = 2 }
    /// <summary>
    /// Holds nothing here, while AutoCAD's IdMapping records the id of each source object together
    /// with the id of its clone.
    /// </summary>
    public class IdMapping : IDisposable { public void Dispose() { } }

    public abstract class SymbolTableRecord : DBObject
    {
        public virtual string Name { get; set; }
        public bool IsDependent => Name != null && Name.Contains("|");
    }

    public abstract class SymbolTable : DBObject, IEnumerable
    {
        internal readonly List<ObjectId> Records = new List<ObjectId>();
        internal IEnumerable<string> Names => Records.Where(r => !r.IsErased).Select(r => ((SymbolTableRecord)r.Target).Name);
        public ObjectId Add(SymbolTableRecord record)
        {
            if (Has(record.Name)) throw new Runtime.Exception(ErrorStatus.DuplicateRecordName);
            var id = Database.AddObject(record, ObjectId);
            Records.Add(id);
            return id;
        }
        public bool Has(string name) => !Find(name).IsNull;
        public bool Has(ObjectId id) => Records.Contains(id) && !id.IsErased;
        public ObjectId this[string name]
        {
            get { var id = Find(name); if (id.IsNull) throw new Runtime.Exception(ErrorStatus.KeyNotFound); return id; }
        }
        private ObjectId Find(string name) =>
            Records.FirstOrDefault(r => !r.IsErased && string.Equals(((SymbolTableRecord)r.Target).Name, name, StringComparison.OrdinalIgnoreCase));
        public IEnumerator GetEnumerator() => Records.Where(r => !r.IsErased).ToList().GetEnumerator();
    }

    public delegate void ObjectEventHandler(object sender, ObjectEventArgs e);
    public class ObjectEventArgs : EventArgs { public ObjectEventArgs(DBObject o) { DBObject = o; } public DBObject DBObject { get; } }

    public class BlockTable : SymbolTable { }
    public class LayerTable : SymbolTable { }
    public class TextStyleTable : SymbolTable { }
    public class LinetypeTable : SymbolTable { }
    public class RegAppTable : SymbolTable { }

    public class RegAppTableRecord : SymbolTableRecord { }

    public class TextStyleTableRecord : SymbolTableRecord
    {
        public double TextSize { get; set; }
        public string FileName { get; set; } = "txt";
    }

    public class LinetypeTableRecord : SymbolTableRecord
    {
        public string AsciiDescription { get; set; } = "";
    }

    public class LayerTableRecord : SymbolTableRecord
    {
        public Colors.Color Color { get; set; } = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7);
        public bool IsFrozen { get; set; }
        public bool IsOff { get; set; }
        public bool IsLocked { get; set; }
        public bool IsPlottable { get; set; } = true;
        public ObjectId LinetypeObjectId { get; set; }
        public LineWeight LineWeight { get; set; } = LineWeight.ByLineWeightDefault;
        public string Description { get; set; } = "";
        public Transparency Transparency { get; set; }
    }

    public struct Transparency
    {
        public Transparency(byte alpha) { Alpha = alpha; }
        public byte Alpha { get; }
    }

    public class BlockTableRecord : SymbolTableRecord, IEnumerable
    {
        public const string ModelSpace = "*Model_Space";
        public const string PaperSpace = "*Paper_Space";
        internal readonly List<ObjectId> Entities = new List<ObjectId>();
        public ObjectId LayoutId { get; internal set; }
        public Point3d Origin { get; set; }
        public bool IsLayout => !LayoutId.IsNull;
        public bool IsAnonymous => Name != null && Name.StartsWith("*") && !IsLayout;
        public bool IsFromExternalReference { get; set; }
        public bool HasAttributeDefinitions => this.Cast<ObjectId>().Any(id => id.Target is AttributeDefinition);
        public string Comments { get; set; } = "";
        public ObjectId DrawOrderTableId { get { if (_dot == null) { _dot = new DrawOrderTable(this); Database.AddObject(_dot, ObjectId); } return _dot.ObjectId; } }
        private DrawOrderTable _dot;

        /// <summary>Adds the entity to this block (owner) and to the drawing.</summary>
        public ObjectId AppendEntity(Entity entity)
        {
            if (entity.Database != null && entity.Database != Database) throw new Runtime.Exception(ErrorStatus.WrongDatabase);
            var id = Database.AddObject(entity, ObjectId);
            entity.OwnerId = ObjectId;
            if (string.IsNullOrEmpty(entity.LayerName)) entity.SetDatabaseDefaults(Database);
            Entities.Add(id);
            _dot?.Order.Add(id);
            return id;
        }

        /// <summary>The block's entities that are not erased, in the order they were added.</summary>
        public IEnumerator GetEnumerator() => Entities.Where(e => !e.IsErased).ToList().GetEnumerator();
        public ObjectIdCollection GetBlockReferenceIds(bool directOnly, bool forceValidity) =>
            new ObjectIdCollection(Database.Objects.OfType<BlockReference>().Where(b => b.BlockTableRecord == ObjectId).Select(b => b.ObjectId).ToArray());
    }

    /// <summary>Draw order of a block's entities, from back to front.</summary>
    public class DrawOrderTable : DBObject
    {
        internal readonly List<ObjectId> Order;
        internal DrawOrderTable(BlockTableRecord owner) { Order = new List<ObjectId>(owner.Entities); }
        public ObjectIdCollection GetFullDrawOrder(byte honorSortentsMask) => new ObjectIdCollection(Order.Where(i => !i.IsErased).ToArray());
        public void MoveToTop(ObjectIdCollection ids) { foreach (var id in ids) { Order.Remove(id); Order.Add(id); } }
        public void MoveToBottom(ObjectIdCollection ids) { for (int i = ids.Count - 1; i >= 0; i--) { Order.Remove(ids[i]); Order.Insert(0, ids[i]); } }
        public void MoveAbove(ObjectIdCollection ids, ObjectId target) { foreach (var id in ids) Order.Remove(id); Order.InsertRange(Order.IndexOf(target) + 1, ids); }
        public void MoveBelow(ObjectIdCollection ids, ObjectId target) { foreach (var id in ids) Order.Remove(id); Order.InsertRange(Order.IndexOf(target), ids); }
        public void SetRelativeDrawOrder(ObjectIdCollection ids) { var pos = ids.Select(i => Order.IndexOf(i)).OrderBy(i => i).ToList(); for (int k = 0; k < pos.Count; k++) Order[pos[k]] = ids[k]; }
    }

    public class DBDictionary : DBObject, IEnumerable
    {
        private readonly SortedDictionary<string, ObjectId> _items = new SortedDictionary<string, ObjectId>(StringComparer.OrdinalIgnoreCase);
        public ObjectId SetAt(string key, DBObject value)
        {
            var id = Database.AddObject(value, ObjectId);
            _items[key] = id;
            return id;
        }
        public bool Contains(string key) => _items.TryGetValue(key, out var id) && !id.IsErased;
        public bool Contains(ObjectId id) => _items.ContainsValue(id);
        public ObjectId GetAt(string key) { if (!Contains(key)) throw new Runtime.Exception(ErrorStatus.KeyNotFound); return _items[key]; }
        public ObjectId this[string key] => GetAt(key);
        public void Remove(string key) => _items.Remove(key);
        public int Count => _items.Count(i => !i.Value.IsErased);
        public string NameAt(ObjectId id) => _items.FirstOrDefault(i => i.Value == id).Key;
        public IEnumerator GetEnumerator() => _items.Where(i => !i.Value.IsErased).Select(i => new DBDictionaryEntry(i.Key, i.Value)).ToList().GetEnumerator();
    }

    public struct DBDictionaryEntry
    {
        public DBDictionaryEntry(string key, ObjectId value) { Key = key; Value = value; }
        public string Key { get; }
        public ObjectId Value { get; }
        public ObjectId m_value => Value;
    }

    public class Xrecord : DBObject
    {
        public ResultBuffer Data { get; set; }
        public bool XlateReferences { get; set; }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    using Autodesk.AutoCAD.Geometry;

    public class ViewTableRecord : SymbolTableRecord
    {
        public double Height { get; set; }
        public double Width { get; set; }
        public Point2d CenterPoint { get; set; }
        public Point3d Target { get; set; }
        public Vector3d ViewDirection { get; set; } = Vector3d.ZAxis;
        public double ViewTwist { get; set; }
    }
}
