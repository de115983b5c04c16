// Stand-in for Autodesk.AutoCAD.DatabaseServices (AutoCAD .NET API): layouts, their plot settings and the layout manager.
using System;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>
    /// In-memory imitation of AutoCAD layouts, plot settings, the layout manager, host services and
    /// annotation scales, all working on the current working database.
    /// </summary>
    public enum PlotPaperUnit { Inches = 0, Millimeters = 1, Pixels = 2 }
    public enum PlotRotation { Degrees000 = 0, Degrees090 = 1, Degrees180 = 2, Degrees270 = 3 }
    public enum StdScaleType { ScaleToFit = 0, StdScale1To1 = 16 }

    public struct CustomScale
    {
        public CustomScale(double numerator, double denominator) { Numerator = numerator; Denominator = denominator; }
        public double Numerator { get; }
        public double Denominator { get; }
    }

    public struct Extents2d
    {
        public Extents2d(Point2d min, Point2d max) { MinPoint = min; MaxPoint = max; }
        public Extents2d(double x1, double y1, double x2, double y2) : this(new Point2d(x1, y1), new Point2d(x2, y2)) { }
        public Point2d MinPoint { get; }
        public Point2d MaxPoint { get; }
    }

    public class PlotSettings : DBObject
    {
        /// <summary>An A4 sheet in millimetres, landscape, 1:1, with 5 mm margins.</summary>
        public Point2d PlotPaperSize { get; internal set; } = new Point2d(297, 210);
        public PlotPaperUnit PlotPaperUnits { get; internal set; } = PlotPaperUnit.Millimeters;
        public PlotRotation PlotRotation { get; internal set; } = PlotRotation.Degrees000;
        public CustomScale CustomPrintScale { get; internal set; } = new CustomScale(1, 1);
        public Extents2d PlotPaperMargins { get; internal set; } = new Extents2d(5, 5, 5, 5);
        public Point2d PlotOrigin { get; internal set; }
        public string PlotConfigurationName { get; internal set; } = "None";
        public string CanonicalMediaName { get; internal set; } = "ISO_A4_(297.00_x_210.00_MM)";
    }

    public class Layout : PlotSettings
    {
        public string LayoutName { get; set; }
        public int TabOrder { get; set; }
        /// <summary>
        /// AutoCAD reports whether this is the model-space layout; this stub only compares
        /// LayoutName with "Model", so renaming a layout changes the answer.
        /// </summary>
        public bool ModelType => LayoutName == "Model";
        public bool TabSelected { get; set; }
        public ObjectId BlockTableRecordId { get; internal set; }
        public ObjectIdCollection GetViewports() =>
            new ObjectIdCollection(((BlockTableRecord)BlockTableRecordId.Target).Cast<ObjectId>().Where(i => i.Target is Viewport).ToArray());
        /// <summary>
        /// Does nothing here, whereas AutoCAD's Initialize sets up a new layout, including its
        /// default paper-space viewport.
        /// </summary>
        public void Initialize() { }
    }

    public class PlotSettingsValidator
    {
        public static PlotSettingsValidator Current { get; } = new PlotSettingsValidator();
        public void RefreshLists(PlotSettings plotSettings) { }
        /// <summary>
        /// These setters assign the value without any validation, while AutoCAD's validator checks
        /// settings against the plot device and media and can throw.
        /// </summary>
        public void SetPlotRotation(PlotSettings ps, PlotRotation r) => ps.PlotRotation = r;
        public void SetCustomPrintScale(PlotSettings ps, CustomScale s) => ps.CustomPrintScale = s;
    }

    /// <summary>The layouts of the working drawing.</summary>
    public class LayoutManager
    {
        public static LayoutManager Current { get; } = new LayoutManager();
        private static Database Db => HostApplicationServices.WorkingDatabase ?? throw new Runtime.Exception(ErrorStatus.NoDatabase);
        private static DBDictionary Layouts => (DBDictionary)Db.LayoutDictionaryId.Target;
        public string CurrentLayout
        {
            get => ((Layout)Db.CurrentSpaceId.Target.Let(b => ((BlockTableRecord)b).LayoutId.Target)).LayoutName;
            set => SetCurrentLayoutId(GetLayoutId(value));
        }
        public int LayoutCount => Layouts.Count;
        public ObjectId GetLayoutId(string name) => Layouts.Contains(name) ? Layouts.GetAt(name) : ObjectId.Null;
        public bool LayoutExists(string name) => Layouts.Contains(name);
        public void SetCurrentLayoutId(ObjectId layoutId)
        {
            var l = (Layout)layoutId.Target; Db.CurrentSpaceId = l.BlockTableRecordId; Db.TileMode = l.LayoutName == "Model";
        }
        public ObjectId CreateLayout(string name)
        {
            var db = Db; var bt = (BlockTable)db.BlockTableId.Target;
            var n = bt.Cast<ObjectId>().Count(i => ((BlockTableRecord)i.Target).Name.StartsWith(BlockTableRecord.PaperSpace));
            var btr = bt.Add(new BlockTableRecord { Name = BlockTableRecord.PaperSpace + (n - 1) });
            var l = new Layout { LayoutName = name, TabOrder = Layouts.Count };
            var id = Layouts.SetAt(name, l); l.BlockTableRecordId = btr; ((BlockTableRecord)btr.Target).LayoutId = id;
            return id;
        }
        /// <summary>A new layout with the same plot settings and a copy of the source's entities.</summary>
        public void CloneLayout(string copyName, string newName, int newTabOrder)
        {
            var src = (Layout)GetLayoutId(copyName).Target;
            var id = CreateLayout(newName); var l = (Layout)id.Target;
            // Only these plot settings are carried over; PlotConfigurationName and
            // CanonicalMediaName keep their defaults, whereas AutoCAD's clone takes the source
            // layout's settings in full.
            l.TabOrder = newTabOrder; l.PlotPaperSize = src.PlotPaperSize; l.PlotPaperUnits = src.PlotPaperUnits; l.PlotRotation = src.PlotRotation;
            l.CustomPrintScale = src.CustomPrintScale; l.PlotPaperMargins = src.PlotPaperMargins; l.PlotOrigin = src.PlotOrigin;
            var to = (BlockTableRecord)l.BlockTableRecordId.Target;
            foreach (ObjectId e in (BlockTableRecord)src.BlockTableRecordId.Target) to.AppendEntity((Entity)e.Target.Clone());
        }
        /// <summary>
        /// There is no guard against deleting the Model layout, which AutoCAD refuses.
        /// </summary>
        public void DeleteLayout(string name) { var id = GetLayoutId(name); Layouts.Remove(name); id.Target.Erase(); }
        public void RenameLayout(string oldName, string newName) { var id = GetLayoutId(oldName); Layouts.Remove(oldName); ((Layout)id.Target).LayoutName = newName; Layouts.SetAt(newName, id.Target); }
    }

    internal static class LetExtension
    {
        internal static TR Let<T, TR>(this T value, Func<T, TR> f) => f(value);
    }

    /// <summary>The host's services: the drawing that commands work on.</summary>
    public abstract class HostApplicationServices
    {
        public static Database WorkingDatabase { get; set; }
        public static HostApplicationServices Current { get; } = new Host();
        /// <summary>True when the user pressed Esc; nobody presses keys here.</summary>
        public virtual bool UserBreak() => false;
        private sealed class Host : HostApplicationServices { }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    using System.Collections;
    using System.Collections.Generic;

    public abstract class ObjectContext : RXObject
    {
        public abstract string Name { get; }
    }

    public class AnnotationScale : ObjectContext
    {
        private readonly string _name;
        public AnnotationScale(string name, double paperUnits, double drawingUnits) { _name = name; PaperUnits = paperUnits; DrawingUnits = drawingUnits; }
        public override string Name => _name;
        public double PaperUnits { get; }
        public double DrawingUnits { get; }
        public double Scale => PaperUnits / DrawingUnits;
    }

    public class ObjectContextCollection : IEnumerable
    {
        internal readonly List<ObjectContext> Items = new List<ObjectContext>();
        public string Name { get; internal set; }
        public void AddContext(ObjectContext context) => Items.Add(context);
        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    /// <summary>The drawing's context collections; a new drawing has the usual metric annotation scales.</summary>
    public class ObjectContextManager
    {
        private readonly Dictionary<string, ObjectContextCollection> _collections = new Dictionary<string, ObjectContextCollection>();
        internal ObjectContextManager()
        {
            var scales = new ObjectContextCollection { Name = "ACDB_ANNOTATIONSCALES" };
            foreach (var d in new[] { 1, 2, 5, 10, 20, 25, 50, 100, 200, 250, 500, 1000 }) scales.AddContext(new AnnotationScale("1:" + d, 1, d));
            _collections[scales.Name] = scales;
        }
        public ObjectContextCollection GetContextCollection(string collectionName) => _collections.TryGetValue(collectionName, out var c) ? c : null;
    }
}
