// Stand-in for the AutoCAD sheet-set COM library (ACSMCOMPONENTS26Lib). There is no COM here: the sheet-set manager
// keeps its open sheet sets in memory. OpenDatabase reads a sheet set from a JSON file of this stand-in's own
// (a sheet set with subsets, sheets, layout references and custom properties); a .dst file of AutoCAD's cannot be read.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;

namespace ACSMCOMPONENTS26Lib
{
    public enum AcSmLockStatus { AcSmLockStatus_UnLocked = 0, AcSmLockStatus_Locked_Local = 1, AcSmLockStatus_Locked_Remote = 2, AcSmLockStatus_Locked_ReadOnly = 4, AcSmLockStatus_Locked_NotConnected = 8, AcSmLockStatus_Locked_AccessDenied = 16 }

    public interface IAcSmPersist
    {
        string GetTypeName();
        AcSmDatabase GetDatabase();
    }

    public interface IAcSmComponent : IAcSmPersist
    {
        string GetName();
        void SetName(string name);
    }

    public interface IAcSmObjectId { string GetHandle(); }

    public interface IAcSmEnumDatabase { IAcSmPersist Next(); void Reset(); }
    public interface IAcSmEnumComponent { IAcSmComponent Next(); void Reset(); }
    public interface IAcSmEnumProperty { void Next(out string propName, out AcSmCustomPropertyValue ppValue); void Reset(); }

    public interface IAcSmSheet2 : IAcSmComponent
    {
        string GetRevisionNumber();
        void SetRevisionNumber(string value);
    }

    internal class Enumerator<T> where T : class
    {
        private readonly IList<T> _items; private int _i;
        public Enumerator(IList<T> items) { _items = items; }
        public T Next() => _i < _items.Count ? _items[_i++] : null;
        public void Reset() => _i = 0;
    }

    internal class EnumDatabase : IAcSmEnumDatabase
    {
        private readonly Enumerator<IAcSmPersist> _e;
        public EnumDatabase(IList<IAcSmPersist> items) { _e = new Enumerator<IAcSmPersist>(items); }
        public IAcSmPersist Next() => _e.Next();
        public void Reset() => _e.Reset();
    }

    internal class EnumComponent : IAcSmEnumComponent
    {
        private readonly Enumerator<IAcSmComponent> _e;
        public EnumComponent(IList<IAcSmComponent> items) { _e = new Enumerator<IAcSmComponent>(items); }
        public IAcSmComponent Next() => _e.Next();
        public void Reset() => _e.Reset();
    }

    public class AcSmSheetSetMgr
    {
        private static readonly List<AcSmDatabase> _open = new List<AcSmDatabase>();

        public IAcSmEnumDatabase GetDatabaseEnumerator() { lock (_open) return new EnumDatabase(_open.Cast<IAcSmPersist>().ToList()); }

        /// <summary>Opens the sheet set file (or gives the one already open).</summary>
        public AcSmDatabase OpenDatabase(string fileName, bool failIfAlreadyOpen)
        {
            lock (_open)
            {
                var full = Path.GetFullPath(fileName);
                var db = _open.FirstOrDefault(d => d.FileName == full);
                if (db != null)
                {
                    if (failIfAlreadyOpen) throw new InvalidOperationException("Sheet set already open: " + fileName);
                    return db;
                }
                db = AcSmDatabase.Load(full);
                _open.Add(db);
                return db;
            }
        }

        public void Close(AcSmDatabase db) { lock (_open) _open.Remove(db); }
    }

    public class AcSmDatabase : IAcSmPersist
    {
        private AcSmLockStatus _lock;
        internal string FileName;
        internal AcSmSheetSet SheetSet;
        public string GetTypeName() => "AcSmDatabase";
        public AcSmDatabase GetDatabase() => this;
        public AcSmSheetSet GetSheetSet() => SheetSet;
        public string GetFileName() => FileName;
        public AcSmLockStatus GetLockStatus() => _lock;
        public void LockDb(object lockingObject) => _lock = AcSmLockStatus.AcSmLockStatus_Locked_Local;
        /// <summary>Releases the lock; with commit, the sheet set is written back to its file.</summary>
        public void UnlockDb(object lockingObject, bool bCommit)
        {
            if (bCommit) Save();
            _lock = AcSmLockStatus.AcSmLockStatus_UnLocked;
        }

