using System;
using System.IO;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Mitero.Translations;
using BrimeRix.ACADLib;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace BrimeRix.Acad.Tools.Tools.LabelElevation
{
    /// <summary>
    /// Label settings; the label block comes from BlocksFileName when the drawing has no block of
    /// that name yet.
    /// </summary>
    public class ElevationLabelDefaults
    {
        public string BlockName { get; set; }
        public string BlocksFileName { get; set; }
        public int Decimals { get; set; }
        public double Scale { get; set; }

        public ElevationLabelDefaults()
        {
            BlockName = "MITERO_ELEVATION_LABEL1";
            BlocksFileName = Path.Combine(MiteroSetupUtils.ResourcesFolder, "Mitero_elevation_labels.dwg");
            Decimals = 2;
            Scale = 1;
        }
    }

    public class ElevationLabelSettings : DefaultSettings<ElevationLabelDefaults>
    {
        public ElevationLabelSettings(string FileName) : base(FileName)
        {
        }
    }

    /// <summary>
    /// Labels the elevation of points in a section or profile: the user picks a base point and gives
    /// its elevation, then every picked point gets a label block whose ELEVATION attribute is the
    /// base elevation plus the height (Y) above the base point. The base is kept in the label's
    /// XDATA, so the label follows when it is moved (CentralEventHandler).
    /// </summary>
    public class LabelElevation
    {
        public const string AppName = "MITERO_ELEVATION_LABEL";
        public const string AttributeTag = "ELEVATION";

        public ElevationLabelSettings _settings = new ElevationLabelSettings("MiteroLabelElevation");

        public void PickElevationPoints()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;

            PromptPointResult basePt = ed.GetPoint("\nPick base point:".Translate() + " ");
            if (basePt.Status != PromptStatus.OK) return;

            PromptDoubleOptions pdo = new PromptDoubleOptions("\nElevation of base point:".Translate() + " ");
            pdo.DefaultValue = 0;
            pdo.UseDefaultValue = true;
            PromptDoubleResult elev = ed.GetDouble(pdo);
            if (elev.Status != PromptStatus.OK) return;

            using (doc.LockDocument())
            {
                if (!ImportLabelBlock(doc.Database))
                {
                    ed.WriteMessage("\n" + "Label block not found:".Translate() + " " + _settings.Settings.BlockName);
                    return;
                }
                while (true)
                {
                    PromptPointOptions ppo = new PromptPointOptions("\nPick point to label:".Translate() + " ");
                    ppo.AllowNone = true;
                    PromptPointResult pick = ed.GetPoint(ppo);
                    if (pick.Status != PromptStatus.OK) break;
                    InsertLabel(doc.Database, basePt.Value, elev.Value, pick.Value);
                }
            }
            _settings.SaveSettings();
        }

        /// <summary>The elevation written for a point, rounded to the decimals.</summary>
        public static string ElevationText(Point3d basePoint, double baseElevation, Point3d point, int decimals)
        {
            return Math.Round(baseElevation + point.Y - basePoint.Y, decimals).ToString("F" + decimals, System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>Makes the label block available in the drawing; false when neither the drawing nor the blocks file has it.</summary>
        public bool ImportLabelBlock(Database db)
        {
            string name = _settings.Settings.BlockName;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                var bt = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead);
                if (bt.Has(name)) { tr.Commit(); return true; }
                tr.Commit();
            }
            if (!File.Exists(_settings.Settings.BlocksFileName)) return false;
            using (Database source = new Database(false, true))
            {
                source.ReadDwgFile(_settings.Settings.BlocksFileName, FileOpenMode.OpenForReadAndAllShare, true, "");
                ObjectIdCollection ids = new ObjectIdCollection();
                using (Transaction tr = source.TransactionManager.StartTransaction())
                {
                    var bt = (BlockTable)tr.GetObject(source.BlockTableId, OpenMode.ForRead);
                    if (bt.Has(name)) ids.Add(bt[name]);
                    tr.Commit();
                }
                if (ids.Count == 0) return false;
                source.WblockCloneObjects(ids, db.BlockTableId, new IdMapping(), DuplicateRecordCloning.Ignore, false);
            }
            return true;
        }

        public ObjectId InsertLabel(Database db, Point3d basePoint, double baseElevation, Point3d point)
        {
            var s = _settings.Settings;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                var rat = (RegAppTable)tr.GetObject(db.RegAppTableId, OpenMode.ForRead);
                if (!rat.Has(AppName))
                {
                    rat.UpgradeOpen();
                    var app = new RegAppTableRecord { Name = AppName };
                    rat.Add(app);
                    tr.AddNewlyCreatedDBObject(app, true);
                }
                var bt = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead);
                var def = (BlockTableRecord)tr.GetObject(bt[s.BlockName], OpenMode.ForRead);
                var space = (BlockTableRecord)tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite);
                var br = new BlockReference(point, def.ObjectId) { ScaleFactors = new Scale3d(s.Scale) };
                var id = space.AppendEntity(br);
                tr.AddNewlyCreatedDBObject(br, true);
                foreach (ObjectId entId in def)
                {
                    if (tr.GetObject(entId, OpenMode.ForRead) is AttributeDefinition ad && !ad.Constant)
                    {
                        var ar = new AttributeReference();
                        ar.SetAttributeFromBlock(ad, br.BlockTransform);
                        if (ad.Tag.ToUpperInvariant() == AttributeTag)
                            ar.TextString = ElevationText(basePoint, baseElevation, point, s.Decimals);
                        br.AttributeCollection.AppendAttribute(ar);
                        tr.AddNewlyCreatedDBObject(ar, true);
                    }
                }
                br.XData = new ResultBuffer(
                    new TypedValue((int)DxfCode.ExtendedDataRegAppName, AppName),
                    new TypedValue((int)DxfCode.ExtendedDataXCoordinate, basePoint),
                    new TypedValue((int)DxfCode.ExtendedDataReal, baseElevation),
                    new TypedValue((int)DxfCode.ExtendedDataInteger16, (short)s.Decimals));
                tr.Commit();
                return id;
            }
        }

        /// <summary>
        /// Writes the elevation of the label's position again, from the base kept in its XDATA;
        /// entities that are no elevation label are left alone. Called by CentralEventHandler
        /// when a drawing object changes.
        /// </summary>
        public static void UpdateLabel(BlockReference br)
        {
            ResultBuffer rb = br.GetXDataForApplication(AppName);
            if (rb == null) return;
            var values = rb.AsArray();
            if (values.Length < 4) return;
            string text = ElevationText((Point3d)values[1].Value, Convert.ToDouble(values[2].Value), br.Position, Convert.ToInt32(values[3].Value));
            using (Transaction tr = br.Database.TransactionManager.StartOpenCloseTransaction())
            {
                foreach (ObjectId attId in br.AttributeCollection)
                {
                    var att = (AttributeReference)tr.GetObject(attId, OpenMode.ForRead);
                    if (att.Tag.ToUpperInvariant() == AttributeTag && att.TextString != text)
                    {
                        att.UpgradeOpen();
                        att.TextString = text;
                    }
                }
                tr.Commit();
            }
        }
    }
}
