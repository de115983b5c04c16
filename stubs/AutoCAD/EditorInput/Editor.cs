// Stand-in for Autodesk.AutoCAD.EditorInput.Editor (AutoCAD .NET API). There is no person at a command line here:
// every prompt takes the next answer of the run's script (Answers), and messages are kept in Messages
// (and written to MessageWriter when a run sets one).
//   answer            stands for
//   Point3d           a picked point (GetPoint, jigs; a polyline's vertex for GetEntity is not needed)
//   double / int      a typed number (GetDouble, GetDistance, GetInteger, GetAngle, jig angles and distances)
//   string            typed text or a keyword (any prompt whose keywords it matches)
//   ObjectId          a picked entity (GetEntity), or a one-object selection
//   ObjectId[] / IEnumerable<ObjectId>  a selection (GetSelection)
//   null              Enter (the default value, or PromptStatus.None)
//   PromptStatus      that status as it is (e.g. Cancel for Esc)
// When the script has run out, a prompt is cancelled.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.EditorInput
{
    public class Editor
    {
        private readonly Document _doc;
        private ObjectId[] _implied = new ObjectId[0];
        internal Editor(Document doc) { _doc = doc; }

        /// <summary>The answers the prompts take, in order.</summary>
        public Queue<object> Answers { get; } = new Queue<object>();
        /// <summary>Everything written to the command line, prompts included.</summary>
        public StringBuilder Messages { get; } = new StringBuilder();
        /// <summary>Where command-line text is echoed as well (the example host sets the console).</summary>
        public static TextWriter MessageWriter { get; set; }
        /// <summary>Commands sent to the command line through Command.</summary>
        public List<string> CommandsRun { get; } = new List<string>();

        public Document Document => _doc;
        public Matrix3d CurrentUserCoordinateSystem { get; set; } = Matrix3d.Identity;
        /// <summary>
        /// Always true in this stub; AutoCAD reports whether the editor is idle and ready for
        /// input.
        /// </summary>
        public bool IsQuiescent => true;

        public void WriteMessage(string message, params object[] parameter)
        {
            var text = parameter == null || parameter.Length == 0 ? message : string.Format(message, parameter);
            Messages.Append(text);
            MessageWriter?.Write(text);
        }

        private object Next(string prompt)
        {
            WriteMessage("\n" + (prompt ?? "").TrimStart('\n') + " ");
            if (Answers.Count == 0) { WriteMessage("*Cancel*"); return PromptStatus.Cancel; }
            var a = Answers.Dequeue();
            WriteMessage(Show(a));
            return a;
        }

        private static string Show(object a)
        {
            switch (a)
            {
                case null: return "<Enter>";
                case ObjectId id: return "<" + id.Handle + ">";
                case IEnumerable<ObjectId> ids: return "<" + ids.Count() + " selected>";
                case PromptStatus s: return "*" + s + "*";
                default: return Convert.ToString(a, System.Globalization.CultureInfo.InvariantCulture);
            }
        }

        private static PromptStatus? AsStatus(object a) => a as PromptStatus?;

        internal PromptPointResult NextPoint(PromptOptions o, KeywordCollection keywords, bool allowNone)
        {
            var a = Next(o.Text);
            if (AsStatus(a) is PromptStatus st) return new PromptPointResult(st, Point3d.Origin);
            if (a == null)
            {
                if (keywords.Default != null) return new PromptPointResult(PromptStatus.Keyword, Point3d.Origin, keywords.Default);
                return new PromptPointResult(allowNone ? PromptStatus.None : PromptStatus.Cancel, Point3d.Origin);
            }
            if (a is string s)
            {
                var kw = keywords.Match(s);
                if (kw != null) return new PromptPointResult(PromptStatus.Keyword, Point3d.Origin, kw.GlobalName);
                var parts = s.Split(',');
                if (parts.Length >= 2 && parts.All(p => double.TryParse(p, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out _)))
                    return new PromptPointResult(PromptStatus.OK, new Point3d(parts.Select(p => double.Parse(p, System.Globalization.CultureInfo.InvariantCulture)).ToArray()));
                return new PromptPointResult(PromptStatus.Error, Point3d.Origin);
            }
            if (a is Point3d p3) return new PromptPointResult(PromptStatus.OK, p3);
            if (a is Point2d p2) return new PromptPointResult(PromptStatus.OK, new Point3d(p2.X, p2.Y, 0));
            return new PromptPointResult(PromptStatus.Error, Point3d.Origin);
        }

        internal PromptDoubleResult NextDouble(string text, KeywordCollection keywords, bool allowNone, bool useDefault, double defaultValue,
            bool allowNegative, bool allowZero, Point3d? basePoint, bool angle)
        {
            while (true)
            {
                var a = Next(text);
                if (AsStatus(a) is PromptStatus st) return new PromptDoubleResult(st, 0);
                if (a == null)
                {
                    if (keywords.Default != null) return new PromptDoubleResult(PromptStatus.Keyword, 0, keywords.Default);
                    if (useDefault) return new PromptDoubleResult(PromptStatus.OK, defaultValue);
                    return new PromptDoubleResult(allowNone ? PromptStatus.None : PromptStatus.Cancel, 0);
                }
                double v;
                if (a is Point3d p && basePoint.HasValue)
                    v = angle ? Math.Atan2(p.Y - basePoint.Value.Y, p.X - basePoint.Value.X) : basePoint.Value.DistanceTo(p);
                else if (a is string s)
                {
                    var kw = keywords.Match(s);
                    if (kw != null) return new PromptDoubleResult(PromptStatus.Keyword, 0, kw.GlobalName);
                    if (!double.TryParse(s, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out v))
                    { WriteMessage("\nRequires numeric value."); continue; }
                }
                else if (a is IConvertible) v = Convert.ToDouble(a, System.Globalization.CultureInfo.InvariantCulture);
                else return new PromptDoubleResult(PromptStatus.Error, 0);
                if (!allowNegative && v < 0) { WriteMessage("\nValue must be positive."); continue; }
                if (!allowZero && v == 0) { WriteMessage("\nValue must be nonzero."); continue; }
                return new PromptDoubleResult(PromptStatus.OK, v);
            }
        }

        public PromptPointResult GetPoint(string message) => GetPoint(new PromptPointOptions(message));
        public PromptPointResult GetPoint(PromptPointOptions options) => NextPoint(options, options.Keywords, options.AllowNone);
        /// <summary>
        /// The base point is ignored in this stub, so the answer is taken as a plain point; AutoCAD
        /// uses it to draw the rubber-band rectangle to the corner.
        /// </summary>
        public PromptPointResult GetCorner(string message, Point3d basePoint) => GetPoint(new PromptPointOptions(message));

        public PromptDoubleResult GetDouble(string message) => GetDouble(new PromptDoubleOptions(message));
        public PromptDoubleResult GetDouble(PromptDoubleOptions o) =>
            NextDouble(o.Text, o.Keywords, o.AllowNone, o.UseDefaultValue, o.DefaultValue, o.AllowNegative, o.AllowZero, null, false);
        public PromptDoubleResult GetDistance(string message) => GetDistance(new PromptDistanceOptions(message));
        public PromptDoubleResult GetDistance(PromptDistanceOptions o) =>
            NextDouble(o.Text, o.Keywords, o.AllowNone, o.UseDefaultValue, o.DefaultValue, o.AllowNegative, o.AllowZero, o.UseBasePoint ? o.BasePoint : (Point3d?)null, false);
        /// <summary>
        /// A number answer is returned unchanged here, while AutoCAD reads typed angles in the
        /// current angle units, degrees by default, and returns radians.
        /// </summary>
        public PromptDoubleResult GetAngle(PromptAngleOptions o) =>
            NextDouble(o.Text, o.Keywords, o.AllowNone, o.UseDefaultValue, o.DefaultValue, true, true, o.UseBasePoint ? o.BasePoint : (Point3d?)null, true);

        public PromptIntegerResult GetInteger(string message) => GetInteger(new PromptIntegerOptions(message));
        /// <summary>
        /// LowerLimit and UpperLimit are never checked and a fractional answer is rounded, unlike
        /// AutoCAD, which asks again for a whole number within the limits.
        /// </summary>
        public PromptIntegerResult GetInteger(PromptIntegerOptions o)
        {
            var r = NextDouble(o.Text, o.Keywords, o.AllowNone, o.UseDefaultValue, o.DefaultValue, o.AllowNegative, o.AllowZero, null, false);
            return new PromptIntegerResult(r.Status, (int)Math.Round(r.Value), r.StringResult);
        }

        public PromptResult GetKeywords(string message, params string[] globalKeywords)
        {
            var o = new PromptKeywordOptions(message); foreach (var k in globalKeywords) o.Keywords.Add(k); return GetKeywords(o);
        }
        public PromptResult GetKeywords(PromptKeywordOptions o)
        {
            while (true)
            {
                var a = Next(o.Text + (o.Keywords.Default != null ? " <" + o.Keywords.Default + ">" : ""));
                if (AsStatus(a) is PromptStatus st) return new PromptResult(st, "");
                if (a == null)
                {
                    if (o.Keywords.Default != null) return new PromptResult(PromptStatus.OK, o.Keywords.Default);
                    return new PromptResult(o.AllowNone ? PromptStatus.None : PromptStatus.Cancel, "");
                }
                var kw = o.Keywords.Match(a.ToString());
                if (kw != null) return new PromptResult(PromptStatus.OK, kw.GlobalName);
                if (o.AllowArbitraryInput) return new PromptResult(PromptStatus.OK, a.ToString());
                WriteMessage("\nInvalid option keyword.");
            }
        }

        public PromptResult GetString(string message) => GetString(new PromptStringOptions(message));
        public PromptResult GetString(PromptStringOptions o)
        {
            var a = Next(o.Text);
            if (AsStatus(a) is PromptStatus st) return new PromptResult(st, "");
            if (a == null) return new PromptResult(PromptStatus.OK, o.UseDefaultValue ? o.DefaultValue : "");
            var s = Convert.ToString(a, System.Globalization.CultureInfo.InvariantCulture);
            var kw = o.Keywords.Match(s);
            if (kw != null) return new PromptResult(PromptStatus.Keyword, kw.GlobalName);
            if (!o.AllowSpaces && s.Contains(" ")) s = s.Substring(0, s.IndexOf(' '));
            return new PromptResult(PromptStatus.OK, s);
        }

        public PromptEntityResult GetEntity(string message) => GetEntity(new PromptEntityOptions(message));
        public PromptEntityResult GetEntity(PromptEntityOptions o)
        {
            while (true)
            {
                var a = Next(o.Text);
                if (AsStatus(a) is PromptStatus st) return new PromptEntityResult(st, ObjectId.Null, Point3d.Origin);
                if (a == null) return new PromptEntityResult(o.AllowNone ? PromptStatus.None : PromptStatus.Error, ObjectId.Null, Point3d.Origin);
                if (a is string s)
                {
                    var kw = o.Keywords.Match(s);
                    if (kw != null) return new PromptEntityResult(PromptStatus.Keyword, ObjectId.Null, Point3d.Origin, kw.GlobalName);
                    continue;
                }
                if (!(a is ObjectId id) || id.IsNull || id.IsErased) { WriteMessage("\nNothing selected."); continue; }
                if (!o.Allows(id.Target)) { WriteMessage(o.RejectMessage); continue; }
                // The picked point is the curve's start point or the lower corner of the extents,
                // not the clicked spot that AutoCAD returns.
                var picked = id.Target is Curve c ? c.StartPoint : id.Target is Entity e ? e.GeometricExtents.MinPoint : Point3d.Origin;
                return new PromptEntityResult(PromptStatus.OK, id, picked);
            }
        }

        public PromptSelectionResult GetSelection() => GetSelection(new PromptSelectionOptions(), null);
        public PromptSelectionResult GetSelection(SelectionFilter filter) => GetSelection(new PromptSelectionOptions(), filter);
        public PromptSelectionResult GetSelection(PromptSelectionOptions options) => GetSelection(options, null);
        /// <summary>Keyword answers raise the options' KeywordInput and selection goes on; an id list ends it.</summary>
        public PromptSelectionResult GetSelection(PromptSelectionOptions options, SelectionFilter filter)
        {
            var picked = new List<ObjectId>();
            while (true)
            {
                var a = Next(string.IsNullOrEmpty(options.MessageForAdding) ? "Select objects:" : options.MessageForAdding);
                if (AsStatus(a) is PromptStatus st) return new PromptSelectionResult(st, null);
                if (a is string s)
                {
                    var added = options.RaiseKeyword(options, s);
                    if (added == null) { WriteMessage("\n*Invalid selection*"); continue; }
                    picked.AddRange(added);
                    if (options.SingleOnly && picked.Count > 0) break;
                    continue;
                }
                if (a is ObjectId one) picked.Add(one);
                else if (a is IEnumerable<ObjectId> many) picked.AddRange(many);
                else if (a is ObjectIdCollection col) picked.AddRange(col.Cast<ObjectId>());
                break;
            }
            var ids = picked.Where(i => !i.IsNull && !i.IsErased && (filter == null || (i.Target is Entity e && filter.Matches(e))));
            if (!options.AllowDuplicates) ids = ids.Distinct();
            var list = ids.ToList();
            if (options.SingleOnly && list.Count > 1) list = list.Take(1).ToList();
            return list.Count == 0 ? new PromptSelectionResult(PromptStatus.Error, null) : new PromptSelectionResult(PromptStatus.OK, new SelectionSet(list));
        }

        public PromptSelectionResult SelectAll() => SelectAll(null);
        /// <summary>Every entity of the drawing's model and paper spaces that passes the filter.</summary>
        public PromptSelectionResult SelectAll(SelectionFilter filter)
        {
            var db = _doc.Database;
            var bt = (BlockTable)db.BlockTableId.GetObject(OpenMode.ForRead);
            var ids = bt.Cast<ObjectId>().Select(i => (BlockTableRecord)i.Target).Where(b => b.IsLayout)
                .SelectMany(b => b.Cast<ObjectId>()).Where(i => filter == null || (i.Target is Entity e && filter.Matches(e))).ToList();
            return ids.Count == 0 ? new PromptSelectionResult(PromptStatus.Error, null) : new PromptSelectionResult(PromptStatus.OK, new SelectionSet(ids));
        }

        /// <summary>The pickfirst selection (set by SetImpliedSelection, as when the user selects before the command).</summary>
        public PromptSelectionResult SelectImplied()
        {
            var ids = _implied.Where(i => !i.IsErased).ToList();
            return ids.Count == 0 ? new PromptSelectionResult(PromptStatus.Error, null) : new PromptSelectionResult(PromptStatus.OK, new SelectionSet(ids));
        }
        public void SetImpliedSelection(ObjectId[] selectedObjects) => _implied = selectedObjects ?? new ObjectId[0];
        public void SetImpliedSelection(SelectionSet selectionSet) => _implied = selectionSet?.GetObjectIds() ?? new ObjectId[0];

        /// <summary>Runs the jig: each sample takes one answer, as one click.</summary>
        public PromptResult Drag(Jig jig)
        {
            // Sampler runs once per call and WorldDraw is never called; AutoCAD samples again with
            // each cursor move and redraws until the user accepts or cancels.
            var prompts = new JigPrompts(this);
            while (true)
            {
                var status = jig.Sampler(prompts);
                var last = prompts.Last ?? new PromptResult(PromptStatus.Cancel, "");
                if (status == SamplerStatus.Cancel || last.Status != PromptStatus.OK) return last;
                jig.Update();
                return last;
            }
        }

        /// <summary>
        /// Command only records and echoes the text here, whereas AutoCAD runs the command.
        /// </summary>
        public void Command(params object[] parameter)
        {
            var text = string.Join(" ", parameter.Select(p => Convert.ToString(p, System.Globalization.CultureInfo.InvariantCulture)));
            CommandsRun.Add(text);
            WriteMessage("\nCommand: " + text);
        }

        /// <summary>
        /// These display and space-switching calls do nothing in this stub; AutoCAD regenerates,
        /// refreshes the screen or changes the active space.
        /// </summary>
        public void Regen() { }
        public void UpdateScreen() { }
        public void UpdateTiledViewportsFromDatabase() { }
        public void SwitchToModelSpace() { }
        public void SwitchToPaperSpace() { }
        public ViewTableRecord GetCurrentView() => _view;
        public void SetCurrentView(ViewTableRecord value) => _view = value;
        /// <summary>
        /// A fixed 150 by 100 view that changes only through SetCurrentView, unlike AutoCAD, where
        /// it follows the current viewport.
        /// </summary>
        private ViewTableRecord _view = new ViewTableRecord { Height = 100, Width = 150 };
        /// <summary>
        /// Never raised in this stub; AutoCAD raises it as objects are added during a selection.
        /// </summary>
        public event EventHandler<PromptSelectionResultEventArgs> SelectionAdded;
    }

    public class PromptSelectionResultEventArgs : EventArgs { }
}
