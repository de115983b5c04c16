// Stand-in for Autodesk.AutoCAD.EditorInput (AutoCAD .NET API): prompt options and results, keywords,
// selection sets and filters, and jigs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.EditorInput
{
    public enum PromptStatus { None = 5000, Modeless = 5027, Other = 5028, OK = 5100, Keyword = -5005, Cancel = -5002, Error = -5001 }

    [Flags]
    public enum UserInputControls { Accept = 0, NullResponseAccepted = 1, NoZeroResponseAccepted = 2, NoNegativeResponseAccepted = 4, DoNotEchoCancelForCtrlC = 8, DoNotUpdateLastPoint = 16, NoDwgLimitsChecking = 32, GovernedByOrthoMode = 64, Accept3dCoordinates = 128, AcceptMouseUpAsPoint = 256, AnyBlankTerminatesInput = 512, InitialBlankTerminatesInput = 1024, AcceptOtherInputString = 2048, GovernedByUCSDetect = 4096, NoZDirectionOrtho = 8192, UseBasePointElevation = 16384 }

    public class Keyword
    {
        internal Keyword(string global, string local, string display) { GlobalName = global; LocalName = local; DisplayName = display; }
        public string GlobalName { get; }
        public string LocalName { get; }
        public string DisplayName { get; }
        public bool Visible { get; set; } = true;
        public bool Enabled { get; set; } = true;
    }

    public class KeywordCollection : IEnumerable
    {
        private readonly List<Keyword> _k = new List<Keyword>();
        public void Add(string globalName) => Add(globalName, globalName, globalName);
        public void Add(string globalName, string localName) => Add(globalName, localName, localName);
        public void Add(string globalName, string localName, string displayName) => _k.Add(new Keyword(globalName, localName, displayName));
        /// <summary>
        /// Visible and enabled are dropped here, so every keyword stays shown and usable; AutoCAD
        /// hides or disables the keyword accordingly.
        /// </summary>
        public void Add(string globalName, string localName, string displayName, bool visible, bool enabled) => Add(globalName, localName, displayName);
        public void Clear() => _k.Clear();
        public int Count => _k.Count;
        public Keyword this[int i] => _k[i];
        public string Default { get; set; }
        public bool IsReadOnly => false;
        public string GetDisplayString(bool showNoDefault) => _k.Count == 0 ? "" : "[" + string.Join("/", _k.Select(k => k.DisplayName)) + "]";
        /// <summary>The keyword that the typed text stands for (its global or local name, or a unique start of one), or null.</summary>
        internal Keyword Match(string input)
        {
            if (string.IsNullOrEmpty(input)) return null;
            var exact = _k.FirstOrDefault(k => string.Equals(k.GlobalName, input, StringComparison.OrdinalIgnoreCase) || string.Equals(k.LocalName, input, StringComparison.OrdinalIgnoreCase));
            if (exact != null) return exact;
            var starts = _k.Where(k => k.LocalName.StartsWith(input, StringComparison.OrdinalIgnoreCase)).ToList();
            return starts.Count == 1 ? starts[0] : null;
        }
        public IEnumerator GetEnumerator() => _k.GetEnumerator();
    }

    public abstract class PromptOptions
    {
        protected PromptOptions() { }
        protected PromptOptions(string message) { Message = message; }
        public string Message { get; set; } = "";
        public KeywordCollection Keywords { get; } = new KeywordCollection();
        public bool AppendKeywordsToMessage { get; set; } = true;
        public bool IsReadOnly => false;
        /// <summary>
        /// Here the text from the first '[' on is dropped and each global keyword doubles as its
        /// local and display name; AutoCAD takes local names from the bracketed list.
        /// </summary>
        public void SetMessageAndKeywords(string messageAndKeywords, string globalKeywords)
        {
            var i = messageAndKeywords.IndexOf('[');
            Message = i < 0 ? messageAndKeywords : messageAndKeywords.Substring(0, i);
            Keywords.Clear();
            foreach (var g in globalKeywords.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)) Keywords.Add(g);
        }
        internal string Text => Message + (AppendKeywordsToMessage && Keywords.Count > 0 ? " " + Keywords.GetDisplayString(true) : "");
    }

    public abstract class PromptEditorOptions : PromptOptions
    {
        protected PromptEditorOptions() { }
        protected PromptEditorOptions(string message) : base(message) { }
    }

    public abstract class PromptCornerOptionsBase : PromptEditorOptions
    {
        protected PromptCornerOptionsBase() { }
        protected PromptCornerOptionsBase(string message) : base(message) { }
        public bool AllowNone { get; set; }
        public Point3d BasePoint { get; set; }
        public bool UseBasePoint { get; set; }
        public bool UseDashedLine { get; set; }
        public bool LimitsChecked { get; set; }
    }

    public class PromptPointOptions : PromptCornerOptionsBase
    {
        public PromptPointOptions(string message) : base(message) { }
        public PromptPointOptions(string messageAndKeywords, string globalKeywords) { SetMessageAndKeywords(messageAndKeywords, globalKeywords); }
        public bool AllowArbitraryInput { get; set; }
    }

    public abstract class PromptNumericalOptions : PromptEditorOptions
    {
        protected PromptNumericalOptions(string message) : base(message) { }
        public bool AllowNone { get; set; }
        public bool AllowNegative { get; set; } = true;
        public bool AllowZero { get; set; } = true;
        public bool AllowArbitraryInput { get; set; }
        public bool UseDefaultValue { get; set; }
    }

    public class PromptDoubleOptions : PromptNumericalOptions
    {
        private double _default;
        public PromptDoubleOptions(string message) : base(message) { }
        public double DefaultValue { get => _default; set { _default = value; UseDefaultValue = true; } }
    }

    public class PromptDistanceOptions : PromptDoubleOptions
    {
        public PromptDistanceOptions(string message) : base(message) { }
        public Point3d BasePoint { get; set; }
        public bool UseBasePoint { get; set; }
        public bool UseDashedLine { get; set; }
        public bool Only2d { get; set; }
    }

    public class PromptAngleOptions : PromptDoubleOptions
    {
        public PromptAngleOptions(string message) : base(message) { }
        public Point3d BasePoint { get; set; }
        public bool UseBasePoint { get; set; }
    }

    public class PromptIntegerOptions : PromptNumericalOptions
    {
        private int _default;
        public PromptIntegerOptions(string message) : base(message) { }
        public int DefaultValue { get => _default; set { _default = value; UseDefaultValue = true; } }
        public int LowerLimit { get; set; } = int.MinValue;
        public int UpperLimit { get; set; } = int.MaxValue;
    }

    public class PromptKeywordOptions : PromptEditorOptions
    {
        public PromptKeywordOptions(string message) : base(message) { }
        public PromptKeywordOptions(string messageAndKeywords, string globalKeywords) { SetMessageAndKeywords(messageAndKeywords, globalKeywords); }
        public bool AllowNone { get; set; }
        public bool AllowArbitraryInput { get; set; }
    }

    public class PromptStringOptions : PromptEditorOptions
    {
        private string _default = "";
        public PromptStringOptions(string message) : base(message) { }
        public bool AllowSpaces { get; set; }
        public string DefaultValue { get => _default; set { _default = value; UseDefaultValue = true; } }
        public bool UseDefaultValue { get; set; }
    }

    public class PromptEntityOptions : PromptEditorOptions
    {
        private readonly List<(Type type, bool exact)> _allowed = new List<(Type, bool)>();
        public PromptEntityOptions(string message) : base(message) { }
        public bool AllowNone { get; set; }
        /// <summary>
        /// Not consulted in this stub, so objects on locked layers can be picked; AutoCAD rejects
        /// them unless this is true.
        /// </summary>
        public bool AllowObjectOnLockedLayer { get; set; }
        internal string RejectMessage { get; private set; } = "";
        public void SetRejectMessage(string message) => RejectMessage = message;
        /// <summary>
        /// No reject message is required first here, unlike AutoCAD, which throws if
        /// AddAllowedClass comes before SetRejectMessage.
        /// </summary>
        public void AddAllowedClass(Type type, bool match) => _allowed.Add((type, match));
        public void RemoveAllowedClass(Type type) => _allowed.RemoveAll(a => a.type == type);
        internal bool Allows(DBObject o) => _allowed.Count == 0 || _allowed.Any(a => a.exact ? o.GetType() == a.type : a.type.IsInstanceOfType(o));
    }

    public class PromptNestedEntityOptions : PromptEntityOptions
    {
        public PromptNestedEntityOptions(string message) : base(message) { }
    }

    public class SelectionTextInputEventArgs : EventArgs
    {
        internal SelectionTextInputEventArgs(string input) { Input = input; }
        public string Input { get; }
        internal ObjectId[] Added { get; private set; } = new ObjectId[0];
        public void AddObjects(ObjectId[] ids) => Added = Added.Concat(ids).ToArray();
    }

    public delegate void SelectionTextInputEventHandler(object sender, SelectionTextInputEventArgs e);

    public class PromptSelectionOptions : PromptOptions
    {
        public string MessageForAdding { get; set; } = "";
        public string MessageForRemoval { get; set; } = "";
        public bool SingleOnly { get; set; }
        /// <summary>
        /// SinglePickInSpace and the locked-layer, space, aperture and sub-selection flags below
        /// are stored but never read in this stub, whereas AutoCAD applies them while selecting.
        /// </summary>
        public bool SinglePickInSpace { get; set; }
        public bool AllowDuplicates { get; set; }
        public bool RejectObjectsOnLockedLayers { get; set; }
        public bool RejectObjectsFromNonCurrentSpace { get; set; }
        public bool SelectEverythingInAperture { get; set; }
        public bool ForceSubSelections { get; set; }
        public bool AllowSubSelections { get; set; }
        public event SelectionTextInputEventHandler KeywordInput;
        public event SelectionTextInputEventHandler UnknownInput;
        internal ObjectId[] RaiseKeyword(object sender, string text)
        {
            var kw = Keywords.Match(text);
            var e = new SelectionTextInputEventArgs(kw?.GlobalName ?? text);
            if (kw != null && KeywordInput != null) { KeywordInput(sender, e); return e.Added; }
            if (UnknownInput != null) { UnknownInput(sender, e); return e.Added; }
            return null;
        }
    }

    public class PromptResult
    {
        internal PromptResult(PromptStatus status, string stringResult) { Status = status; StringResult = stringResult ?? ""; }
        public PromptStatus Status { get; }
        public string StringResult { get; }
        public override string ToString() => "(" + Status + "," + StringResult + ")";
    }

    public class PromptPointResult : PromptResult
    {
        internal PromptPointResult(PromptStatus status, Point3d value, string s = null) : base(status, s) { Value = value; }
        public Point3d Value { get; }
    }

    public class PromptDoubleResult : PromptResult
    {
        internal PromptDoubleResult(PromptStatus status, double value, string s = null) : base(status, s) { Value = value; }
        public double Value { get; }
    }

    public class PromptIntegerResult : PromptResult
    {
        internal PromptIntegerResult(PromptStatus status, int value, string s = null) : base(status, s) { Value = value; }
        public int Value { get; }
    }

    public class PromptEntityResult : PromptResult
    {
        internal PromptEntityResult(PromptStatus status, ObjectId id, Point3d picked, string s = null) : base(status, s) { ObjectId = id; PickedPoint = picked; }
        public ObjectId ObjectId { get; }
        public Point3d PickedPoint { get; }
    }

    public class PromptSelectionResult
    {
        internal PromptSelectionResult(PromptStatus status, SelectionSet value) { Status = status; Value = value; }
        public PromptStatus Status { get; }
        public SelectionSet Value { get; }
    }

    public enum SelectionMethod { NonGraphical = 0, PickPoint = 1, Window = 2, Crossing = 3, Fence = 4, SubEntity = 5, Unavailable = -1 }

    public class SelectedObject
    {
        public SelectedObject(ObjectId id, SelectionMethod method, IntPtr gsMarker) { ObjectId = id; SelectionMethod = method; }
        public ObjectId ObjectId { get; }
        public SelectionMethod SelectionMethod { get; }
    }

    public class SelectionSet : IEnumerable
    {
        private readonly List<ObjectId> _ids;
        internal SelectionSet(IEnumerable<ObjectId> ids) { _ids = ids.ToList(); }
        public static SelectionSet FromObjectIds(ObjectId[] ids) => new SelectionSet(ids);
        public int Count => _ids.Count;
        /// <summary>
        /// Every object reports NonGraphical and no graphics marker in this stub; AutoCAD records
        /// how each was picked.
        /// </summary>
        public SelectedObject this[int index] => new SelectedObject(_ids[index], SelectionMethod.NonGraphical, IntPtr.Zero);
        public ObjectId[] GetObjectIds() => _ids.ToArray();
        public IEnumerator GetEnumerator() => _ids.Select(i => new SelectedObject(i, SelectionMethod.NonGraphical, IntPtr.Zero)).ToList().GetEnumerator();
    }

    /// <summary>A list of DXF group codes and values that objects must match (with -4 &lt;OR, &lt;AND, &lt;NOT groups).</summary>
    public class SelectionFilter
    {
        private readonly TypedValue[] _values;
        public SelectionFilter(TypedValue[] value) { _values = value ?? new TypedValue[0]; }
        public TypedValue[] GetFilter() => _values;

        internal bool Matches(Entity e)
        {
            int i = 0;
            return MatchAll(e, ref i, null);
        }

        private bool MatchAll(Entity e, ref int i, string close)
        {
            // Any group other than OR and NOT, XOR included, combines its items with AND here;
            // AutoCAD's XOR is true for exactly one of its two items.
            bool isOr = close == "OR>", isNot = close == "NOT>";
            bool? acc = null;
            while (i < _values.Length)
            {
                var v = _values[i++];
                bool r;
                if (v.TypeCode == -4)
                {
                    var op = ((string)v.Value).Trim().ToUpperInvariant();
                    // Relational tests such as ">" or "<=" get no special handling: text ending in
                    // ">" closes a group and any other text opens one, whereas AutoCAD compares
                    // the next group's value.
                    if (op.EndsWith(">")) break;
                    r = MatchAll(e, ref i, op.TrimStart('<') + ">");
                }
                else r = MatchOne(e, v);
                acc = acc == null ? r : isOr ? acc.Value || r : acc.Value && r;
            }
            var res = acc ?? true;
            return isNot ? !res : res;
        }

        private static bool MatchOne(Entity e, TypedValue v)
        {
            switch (v.TypeCode)
            {
                case 0: return Wild(DxfName.Of(e), v.Value as string);
                case 8: return Wild(e.Layer, v.Value as string);
                case 2: return e is BlockReference b && Wild(b.Name, v.Value as string);
                case 62: return e.ColorIndex == Convert.ToInt32(v.Value);
                case 410:
                    var owner = e.OwnerId.Target as BlockTableRecord;
                    var layout = owner?.LayoutId.Target as Layout;
                    return layout != null && Wild(layout.LayoutName, v.Value as string);
                // Group codes other than 0, 8, 2, 62 and 410 match every entity in this stub,
                // whereas AutoCAD filters on them too.
                default: return true;
            }
        }

        /// <summary>AutoCAD wild-card match: comma-separated patterns with * and ?, case-insensitive; ~ negates.</summary>
        internal static bool Wild(string text, string pattern)
        {
            if (pattern == null) return false;
            text = text ?? "";
            foreach (var raw in pattern.Split(','))
            {
                var p = raw.Trim(); bool neg = p.StartsWith("~"); if (neg) p = p.Substring(1);
                // Only *, ? and a leading ~ are wild cards here; AutoCAD's also include #, @, .,
                // [...] and the ` escape.
                var rx = "^" + System.Text.RegularExpressions.Regex.Escape(p).Replace("\\*", ".*").Replace("\\?", ".") + "$";
                var m = System.Text.RegularExpressions.Regex.IsMatch(text, rx, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                if (m != neg) return true;
            }
            return false;
        }
    }

    internal static class DxfName
    {
        internal static string Of(DBObject o)
        {
            switch (o)
            {
                case Polyline _: return "LWPOLYLINE";
                case Polyline3d _: case Polyline2d _: return "POLYLINE";
                case Line _: return "LINE";
                case Circle _: return "CIRCLE";
                case Arc _: return "ARC";
                case AttributeDefinition _: return "ATTDEF";
                case AttributeReference _: return "ATTRIB";
                case DBText _: return "TEXT";
                case MText _: return "MTEXT";
                case BlockReference _: return "INSERT";
                case Hatch _: return "HATCH";
                case Viewport _: return "VIEWPORT";
                case Wipeout _: return "WIPEOUT";
                case DBPoint _: return "POINT";
                default: return o.GetType().Name.ToUpperInvariant();
            }
        }
    }

    // Jigs: each AcquireXxx takes the next scripted answer, as if the user had clicked there.
    public enum SamplerStatus { OK = 0, NoChange = 1, Cancel = 2 }
    public enum DragStatus { Normal = 0, Cancel = -5002, Keyword = -5005, NoChange = 1 }
    public enum CursorType { NoSpecialCursor = 0, Crosshair = 1, RectangularCursor = 2, RubberBand = 3 }

    public abstract class JigPromptOptions : PromptOptions
    {
        protected JigPromptOptions() { }
        protected JigPromptOptions(string message) : base(message) { }
        public UserInputControls UserInputControls { get; set; }
        public CursorType Cursor { get; set; }
    }

    public abstract class JigPromptGeometryOptions : JigPromptOptions
    {
        protected JigPromptGeometryOptions() { }
        protected JigPromptGeometryOptions(string message) : base(message) { }
        public Point3d BasePoint { get; set; }
        public bool UseBasePoint { get; set; }
    }

    public class JigPromptPointOptions : JigPromptGeometryOptions
    {
        public JigPromptPointOptions() { }
        public JigPromptPointOptions(string message) : base(message) { }
    }

    public class JigPromptAngleOptions : JigPromptGeometryOptions
    {
        public JigPromptAngleOptions() { }
        public JigPromptAngleOptions(string message) : base(message) { }
        public double DefaultValue { get; set; }
    }

    public class JigPromptDistanceOptions : JigPromptGeometryOptions
    {
        public JigPromptDistanceOptions() { }
        public JigPromptDistanceOptions(string message) : base(message) { }
        public double DefaultValue { get; set; }
    }

    public class JigPrompts
    {
        private readonly Editor _ed;
        internal PromptResult Last;
        internal JigPrompts(Editor ed) { _ed = ed; }
        /// <summary>
        /// Of the UserInputControls, only NullResponseAccepted is honoured here, and the cursor
        /// type is ignored; AutoCAD applies all of them.
        /// </summary>
        public PromptPointResult AcquirePoint(JigPromptPointOptions options) { var r = _ed.NextPoint(options, options.Keywords, (options.UserInputControls & UserInputControls.NullResponseAccepted) != 0); Last = r; return r; }
        public PromptPointResult AcquirePoint(string message) => AcquirePoint(new JigPromptPointOptions(message));
        public PromptDoubleResult AcquireAngle(JigPromptAngleOptions options)
        {
            // AllowNone, DefaultValue and all UserInputControls are ignored here, so zero and
            // negative values pass and Enter cancels; AutoCAD applies them.
            var r = _ed.NextDouble(options.Text, options.Keywords, false, false, 0, true, true, options.UseBasePoint ? options.BasePoint : (Point3d?)null, true); Last = r; return r;
        }
        public PromptDoubleResult AcquireDistance(JigPromptDistanceOptions options)
        {
            var r = _ed.NextDouble(options.Text, options.Keywords, false, false, 0, true, true, options.UseBasePoint ? options.BasePoint : (Point3d?)null, false); Last = r; return r;
        }
    }

    public abstract class Jig
    {
        protected internal abstract SamplerStatus Sampler(JigPrompts prompts);
        protected internal abstract bool Update();
    }

    public abstract class EntityJig : Jig
    {
        protected EntityJig(Entity entity) { Entity = entity; }
        public Entity Entity { get; }
        protected Entity GetEntity() => Entity;
    }

    public abstract class DrawJig : Jig
    {
        protected internal override bool Update() => true;
        protected abstract bool WorldDraw(GraphicsInterface.WorldDraw draw);
    }
}
