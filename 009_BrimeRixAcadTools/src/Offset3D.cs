using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Mitero.Translations;
using BrimeRix.ACADLib;
using System.Windows.Forms;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace BrimeRix.Acad.Tools
{
    /// <summary>
    /// Public fields so the settings serializer can read and write them.
    /// </summary>
    public class Offset3DDefaults
    {
        public double HorizontalOffset;
        public double VerticalOffset;
        public double MidOrdinateDist;
        // Stored as the keyword text; only "Yes" makes Offset3D erase the source.
        public string EraseObject;

        public Offset3DDefaults()
        {
            HorizontalOffset = 1;
            VerticalOffset = 0;
            MidOrdinateDist = 0.01;
            EraseObject = "No";
        }
    }

    public class Offset3DSettings : DefaultSettings<Offset3DDefaults>
    {
        public Offset3DSettings(string FileName) : base(FileName)
        {
        }

        public Offset3DSettings(string FileName, string DctKey) : base(FileName, DctKey, true)
        {
        }
    }

    /// <summary>
    /// Offsets a curve sideways by the horizontal offset and up by the vertical offset, giving a new
    /// 3D polyline. The grading module (MyCommands.mitero_autocadgrading) builds it, with arcs
    /// turned into chords no further than the mid-ordinate distance from the arc.
    /// </summary>
    public class Offset3D
    {
        public Offset3DSettings _settings = new Offset3DSettings("MiteroOffset3D");

        private Database db = Application.DocumentManager.MdiActiveDocument.Database;

        private Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;

        public bool SameAutoCADRunning()
        {
            // The grading module serves one AutoCAD only, as in ConvertTo3DPoly.
            if (MiteroNetUtils.IsSameAutoCADRunning() == true)
            {
                MessageBox.Show("Only single instance of AutoCAD can be running for this command. Please close all other instances of AutoCAD and run the command again.".Translate());
                return false;
            }
            return true;
        }

        /// <summary>
        /// Asks for the curve (the options can be changed at that prompt), then for the side, then
        /// draws the offset. Settings are saved only after an offset was drawn.
        /// </summary>
        public void DrawOffset3D()
        {
            PromptEntityOptions peo = new PromptEntityOptions("\nSelect object to offset or".Translate() + " ");
            peo.SetRejectMessage("\nOnly lines, arcs, circles and polylines can be offset.".Translate());
            peo.AddAllowedClass(typeof(Line), true);
            peo.AddAllowedClass(typeof(Arc), true);
            peo.AddAllowedClass(typeof(Circle), true);
            peo.AddAllowedClass(typeof(Polyline), true);
            peo.AddAllowedClass(typeof(Polyline2d), true);
            peo.AddAllowedClass(typeof(Polyline3d), true);
            peo.Keywords.Add("Horizontal", "Horizontal".Translate());
            peo.Keywords.Add("Vertical", "Vertical".Translate());
            peo.Keywords.Add("Mid-ordinate", "Mid-ordinate".Translate());
            peo.Keywords.Add("Erase", "Erase".Translate());

            PromptEntityResult per = ed.GetEntity(peo);
            while (per.Status == PromptStatus.Keyword)
            {
                if (!AskOption(per.StringResult)) return;
                per = ed.GetEntity(peo);
            }
            if (per.Status != PromptStatus.OK) return;

            PromptPointResult ppr = ed.GetPoint("\nSpecify point on side to offset:".Translate() + " ");
            if (ppr.Status != PromptStatus.OK) return;

            Draw3DPolylineExt(per.ObjectId, ppr.Value);
            if (_settings.Settings.EraseObject == "Yes")
            {
                using (Transaction tr = db.TransactionManager.StartTransaction())
                {
                    tr.GetObject(per.ObjectId, OpenMode.ForWrite).Erase();
                    tr.Commit();
                }
            }
            _settings.SaveSettings();
        }

        /// <summary>Returns false when the option prompt is cancelled.</summary>
        private bool AskOption(string keyword)
        {
            if (keyword == "Erase")
            {
                PromptKeywordOptions eo = new PromptKeywordOptions("\nErase source object after offsetting?".Translate() + " ");
                eo.Keywords.Add("Yes", "Yes".Translate());
                eo.Keywords.Add("No", "No".Translate());
                eo.Keywords.Default = _settings.Settings.EraseObject;
                var eopr = ed.GetKeywords(eo);
                if (eopr.Status == PromptStatus.Cancel) return false;
                _settings.Settings.EraseObject = eopr.StringResult;
                return true;
            }

            string message = keyword == "Horizontal" ? "\nHorizontal offset:" : keyword == "Vertical" ? "\nVertical offset:" : "\nMid-ordinate distance:";
            PromptDoubleOptions pdo = new PromptDoubleOptions(message.Translate() + " ");
            pdo.AllowNegative = keyword == "Vertical";
            pdo.AllowZero = keyword == "Vertical";
            pdo.DefaultValue = keyword == "Horizontal" ? _settings.Settings.HorizontalOffset : keyword == "Vertical" ? _settings.Settings.VerticalOffset : _settings.Settings.MidOrdinateDist;
            pdo.UseDefaultValue = true;
            PromptDoubleResult pdr = ed.GetDouble(pdo);
            if (pdr.Status == PromptStatus.Cancel) return false;
            if (pdr.Status != PromptStatus.OK) return true;
            if (keyword == "Horizontal") _settings.Settings.HorizontalOffset = pdr.Value;
            else if (keyword == "Vertical") _settings.Settings.VerticalOffset = pdr.Value;
            else _settings.Settings.MidOrdinateDist = pdr.Value;
            return true;
        }

        /// <summary>
        /// Draws the offset of the curve to the side of sidePoint (seen from above) and returns the
        /// new 3D polyline. The offset is positive to the left of the curve's direction.
        /// </summary>
        public ObjectId Draw3DPolylineExt(ObjectId idInputPline, Point3d sidePoint)
        {
            double offset = _settings.Settings.HorizontalOffset;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                var curve = tr.GetObject(idInputPline, OpenMode.ForRead) as Curve;
                if (curve != null)
                {
                    var flat = curve.GetOrthoProjectedCurve(new Plane(Point3d.Origin, Vector3d.ZAxis));
                    var pick = new Point3d(sidePoint.X, sidePoint.Y, 0);
                    var onCurve = flat.GetClosestPointTo(pick, false);
                    var dir = flat.GetFirstDerivative(flat.GetParameterAtPoint(onCurve));
                    if (dir.CrossProduct(pick - onCurve).Z < 0)
                        offset = -offset;
                }
                tr.Commit();
            }
            return MyCommands.mitero_autocadgrading(idInputPline, 0, offset, _settings.Settings.VerticalOffset, 0, -1.0,
                _settings.Settings.MidOrdinateDist);
        }
    }
}
