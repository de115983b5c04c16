/*
 * Writes a slope label over each straight piece of chosen lines and polylines. start prompts for a
 * selection, keeps lines and 2D, 3D or lightweight polylines, notes whether any of them is 3D,
 * stores them in the static SelectedCurves, and opens SlopeStyleDialog; on OK it calls
 * ProcessSelection. ProcessSelection reloads the saved settings, splits each curve into
 * vertex-to-vertex pieces, computes each piece's slope, and appends one DBText per piece to the
 * current space. The new text ids go into _lastTexts, so RemoveLastTextFromDrawing can erase
 * exactly that batch. WriteSlopeLabelDefaults holds the options, and MySettingsSlopeWrite stores
 * them through the DefaultSettings base.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Mitero.Translations;
using BrimeRix.ACADLib;
using BrimeRix.Acad.Tools.Tools.Slope_write;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace BrimeRix.Acad.Tools
{
    /// <summary>
    /// Label settings; public fields so the settings serializer can read and write them.
    /// </summary>
    public class WriteSlopeLabelDefaults
    {
        /// <summary>True writes the grade in percent, false the slope as 1:n.</summary>
        public bool Grade;
        /// <summary>True measures 3D curves by their height (Z); false reads the drawing as a profile (Y is the height).</summary>
        public bool slope3D;
        /// <summary>
        /// Label height in drawing units.
        /// </summary>
        public double TextHeight;
        /// <summary>
        /// Distance of the text from the piece's midpoint, measured perpendicular to the text's
        /// baseline.
        /// </summary>
        public double TextOffset;
        /// <summary>
        /// Decimal places passed to Math.Round in FormatSlope.
        /// </summary>
        public int ResultPrecision;
        /// <summary>
        /// Prefix and Suffix are written around the number.
        /// </summary>
        public string Prefix;
        public string Suffix;
        /// <summary>
        /// AutoCAD Color Index for slopes of zero or more; ColorIntNegative is used below zero.
        /// </summary>
        public int ColorIntPositive;
        public int ColorIntNegative;
        /// <summary>
        /// When true, labels go on LabelLayerName, which is created if it is missing.
        /// </summary>
        public bool CreateNewLayer;

        public WriteSlopeLabelDefaults()
        {
            Grade = true;
            slope3D = true;
            TextHeight = 1;
            TextOffset = 0.5;
            ResultPrecision = 2;
            Prefix = string.Empty;
            Suffix = string.Empty;
            ColorIntPositive = 3;
            ColorIntNegative = 1;
            CreateNewLayer = false;
        }
    }

    /// <summary>
    /// Typed settings store for WriteSlopeLabelDefaults; loading and saving live in the
    /// DefaultSettings base.
    /// </summary>
    public class MySettingsSlopeWrite : DefaultSettings<WriteSlopeLabelDefaults>
    {
        public MySettingsSlopeWrite(string FileName) : base(FileName)
        {
        }

        public MySettingsSlopeWrite(string FileName, string DctKey) : base(FileName, DctKey, true)
        {
        }
    }

    /// <summary>
    /// Writes the slope (or grade) of every straight piece of the selected lines and polylines as a
    /// text over its middle, along the piece, coloured by the sign of the slope.
    /// </summary>
    public class WriteSlopeTools
    {
        public const string LabelLayerName = "MITERO_SLOPE_LABELS";
        private const string _settingsFileName = "BrimeRixLabelSlopeSettings";

        /// <summary>The curves to label; shared with the dialog's own instance.</summary>
        public static List<ObjectId> SelectedCurves = new List<ObjectId>();

        /// <summary>The texts written by the last ProcessSelection.</summary>
        private readonly List<ObjectId> _lastTexts = new List<ObjectId>();

        /// <summary>
        /// Read through Settings at each use; ProcessSelection reloads it first, so the colour
        /// getters see the same values.
        /// </summary>
        private MySettingsSlopeWrite _mySettings = new MySettingsSlopeWrite(_settingsFileName);

        public void start()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            // LWPOLYLINE matches lightweight polylines, and POLYLINE matches the 2D and 3D kinds
            // together with meshes, which CheckSelectedEntityAndExtractData then rejects.
            SelectionFilter filter = new SelectionFilter(new TypedValue[]
                {
                    new TypedValue((int)DxfCode.Operator, "<or"),
                    new TypedValue((int)DxfCode.Start, "LWPOLYLINE"),
                    new TypedValue((int)DxfCode.Start, "POLYLINE"),
                    new TypedValue((int)DxfCode.Start, "LINE"),
                    new TypedValue((int)DxfCode.Operator, "or>"),
                });
            PromptSelectionOptions pso = new PromptSelectionOptions();
            pso.MessageForAdding = "\nSelect lines and polylines to label:".Translate() + " ";
            PromptSelectionResult psr = doc.Editor.GetSelection(pso, filter);
            if (psr.Status != PromptStatus.OK) return;

            var curves = new List<ObjectId>();
            bool is3D = false;
            using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
            {
                foreach (var id in psr.Value.GetObjectIds())
                {
                    // is3D becomes true if any kept curve passes Is3D; the && means rejected
                    // objects are never tested.
                    if (CheckSelectedEntityAndExtractData(id, tr, ref curves) && Is3D(tr.GetObject(id, OpenMode.ForRead)))
                        is3D = true;
                }
                tr.Commit();
            }
            if (curves.Count == 0)
            {
                doc.Editor.WriteMessage("\nNo line or polyline selected.".Translate());
                return;
            }
            // Replaces, not extends, the curves of any earlier run.
            SelectedCurves = curves;

            var dialog = new SlopeStyleDialog(curves) { is3D = is3D };
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(dialog);
            // Retry means the previewed labels were kept.
            if (dialog.DialogResult == System.Windows.Forms.DialogResult.OK)
                ProcessSelection();
        }

        /// <summary>Adds the id when the entity is a line or polyline that can be labelled.</summary>
        public bool CheckSelectedEntityAndExtractData(ObjectId id, Transaction tr, ref List<ObjectId> curves)
        {
            var obj = tr.GetObject(id, OpenMode.ForRead);
            if (obj is Line || obj is Polyline || obj is Polyline2d || obj is Polyline3d)
            {
                // An id already in the list is not added twice but still counts as accepted.
                if (!curves.Contains(id)) curves.Add(id);
                return true;
            }
            return false;
        }

        private static bool Is3D(DBObject obj)
        {
            if (obj is Polyline3d) return true;
            // A line counts as 3D only when its end heights differ beyond the point tolerance, so
            // a flat line at a constant nonzero Z does not. Lightweight and 2D polylines fall
            // through to false.
            if (obj is Line line) return Math.Abs(line.StartPoint.Z - line.EndPoint.Z) > Tolerance.Global.EqualPoint;
            return false;
        }

        public Color GetPositiveLabelColorFromSettings()
        {
            // The stored index is cast to short and read as an ACI colour.
            return Color.FromColorIndex(ColorMethod.ByAci, (short)_mySettings.Settings.ColorIntPositive);
        }

        public Color GetNegativeLabelColorFromSettings()
        {
            return Color.FromColorIndex(ColorMethod.ByAci, (short)_mySettings.Settings.ColorIntNegative);
        }

        /// <summary>The label text of a slope (rise over run), as the settings format it.</summary>
        public string FormatSlope(double slope)
        {
            // Examples with precision 2: a slope of 0.05 gives "5%" as a grade or "1:20" as a
            // ratio, -0.25 gives "1:-4", and 0 gives "1:∞" rather than dividing by zero.
            var s = _mySettings.Settings;
            string value;
            if (s.Grade)
                value = Math.Round(100 * slope, s.ResultPrecision).ToString() + "%";
            else
                value = slope == 0 ? "1:\u221e" : "1:" + Math.Round(1 / slope, s.ResultPrecision).ToString();
            return s.Prefix + value + s.Suffix;
        }

        /// <summary>
        /// Labels every straight piece of SelectedCurves with the settings saved last. Pieces with no
        /// horizontal length (vertical ones) get no label.
        /// </summary>
        public void ProcessSelection()
        {
            _mySettings.LoadSettings();
            var s = _mySettings.Settings;
            _lastTexts.Clear();
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            using (doc.LockDocument())
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                // Null leaves the text's layer untouched.
                string layer = s.CreateNewLayer ? GetLabelLayer(db, tr) : null;
                // Whichever space is current, model or paper, receives the labels.
                var space = (BlockTableRecord)tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite);
                foreach (var id in SelectedCurves)
                {
                    // SelectedCurves is static and can hold ids of objects erased since they were
                    // selected.
                    if (id.IsNull || id.IsErased) continue;
                    var curve = tr.GetObject(id, OpenMode.ForRead) as Curve;
                    if (curve == null) continue;
                    // The 3D measure applies only when both the setting and the curve are 3D;
                    // otherwise Y is read as height.
                    bool use3D = s.slope3D && Is3D(curve);
                    var points = Vertices(curve, tr);
                    for (int i = 0; i + 1 < points.Count; i++)
                    {
                        var a = points[i];
                        var b = points[i + 1];
                        // Example in 3D: a=(0,0,0), b=(3,4,1) gives run 5 and slope 0.2. Example
                        // as a profile: a=(0,10), b=(20,9) gives run 20 and slope -0.05. In
                        // profile mode the vertex order does not change the sign, but in 3D mode a
                        // piece drawn downhill is negative.
                        double run = use3D ? new Vector2d(b.X - a.X, b.Y - a.Y).Length : Math.Abs(b.X - a.X);
                        // Skips pieces with no horizontal extent, such as vertical profile pieces
                        // or 3D pieces that change only in Z.
                        if (run < Tolerance.Global.EqualPoint) continue;
                        double slope = use3D ? (b.Z - a.Z) / run : (b.Y - a.Y) / (b.X - a.X);

                        // Direction in plan only; a non-zero run guarantees it has length.
                        var dir = new Vector3d(b.X - a.X, b.Y - a.Y, 0).GetNormal();
                        double angle = Math.Atan2(dir.Y, dir.X);
                        // The text reads from left to right, so it is turned round when the piece
                        // points to the left.
                        if (dir.X < -Tolerance.Global.EqualVector) angle += Math.PI;
                        // The left normal of the text's baseline, so a positive offset places the
                        // text above it as read.
                        var up = new Vector3d(-Math.Sin(angle), Math.Cos(angle), 0);
                        // The 3D midpoint, so the label keeps the piece's elevation.
                        var mid = a + (b - a) * 0.5;
                        var text = new DBText
                        {
                            TextString = FormatSlope(slope),
                            Height = s.TextHeight,
                            Rotation = angle,
                            HorizontalMode = TextHorizontalMode.TextCenter,
                            VerticalMode = TextVerticalMode.TextBottom,
                        };
                        text.Position = mid + up * s.TextOffset;
                        // For centred text, DBText places itself by AlignmentPoint, so both points
                        // are set to the same spot.
                        text.AlignmentPoint = text.Position;
                        // A slope of exactly zero takes the positive colour.
                        text.Color = slope >= 0 ? GetPositiveLabelColorFromSettings() : GetNegativeLabelColorFromSettings();
                        _lastTexts.Add(space.AppendEntity(text));
                        tr.AddNewlyCreatedDBObject(text, true);
                        // The layer record was added in this same transaction by GetLabelLayer.
                        if (layer != null) text.Layer = layer;
                    }
                }
                tr.Commit();
            }
        }

        /// <summary>Erases the texts written by the last ProcessSelection (a preview that was not kept).</summary>
        public void RemoveLastTextFromDrawing()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            using (doc.LockDocument())
            using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
            {
                foreach (var id in _lastTexts)
                    if (!id.IsErased) tr.GetObject(id, OpenMode.ForWrite).Erase();
                tr.Commit();
            }
            // Cleared, so a second call erases nothing.
            _lastTexts.Clear();
        }

        private static List<Point3d> Vertices(Curve curve, Transaction tr)
        {
            var points = new List<Point3d>();
            if (curve is Polyline pl)
            {
                // Vertices are read in world coordinates. An arc segment is measured by its chord,
                // and a closed polyline gets its first vertex again so the closing piece is
                // labelled.
                for (int i = 0; i < pl.NumberOfVertices; i++) points.Add(pl.GetPoint3dAt(i));
                if (pl.Closed && pl.NumberOfVertices > 1) points.Add(pl.GetPoint3dAt(0));
            }
            else if (curve is Polyline3d || curve is Polyline2d)
            {
                // Enumerating the polyline yields its vertex ids, opened here inside the caller's
                // transaction.
                foreach (ObjectId vId in (System.Collections.IEnumerable)curve)
                    points.Add(((Vertex)tr.GetObject(vId, OpenMode.ForRead)).Position);
                if (curve.Closed && points.Count > 1) points.Add(points[0]);
            }
            else
            {
                // A line is a single piece from its start point to its end point.
                points.Add(curve.StartPoint);
                points.Add(curve.EndPoint);
            }
            return points;
        }

        private static string GetLabelLayer(Database db, Transaction tr)
        {
            var lt = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForRead);
            // The table is opened for write only when the layer is missing.
            if (!lt.Has(LabelLayerName))
            {
                lt.UpgradeOpen();
                var ltr = new LayerTableRecord { Name = LabelLayerName };
                lt.Add(ltr);
                tr.AddNewlyCreatedDBObject(ltr, true);
            }
            return LabelLayerName;
        }
    }
}
