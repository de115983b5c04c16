/*
 * Counts, per name, the blocks, hatch patterns or linetypes that the chosen objects use, and
 * writes them into a three-column table in the current space: symbol, description and count. Start
 * gets the objects and the insertion point from the user, Collect tallies the names, and FillTable
 * lays out the rows. SymbolBlock makes or reuses the block shown in each symbol cell. The legend
 * type is kept in the table's XDATA under AppName, which RegisterApp registers first, so
 * UpdateBlockLegend can later find these tables and refill them from every object in the drawing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Mitero.Translations;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace BrimeRix.CivilTools.CorridorTools.Tools.PointLegend
{
    /// <summary>
    /// Builds a legend table of the blocks, hatch patterns or linetypes used in the drawing: a
    /// symbol, its description (from the settings, else its name) and how many times it is used.
    /// The table keeps its legend type in XDATA, so MITERO_UpdateLegend can count again.
    /// </summary>
    public class PointLegendCtrl
    {
        /// <summary>
        /// Registered application name under which each legend table keeps its type as a 16-bit
        /// integer; UpdateBlockLegend skips tables that lack it.
        /// </summary>
        public const string AppName = "MITERO_LEGEND";

        /// <summary>
        /// Supplies the table style name, the titles, the size factors and the per-name
        /// descriptions and scales used by Start and FillTable.
        /// </summary>
        public MySettings _settings = new MySettings("MiteroPointLegend");

        /// <summary>
        /// Taken when the object is constructed, so every call works on the document that was
        /// active then, not on whichever is active later.
        /// </summary>
        private Document _doc = Application.DocumentManager.MdiActiveDocument;

        /// <summary>One legend row.</summary>
        public class LegendItem
        {
            public string Name;
            /// <summary>
            /// Number of counted objects that use Name; Collect only makes items whose count is at
            /// least one.
            /// </summary>
            public int Count;
        }

        /// <summary>
        /// Asks which objects to count (a selection; Enter counts all) and where to put the table; in test mode
        /// every object is counted and the table goes to the origin.
        /// </summary>
        public void Start(LegendType type, bool test)
        {
            Editor ed = _doc.Editor;
            // COGO legends are refused before any prompt, so nothing is selected or drawn.
            if (type == LegendType.COGO)
            {
                ed.WriteMessage("\nCOGO point legends need Civil 3D.".Translate());
                return;
            }
            ObjectId[] ids;
            Point3d position = Point3d.Origin;
            if (test)
            {
                ids = AllIds();
            }
            else
            {
                PromptSelectionOptions pso = new PromptSelectionOptions();
                pso.MessageForAdding = "\nSelect objects for the legend <All>:".Translate() + " ";
                PromptSelectionResult psr = ed.GetSelection(pso);
                // Enter (None) or an Error status falls back to every object in the drawing;
                // cancelling or any other status ends the command with nothing drawn.
                if (psr.Status == PromptStatus.OK) ids = psr.Value.GetObjectIds();
                else if (psr.Status == PromptStatus.None || psr.Status == PromptStatus.Error) ids = AllIds();
                else return;

                PromptPointResult ppr = ed.GetPoint("\nLegend insertion point:".Translate() + " ");
                if (ppr.Status != PromptStatus.OK) return;
                position = ppr.Value;
            }

            using (_doc.LockDocument())
            using (Transaction tr = _doc.Database.TransactionManager.StartTransaction())
            {
                var items = Collect(type, ids, tr);
                // Returning here disposes the transaction uncommitted, so no table is created when
                // nothing matched.
                if (items.Count == 0)
                {
                    ed.WriteMessage("\nNothing to put in the legend.".Translate());
                    return;
                }
                // The name must be in the RegApp table before XDATA under AppName can be set on
                // the table.
                RegisterApp(tr);
                var table = new Table { Position = position };
                var styles = (DBDictionary)tr.GetObject(_doc.Database.TableStyleDictionaryId, OpenMode.ForRead);
                // A style named in the settings is used when the drawing has it; otherwise the
                // drawing's current table style is used.
                table.TableStyle = styles.Contains(_settings.Settings.TableStyle) ? styles.GetAt(_settings.Settings.TableStyle) : _doc.Database.Tablestyle;
                var space = (BlockTableRecord)tr.GetObject(_doc.Database.CurrentSpaceId, OpenMode.ForWrite);
                space.AppendEntity(table);
                tr.AddNewlyCreatedDBObject(table, true);
                // The type is stored as a short at index 1 of the XDATA, where UpdateBlockLegend
                // reads it back and casts it to LegendType.
                table.XData = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, AppName),
                    new TypedValue((int)DxfCode.ExtendedDataInteger16, (short)type));
                FillTable(table, type, items, tr);
                tr.Commit();
            }
        }

        /// <summary>
        /// Counts again for legend tables made by Start: the one the user picks (pickTable), or every
        /// legend of the drawing. Rows follow what the drawing now holds.
        /// </summary>
        public void UpdateBlockLegend(bool pickTable, bool test)
        {
            using (_doc.LockDocument())
            using (Transaction tr = _doc.Database.TransactionManager.StartTransaction())
            {
                var tables = new List<Table>();
                // Without pickTable, or in test mode, every table in the current space is
                // examined; only those that carry AppName XDATA are refilled.
                if (pickTable && !test)
                {
                    PromptEntityOptions peo = new PromptEntityOptions("\nSelect legend table:".Translate() + " ");
                    peo.SetRejectMessage("\nNot a table.".Translate());
                    peo.AddAllowedClass(typeof(Table), true);
                    PromptEntityResult per = _doc.Editor.GetEntity(peo);
                    // Cancelling the pick returns before any change is made; the transaction is
                    // disposed uncommitted.
                    if (per.Status != PromptStatus.OK) return;
                    tables.Add((Table)tr.GetObject(per.ObjectId, OpenMode.ForRead));
                }
                else
                {
                    var space = (BlockTableRecord)tr.GetObject(_doc.Database.CurrentSpaceId, OpenMode.ForRead);
                    foreach (ObjectId id in space)
                        if (tr.GetObject(id, OpenMode.ForRead) is Table t) tables.Add(t);
                }
                int updated = 0;
                foreach (var table in tables)
                {
                    var xd = table.GetXDataForApplication(AppName);
                    if (xd == null) continue;
                    // Entry 0 is the application name and entry 1 is the type that Start wrote.
                    var type = (LegendType)Convert.ToInt32(xd.AsArray()[1].Value);
                    table.UpgradeOpen();
                    // Counts are always taken over every object in the drawing, not over the
                    // selection the table was first made from, so an updated legend can list more
                    // names than before.
                    FillTable(table, type, Collect(type, AllIds(), tr), tr);
                    updated++;
                }
                _doc.Editor.WriteMessage("\n" + "Legends updated:".Translate() + " " + updated);
                tr.Commit();
            }
        }

        private ObjectId[] AllIds()
        {
            var psr = _doc.Editor.SelectAll();
            // When SelectAll does not return OK, an empty array is returned, and Collect then
            // yields no items.
            return psr.Status == PromptStatus.OK ? psr.Value.GetObjectIds() : new ObjectId[0];
        }

        /// <summary>What the objects use of the legend's kind, with counts, sorted by name.</summary>
        public List<LegendItem> Collect(LegendType type, IEnumerable<ObjectId> ids, Transaction tr)
        {
            // The keys use the default comparer, which is case-sensitive, so names that differ
            // only in case are counted separately, even though the final sort ignores case.
            var counts = new Dictionary<string, int>();
            foreach (var id in ids)
            {
                string name = null;
                var obj = tr.GetObject(id, OpenMode.ForRead);
                switch (type)
                {
                    case LegendType.Blocks:
                        // Table derives from BlockReference, so it is excluded explicitly.
                        // DynamicBlockTableRecord gives the defining block of a dynamic block
                        // rather than its anonymous copy, so all its instances count under one
                        // name. Anonymous, layout and xref blocks are skipped.
                        if (obj is BlockReference br && !(obj is Table))
                        {
                            var btr = (BlockTableRecord)tr.GetObject(br.DynamicBlockTableRecord, OpenMode.ForRead);
                            if (!btr.IsAnonymous && !btr.IsLayout && !btr.IsFromExternalReference) name = btr.Name;
                        }
                        break;
                    case LegendType.Hatches:
                        if (obj is Hatch h) name = h.PatternName;
                        break;
                    case LegendType.Lines:
                        // Any curve counts (lines, arcs, polylines and so on), with its linetype
                        // resolved through the layer when it is ByLayer.
                        if (obj is Curve c) name = EffectiveLinetype(c, tr);
                        break;
                }
                if (name == null) continue;
                counts[name] = counts.TryGetValue(name, out var n) ? n + 1 : 1;
            }
            // Sorted by name, ignoring case: counts {"b": 2, "A": 1} give rows A (1) and then b
            // (2).
            return counts.OrderBy(k => k.Key, StringComparer.OrdinalIgnoreCase).Select(k => new LegendItem { Name = k.Key, Count = k.Value }).ToList();
        }

        /// <summary>
        /// Only ByLayer is resolved; any other value, ByBlock included, is returned as it stands.
        /// For example, a ByLayer line on a layer with linetype DASHED gives DASHED, and a layer
        /// with a null linetype id gives Continuous.
        /// </summary>
        private static string EffectiveLinetype(Entity e, Transaction tr)
        {
            if (string.Equals(e.Linetype, "ByLayer", StringComparison.OrdinalIgnoreCase))
            {
                var layer = (LayerTableRecord)tr.GetObject(e.LayerId, OpenMode.ForRead);
                if (layer.LinetypeObjectId.IsNull) return "Continuous";
                return ((LinetypeTableRecord)tr.GetObject(layer.LinetypeObjectId, OpenMode.ForRead)).Name;
            }
            return e.Linetype;
        }

        /// <summary>Title, header and one row per item; cell sizes follow from the text height and the settings' factors.</summary>
        private void FillTable(Table table, LegendType type, List<LegendItem> items, Transaction tr)
        {
            var s = _settings.Settings;
            // Text height is fixed at one drawing unit and every size scales from it: with
            // CellTextHeightFactor 2, rows are 2 units high.
            double textHeight = 1;
            double rowHeight = textHeight * s.CellTextHeightFactor;
            // Row 0 is the title, row 1 holds the column headers and items start at row 2; on an
            // update, SetSize also shrinks or grows an existing table to the new item count.
            table.SetSize(items.Count + 2, 3);
            table.Cells[0, 0].TextString = s.TableTitle.Translate();
            table.Cells[1, 0].TextString = s.BlockColumnTitle.Translate();
            table.Cells[1, 1].TextString = s.DescriptionColumnTitle.Translate();
            table.Cells[1, 2].TextString = s.CountColumnTitle.Translate();
            int longest = 0;
            for (int i = 0; i < items.Count; i++)
            {
                int row = i + 2;
                // Descriptions are matched by exact, case-sensitive name, and the first match
                // wins.
                var desc = s.Descriptions.Find(d => d.Name == items[i].Name);
                string text = desc?.Description ?? items[i].Name;
                longest = Math.Max(longest, text.Length);
                // The symbol fits the row height minus a margin at top and bottom: with row height
                // 2 and margin ratio 0.1, size = 2 × (1 − 0.2) = 1.6.
                table.Cells[row, 0].BlockTableRecordId = SymbolBlock(type, items[i].Name, rowHeight * (1 - 2 * s.CellToBlockMarginRatio), tr);
                // A description's scale is used only when it is positive; otherwise the symbol is
                // drawn at scale 1.
                table.Cells[row, 0].BlockScale = desc != null && desc.Scale > 0 ? desc.Scale : 1;
                table.Cells[row, 1].TextString = text;
                table.Cells[row, 2].TextString = items[i].Count.ToString();
            }
            for (int r = 0; r < table.NumRows; r++)
            {
                table.Rows[r].Height = rowHeight;
                for (int c = 0; c < table.NumColumns; c++) table.Cells[r, c].TextHeight = textHeight;
            }
            table.Columns[0].Width = rowHeight * 2;
            // The width follows the longest description in characters: 20 characters with text
            // height 1 and factor 0.8 give 20 × 1 × 0.8 = 16.
            table.Columns[1].Width = Math.Max(longest, s.DescriptionColumnTitle.Length) * textHeight * s.TextCellWidthFactor;
            // The count column is at least five characters wide, even when its title is shorter.
            table.Columns[2].Width = Math.Max(5, s.CountColumnTitle.Length) * textHeight * s.TextCellWidthFactor;
            table.GenerateLayout();
        }

        /// <summary>
        /// The block shown in the symbol cell: the block itself, or for a hatch pattern or a linetype
        /// a block of the legend's own holding a hatched square or a line of that linetype.
        /// </summary>
        private ObjectId SymbolBlock(LegendType type, string name, double size, Transaction tr)
        {
            var bt = (BlockTable)tr.GetObject(_doc.Database.BlockTableId, OpenMode.ForRead);
            // For a block legend the item name is the block's own name, so the block already in
            // the drawing is returned.
            if (type == LegendType.Blocks) return bt[name];
            string blockName = "MITERO_LEGEND_" + (type == LegendType.Hatches ? "HATCH_" : "LINE_") + name;
            // Symbol blocks are reused by name, so size only matters when the block is first made;
            // a later change of row height does not resize it.
            if (bt.Has(blockName)) return bt[blockName];
            bt.UpgradeOpen();
            var btr = new BlockTableRecord { Name = blockName };
            var id = bt.Add(btr);
            tr.AddNewlyCreatedDBObject(btr, true);
            if (type == LegendType.Lines)
            {
                var line = new Line(new Point3d(-size, 0, 0), new Point3d(size, 0, 0)) { Linetype = name };
                btr.AppendEntity(line);
                tr.AddNewlyCreatedDBObject(line, true);
            }
            else
            {
                var square = new Polyline { Closed = true };
                double h = size / 2;
                square.AddVertexAt(0, new Point2d(-h, -h), 0, 0, 0);
                square.AddVertexAt(1, new Point2d(h, -h), 0, 0, 0);
                square.AddVertexAt(2, new Point2d(h, h), 0, 0, 0);
                square.AddVertexAt(3, new Point2d(-h, h), 0, 0, 0);
                // The hatch boundary is given by object id, so the square must be in the database
                // before AppendLoop.
                var sqId = btr.AppendEntity(square);
                tr.AddNewlyCreatedDBObject(square, true);
                var hatch = new Hatch();
                // The hatch is added to the block and the transaction before its pattern and loop
                // are set.
                btr.AppendEntity(hatch);
                tr.AddNewlyCreatedDBObject(hatch, true);
                hatch.SetHatchPattern(HatchPatternType.PreDefined, name);
                hatch.AppendLoop(HatchLoopTypes.Outermost, new ObjectIdCollection(new[] { sqId }));
                // Computes the hatch fill from the pattern and boundary that were just set.
                hatch.EvaluateHatch(true);
            }
            return id;
        }

        private void RegisterApp(Transaction tr)
        {
            var rat = (RegAppTable)tr.GetObject(_doc.Database.RegAppTableId, OpenMode.ForRead);
            // The table is upgraded to write only when AppName is missing, so repeated legends
            // register the name once.
            if (rat.Has(AppName)) return;
            rat.UpgradeOpen();
            var app = new RegAppTableRecord { Name = AppName };
            rat.Add(app);
            tr.AddNewlyCreatedDBObject(app, true);
        }
    }
}