        internal static AcSmDatabase Load(string fileName)
        {
            var db = new AcSmDatabase { FileName = fileName };
            SheetSetFile data = null;
            if (File.Exists(fileName))
                using (var s = File.OpenRead(fileName)) data = (SheetSetFile)new DataContractJsonSerializer(typeof(SheetSetFile)).ReadObject(s);
            data = data ?? new SheetSetFile { Name = Path.GetFileNameWithoutExtension(fileName) };
            db.SheetSet = new AcSmSheetSet(db, data.Name);
            Fill(db, db.SheetSet.Components, data);
            return db;
        }

        private static void Fill(AcSmDatabase db, List<IAcSmComponent> into, SubsetData data)
        {
            foreach (var sh in data.Sheets ?? new List<SheetData>())
                into.Add(new AcSmSheet(db, sh));
            foreach (var sub in data.Subsets ?? new List<SubsetData>())
            {
                var s = new AcSmSubset(db, sub.Name);
                Fill(db, s.Components, sub);
                into.Add(s);
            }
        }

        private void Save()
        {
            var data = new SheetSetFile { Name = SheetSet.GetName() };
            Store(SheetSet.Components, data);
            using (var s = File.Create(FileName)) new DataContractJsonSerializer(typeof(SheetSetFile)).WriteObject(s, data);
        }

        private static void Store(List<IAcSmComponent> from, SubsetData data)
        {
            data.Sheets = from.OfType<AcSmSheet>().Select(s => s.Data).ToList();
            data.Subsets = from.OfType<AcSmSubset>().Select(s => { var d = new SubsetData { Name = s.GetName() }; Store(s.Components, d); return d; }).ToList();
        }
    }

    public abstract class AcSmComponentBase : IAcSmComponent
    {
        protected readonly AcSmDatabase Db;
        protected AcSmComponentBase(AcSmDatabase db) { Db = db; }
        public abstract string GetTypeName();
        public AcSmDatabase GetDatabase() => Db;
        public abstract string GetName();
        public abstract void SetName(string name);
        protected void CheckLock()
        {
            if (Db.GetLockStatus() != AcSmLockStatus.AcSmLockStatus_Locked_Local) throw new InvalidOperationException("The sheet set database is not locked for writing.");
        }
    }

    public class AcSmSheetSet : AcSmComponentBase
    {
        private string _name;
        internal readonly List<IAcSmComponent> Components = new List<IAcSmComponent>();
        internal AcSmSheetSet(AcSmDatabase db, string name) : base(db) { _name = name; }
        public override string GetTypeName() => "AcSmSheetSet";
        public override string GetName() => _name;
        public override void SetName(string name) { CheckLock(); _name = name; }
        public IAcSmEnumComponent GetSheetEnumerator() => new EnumComponent(Components);
    }

    public class AcSmSubset : AcSmComponentBase
    {
        private string _name;
        internal readonly List<IAcSmComponent> Components = new List<IAcSmComponent>();
        internal AcSmSubset(AcSmDatabase db, string name) : base(db) { _name = name; }
        public override string GetTypeName() => "AcSmSubset";
        public override string GetName() => _name;
        public override void SetName(string name) { CheckLock(); _name = name; }
        public IAcSmEnumComponent GetSheetEnumerator() => new EnumComponent(Components);
    }

    internal class AcSmObjectId : IAcSmObjectId
    {
        private readonly string _handle;
        public AcSmObjectId(string handle) { _handle = handle; }
        public string GetHandle() => _handle;
    }

    public class AcSmSheet : AcSmComponentBase, IAcSmSheet2
    {
        internal readonly SheetData Data;
        private readonly IAcSmObjectId _id;
        private readonly AcSmCustomPropertyBag _bag;
        internal AcSmSheet(AcSmDatabase db, SheetData data) : base(db)
        {
            Data = data; _id = new AcSmObjectId(Guid.NewGuid().ToString("N"));
            Data.Properties = Data.Properties ?? new List<PropertyData>();
            _bag = new AcSmCustomPropertyBag(this);
        }
        public override string GetTypeName() => "AcSmSheet";
        public override string GetName() => Data.Title;
        public override void SetName(string name) => SetTitle(name);
        public IAcSmObjectId GetObjectId() => _id;
        public string GetNumber() => Data.Number;
        public void SetNumber(string value) { CheckLock(); Data.Number = value; }
        public string GetTitle() => Data.Title;
        public void SetTitle(string value) { CheckLock(); Data.Title = value; }
        public string GetRevisionNumber() => Data.RevisionNumber;
        public void SetRevisionNumber(string value) { CheckLock(); Data.RevisionNumber = value; }
        public AcSmAcDbLayoutReference GetLayout() => new AcSmAcDbLayoutReference(Data);
        public AcSmCustomPropertyBag GetCustomPropertyBag() => _bag;
        internal void Check() => CheckLock();
    }

    public class AcSmAcDbLayoutReference
    {
        private readonly SheetData _d;
        internal AcSmAcDbLayoutReference(SheetData d) { _d = d; }
        public string GetFileName() => _d.DrawingFile;
        public string GetAcDbHandle() => _d.LayoutHandle;
        public string GetName() => _d.LayoutName;
    }

    public class AcSmCustomPropertyValue
    {
        internal PropertyData Data;
        internal AcSmCustomPropertyValue(PropertyData data) { Data = data; }
        public object GetValue() => Data.Value;
        public void SetValue(object value) => Data.Value = Convert.ToString(value);
    }

    public class AcSmCustomPropertyBag
    {
        private readonly AcSmSheet _sheet;
        internal AcSmCustomPropertyBag(AcSmSheet sheet) { _sheet = sheet; }
        public IAcSmEnumProperty GetPropertyEnumerator() => new EnumProperty(_sheet.Data.Properties);
        public AcSmCustomPropertyValue GetProperty(string name)
        {
            var p = _sheet.Data.Properties.FirstOrDefault(x => x.Name == name);
            return p == null ? null : new AcSmCustomPropertyValue(p);
        }
        public void SetProperty(string name, AcSmCustomPropertyValue value)
        {
            _sheet.Check();
            var p = _sheet.Data.Properties.FirstOrDefault(x => x.Name == name);
            if (p == null) _sheet.Data.Properties.Add(new PropertyData { Name = name, Value = value.Data.Value });
            else p.Value = value.Data.Value;
        }

        private class EnumProperty : IAcSmEnumProperty
        {
            private readonly List<PropertyData> _props; private int _i;
            public EnumProperty(List<PropertyData> props) { _props = props; }
            public void Next(out string propName, out AcSmCustomPropertyValue ppValue)
            {
                if (_i < _props.Count) { propName = _props[_i].Name; ppValue = new AcSmCustomPropertyValue(new PropertyData { Name = _props[_i].Name, Value = _props[_i].Value }); _i++; }
                else { propName = null; ppValue = null; }
            }
            public void Reset() => _i = 0;
        }
    }

    // The sheet set file of this stand-in.
    [DataContract] public class SubsetData { [DataMember] public string Name; [DataMember] public List<SheetData> Sheets; [DataMember] public List<SubsetData> Subsets; }
    [DataContract] public class SheetSetFile : SubsetData { }
    [DataContract] public class SheetData
    {
        [DataMember] public string Number; [DataMember] public string Title; [DataMember] public string RevisionNumber;
        [DataMember] public string DrawingFile; [DataMember] public string LayoutHandle; [DataMember] public string LayoutName;
        [DataMember] public List<PropertyData> Properties;
    }
    [DataContract] public class PropertyData { [DataMember] public string Name; [DataMember] public string Value; }
}
