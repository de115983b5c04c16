/*
 * Runs licensed drawing commands through their own classes on a temporary Drawing, scripting the
 * prompts with d.Answer and the dialogs with Dialogs.WhenShown before each command starts. Each
 * test builds entities inside a using block, runs one command, then reads back what was drawn,
 * labelled, reordered or saved. The layout, spreadsheet and wipeout tests also read settings or
 * files that the command wrote, and the wipeout tests copy a settings config from the test's
 * Resources folder first. The Layer helper adds layers that several tests assign to entities
 * before running a command.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using BrimeRix.Acad.Tools;
using BrimeRix.Acad.Tools.Tools;
using BrimeRix.Acad.Tools.Tools.LayoutFromPolyline;
using BrimeRix.Acad.Tools.Tools.MultipleOffset;
using BrimeRix.Acad.Tools.Tools.Slope_write;
using BrimeRix.Acad.Tools.Tools.SpreadsheetProperties;
using BrimeRix.CivilTools.CorridorTools.Tools.PointLegend;
using Xunit;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;

namespace BrimeRixAcadTools.Tests
{
    /// <summary>Licensed commands that draw, label, count or edit (offsets, slopes, elevations, legends, draw order, layouts, spreadsheet properties, wipeouts, layer selection), each run through its class as MyCommands starts it (behind the licence check).</summary>
    public class CommandClassTests
    {
        /// <summary>
        /// Opens the layer table for write, adds a layer of the given name and commits, so later
        /// entities can be put on that layer.
        /// </summary>
        private static ObjectId Layer(Drawing d, string name)
        {
            using (var tr = d.Db.TransactionManager.StartTransaction())
            {
                var lt = (LayerTable)tr.GetObject(d.Db.LayerTableId, OpenMode.ForWrite);
                var id = lt.Add(new LayerTableRecord { Name = name });
                tr.Commit();
                return id;
            }
        }

        [Fact]
        public void MultipleOffset_DrawsEachOffsetOfTheFormsListFromThePreviousOne()
        {
            using (var d = new Drawing())
            {
                var line = d.Add(new Line(new Point3d(0, 0, 0), new Point3d(10, 0, 0)));
                // The answer is queued before the command starts; the command takes the line as
                // its selection.
                d.Answer(new[] { line });
                // The handler is registered before Start, so it runs once the command shows its
                // form.
                Dialogs.WhenShown<MultipleOffsetForm>(f =>
                {
                    Dialogs.Control<ComboBox>(f, "offsetCombo").Text = "2*2, 3";
                    Dialogs.Control<Button>(f, "okBtn").PerformClick();
                });

                new MultipleOffset().Start();

                // The new lines lie at Y = -2, -4 and -7, the running sums of 2, 2 and 3, each
                // offset taken from the line drawn before it.
                Assert.Equal(new[] { -7.0, -4.0, -2.0 }, d.ModelSpace<Line>().Where(l => l.ObjectId != line).Select(l => l.StartPoint.Y).OrderBy(y => y));
                // No temporary graphics remain after the command ends.
                Assert.Empty(TransientManager.CurrentTransientManager.Transients);
            }
        }

        [Fact]
        public void WriteSlope_LabelsEachPieceWithItsGradeInTheSignsColour()
        {
            using (var d = new Drawing())
            {
                // The first piece rises 1 over 10 units and the second falls 1 over 10, giving
                // grades of 10% and -10%.
                var pl = d.Poly3d(new Point3d(0, 0, 0), new Point3d(10, 0, 1), new Point3d(20, 0, 0));
                d.Answer(new[] { pl });
                Dialogs.WhenShown<SlopeStyleDialog>(f => Dialogs.Control<Button>(f, "OKbutton").PerformClick());

                new WriteSlopeTools().start();

                var labels = d.ModelSpace<DBText>().OrderBy(t => t.Position.X).ToArray();
                Assert.Equal(new[] { "10%", "-10%" }, labels.Select(t => t.TextString));
                // Ordered by X, the rising piece's label has colour index 3 and the falling
                // piece's has 1.
                Assert.Equal(new short[] { 3, 1 }, labels.Select(t => t.Color.ColorIndex));
            }
        }

        [Fact]
        public void LabelElevation_WritesTheHeightAboveTheBase_AndFollowsWhenMoved()
        {
            using (var d = new Drawing())
            {
                // The block holds an ELEVATION attribute; it sits at X = -50, away from the picked
                // points.
                d.Block("MITERO_ELEVATION_LABEL1", new Point3d(-50, 0, 0), ("ELEVATION", "0"));
                // Base point at Y = 10 with elevation 100, then a label point at Y = 12.3456; the
                // trailing null answers the next prompt.
                d.Answer(new Point3d(0, 10, 0), 100.0, new Point3d(5, 12.3456, 0), null);
                // Called before the command; the later check relies on the label text changing
                // when the block moves.
                BrimeRix.Acad.Tools.Tools.CentralEventHandler.CentralEventHandler.Init();

                new BrimeRix.Acad.Tools.Tools.LabelElevation.LabelElevation().PickElevationPoints();

                var label = d.ModelSpace<BlockReference>().Single(b => b.Position.X == 5);
                AttributeReference Elevation() => (AttributeReference)label.AttributeCollection[0].GetObject(OpenMode.ForRead);
                // 100 + (12.3456 - 10) = 102.3456, shown as 102.35.
                Assert.Equal("102.35", Elevation().TextString);
                using (var tr = d.Db.TransactionManager.StartTransaction())
                {
                    ((Entity)tr.GetObject(label.ObjectId, OpenMode.ForWrite)).TransformBy(Matrix3d.Displacement(new Vector3d(0, 2, 0)));
                    tr.Commit();
                }
                Assert.Equal("104.35", Elevation().TextString);
            }
        }

        [Fact]
        public void BlockLegend_CountsTheBlocks_AndUpdateCountsAgain()
        {
            using (var d = new Drawing())
            {
                var tree = d.Block("TREE", new Point3d(0, 0, 0));
                var def = ((BlockReference)tree.GetObject(OpenMode.ForRead)).BlockTableRecord;
                d.Add(new BlockReference(new Point3d(5, 0, 0), def));
                d.Block("LAMP", new Point3d(9, 0, 0));
                // The table's insertion point is the second answer, placed away from the blocks.
                d.Answer(null, new Point3d(100, 0, 0));

                new PointLegendCtrl().Start(LegendType.Blocks, false);

                var table = d.ModelSpace<Table>().Single();
                string Row(int r) => table.Cells[r, 1].TextString + "=" + table.Cells[r, 2].TextString;
                // Rows 2 and 3 hold the block names with their counts, sorted by name: one LAMP
                // and two TREE references.
                Assert.Equal(new[] { "LAMP=1", "TREE=2" }, new[] { Row(2), Row(3) });
                Assert.Equal(new Point3d(100, 0, 0), table.Position);

                d.Add(new BlockReference(new Point3d(7, 0, 0), def));
                // A third TREE reference was added above, so updating recounts it as 3 without
                // making a new table.
                new PointLegendCtrl().UpdateBlockLegend(false, false);
                Assert.Equal("TREE=3", Row(3));
            }
        }

        [Fact]
        public void HatchAndLinetypeLegends_CountByPatternAndLinetype()
        {
            using (var d = new Drawing())
            {
                var hatch = new Hatch();
                d.Add(hatch);
                hatch.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31");
                d.Add(new Line(Point3d.Origin, new Point3d(1, 0, 0)));
                d.Add(new Circle(Point3d.Origin, Vector3d.ZAxis, 1) { Linetype = "ByBlock" });

                // The hatch legend is made first and the linetype legend second, so tables[0] and
                // tables[1] are read in that order.
                new PointLegendCtrl().Start(LegendType.Hatches, true);
                new PointLegendCtrl().Start(LegendType.Lines, true);

                var tables = d.ModelSpace<Table>();
                Assert.Equal("ANSI31=1", tables[0].Cells[2, 1].TextString + "=" + tables[0].Cells[2, 2].TextString);
                // The circle's ByBlock linetype and the line's Continuous appear as separate rows.
                Assert.Equal(new[] { "ByBlock", "Continuous" }, new[] { tables[1].Cells[2, 1].TextString, tables[1].Cells[3, 1].TextString });
            }
        }

        [Fact]
        public void DrawOrder_PutsThePresetsLayersAboveAndBelow()
        {
            using (var d = new Drawing())
            {
                foreach (var l in new[] { "top", "red", "white" }) Layer(d, l);
                var white = d.Add(new Line { Layer = "white" });
                var top = d.Add(new Line { Layer = "top" });
                var red = d.Add(new Line { Layer = "red" });
                var zero = d.Add(new Line());
                Dialogs.WhenShown<DrawOrderByLayer>(f =>
                {
                    // Above lists top before red, and Below lists white; layer 0 is not named in
                    // the preset.
                    f.ApplyPreset(new DrawOrderByLayer.Preset { Above = { "top", "red" }, Below = { "white" } });
                    Dialogs.Control<Button>(f, "btnOk").PerformClick();
                });

                new DrawOrder().Start();

                var ms = (BlockTableRecord)d.Db.CurrentSpaceId.GetObject(OpenMode.ForRead);
                var dot = (DrawOrderTable)ms.DrawOrderTableId.GetObject(OpenMode.ForRead);
                // Bottom to top: white below everything, the unnamed layer 0 line next, then red,
                // then top uppermost.
                Assert.Equal(new[] { white, zero, red, top }, dot.GetFullDrawOrder(0).Cast<ObjectId>());
            }
        }

        [Fact]
        public void SetLayoutForm_SavesTheLayoutScaleAndMargins()
        {
            using (var d = new Drawing())
            {
                var lfp = new LayoutFromPolyline();
                Dialogs.WhenShown<SetLayoutForm>(f =>
                {
                    Dialogs.Control<ComboBox>(f, "cmbScale").Text = "1:50";
                    Dialogs.Control<TextBox>(f, "txtTop").Text = "5";
                    Dialogs.Control<Button>(f, "btnOk").PerformClick();
                });

                // The form is given the controller before it is shown, and the handler above fills
                // it in and presses OK.
                var result = Application.ShowModalDialog(new SetLayoutForm { _lfpCont = lfp });

                Assert.Equal(DialogResult.OK, result);
                var saved = new BrimeRix.Acad.Tools.Tools.LayoutFromPolyline.MySettings("MiteroSetViewport").Settings;
                // The scale 1:50 is saved as 1 / 50 = 0.02 and the top margin as 5; the layout
                // name comes out as Layout1.
                Assert.Equal(("Layout1", 0.02, 5.0), (saved.layoutName, saved.scale, saved.top));
            }
        }

        [Fact]
        public void SpreadsheetProperties_WritesEditedCellsBack_AndSavesTheSheet()
        {
            using (var d = new Drawing())
            {
                var c1 = d.Add(new Circle(Point3d.Origin, Vector3d.ZAxis, 2));
                var c2 = d.Add(new Circle(new Point3d(9, 0, 0), Vector3d.ZAxis, 3));
                d.Answer(new[] { c1, c2 });
                var file = Path.Combine(Drawing.Home, "sheet.xlsx");
                // Start runs before the form exists, and controller and form are then linked both
                // ways before the dialog opens.
                var controller = new PropertySpreadsheetController();
                controller.Start();
                var form = new SpreadsheetPropertiesForm { _PSC = controller };
                controller._csF = form;
                Dialogs.WhenShown<SpreadsheetPropertiesForm>(f =>
                {
                    // Row 0 belongs to the first circle, whose radius goes from 2 to 5.
                    Dialogs.Control<DataGridView>(f, "dgvProperties").Rows[0].Cells["Radius"].Value = "5";
                    Dialogs.Control<Button>(f, "btnApply").PerformClick();
                    // The sheet is saved to the file after Apply, while the dialog is still open.
                    f.SaveTest(file);
                });

                Application.ShowModalDialog(form);

                Assert.Equal(5.0, ((Circle)c1.GetObject(OpenMode.ForRead)).Radius);
                // The open-dialog flag is cleared once the modal dialog closes.
                Assert.False(PropertySpreadsheetController._isDialogueOpened);
                using (var p = new OfficeOpenXml.ExcelPackage(new FileInfo(file)))
                {
                    var sheet = p.Workbook.Worksheets[1];
                    // Row 1 holds the column names, and the first 60 columns are searched for
                    // Radius.
                    int radius = Enumerable.Range(1, 60).First(c => (string)sheet.Cells[1, c].Value == "Radius");
                    // The first circle's new radius and the second circle's unchanged radius are
                    // stored as text.
                    Assert.Equal(new[] { "5", "3" }, new[] { sheet.Cells[2, radius].Value, sheet.Cells[3, radius].Value });
                }
            }
        }

        /// <summary>
        /// Native entry point that takes the vertex values the editor reads for a feature line.
        /// </summary>
        [DllImport("MiteroCLibAcad.arx")]
        private static extern void standin_featureline(double[] points, int length);

        [Fact]
        public void ElevationEditor_SelectShowsTheFeatureLinesPoints_InOneWindowThatFreesTheCommandWhenClosed()
        {
            using (var d = new Drawing())
            {
                var pl = d.Poly3d(new Point3d(0, 0, 10), new Point3d(20, 0, 11), new Point3d(30, 0, 11));
                // the native module's answer: X, Y, Z and station of each vertex
                standin_featureline(new[] { 0, 0, 10, 0, 20, 0, 11, 20, 30, 0, 11, 30.0 }, 12);
                d.Answer(new[] { pl });
                try
                {
                    new ElevationEditorEngine().Start();

                    var window = System.Windows.Forms.Application.OpenForms.OfType<ElevationEditorDialog>().Single();
                    // The static flag is set while the window is open.
                    Assert.True(ElevationEditorDialog._isDialogueOpened);
                    Dialogs.Control<ToolStrip>(window, "toolStrip").Items["btnSelect"].PerformClick();
                    var rows = Dialogs.Control<DataGridView>(window, "dgvPoints").Rows.Cast<DataGridViewRow>().Select(r => (GridPointModel)r.DataBoundItem);
                    // The grid shows each vertex's Z from the native values: 10, 11 and 11.
                    Assert.Equal(new[] { 10.0, 11.0, 11.0 }, rows.Select(p => p.Elevation));
                    window.Close();
                    // Closing the window clears the flag that blocks another start of the command.
                    Assert.False(ElevationEditorDialog._isDialogueOpened);
                }
                finally
                {
                    // Passes no points and zero length even when an assertion above fails.
                    standin_featureline(null, 0);
                }
            }
        }

        [Fact]
        public void PolylineWipeout_Entire_MasksABandOfTheOffsetAroundThePolyline()
        {
            // The settings config is copied from the test's Resources folder into the data path,
            // overwriting any earlier copy.
            var config = Path.Combine(Mitero.GeneralTools.dataPath(), "BrimeRixPolylineWipeoutSettings.exe.config");
            Directory.CreateDirectory(Path.GetDirectoryName(config));
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "BrimeRixPolylineWipeoutSettings.exe.config"), config, true);
            using (var d = new Drawing())
            {
                var pl = new Polyline();
                pl.AddVertexAt(0, new Point2d(0, 0), 0, 0, 0);
                pl.AddVertexAt(1, new Point2d(10, 0), 0, 0, 0);
                var id = d.Add(pl);
                // Offset 1, the polyline as the selection, then the Entire option.
                d.Answer(1.0, new[] { id }, "Entire");

                Assert.True(new PlineWipeoutTools().run());

                // Corners are rounded to 9 decimals and, below, deduplicated and sorted, so the
                // check ignores floating-point noise, vertex order and repeats.
                var corners = d.ModelSpace<Wipeout>().Single().GetClipBoundary().Cast<Point2d>().Select(p => (Math.Round(p.X, 9), Math.Round(p.Y, 9)));
                // A band 1 unit each side of the line from X = 0 to X = 10.
                Assert.Equal(new[] { (0.0, -1.0), (0.0, 1.0), (10.0, -1.0), (10.0, 1.0) }, corners.Distinct().OrderBy(p => p));
                // The offset given at the prompt is saved to the settings.
                Assert.Equal(1.0, new MySettingsWipeout("BrimeRixPolylineWipeoutSettings").Settings.Offset);
            }
        }

        [Fact]
        public void PolylineWipeout_Frame_GoesOnWithTheStoredOffset()
        {
            using (var d = new Drawing())
            {
                var config = Path.Combine(Mitero.GeneralTools.dataPath(), "BrimeRixPolylineWipeoutSettings.exe.config");
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "BrimeRixPolylineWipeoutSettings.exe.config"), config, true);
                // Stores an offset of 2 before the command runs.
                var stored = new MySettingsWipeout("BrimeRixPolylineWipeoutSettings");
                stored.Settings.Offset = 2.0;
                stored.SaveSettings();
                var pl = new Polyline();
                pl.AddVertexAt(0, new Point2d(0, 0), 0, 0, 0);
                pl.AddVertexAt(1, new Point2d(10, 0), 0, 0, 0);
                var id = d.Add(pl);
                // Frame is given in place of a number, so the stored offset is used.
                d.Answer("Frame", new[] { id }, "Entire");

                Assert.True(new PlineWipeoutTools().run());

                var corners = d.ModelSpace<Wipeout>().Single().GetClipBoundary().Cast<Point2d>().Select(p => (Math.Round(p.X, 9), Math.Round(p.Y, 9)));
                // The band is 2 units each side, the stored offset.
                Assert.Equal(new[] { (0.0, -2.0), (0.0, 2.0), (10.0, -2.0), (10.0, 2.0) }, corners.Distinct().OrderBy(p => p));
            }
        }

        [Fact]
        public void SelectOnLayer_SelectsEverythingOnThePickedObjectsLayer()
        {
            using (var d = new Drawing())
            {
                Layer(d, "road");
                var a = d.Add(new Line { Layer = "road" });
                // This line stays on layer 0 and must not be selected.
                d.Add(new Line());
                var b = d.Add(new Circle { Layer = "road" });
                d.Answer(a);

                var selected = new Mitero.AcadXT.SelectionFilter.SelectAllOnLayer.SelectOnLayer().Select();

                // Both the line and the circle on road are returned, in creation order.
                Assert.Equal(new[] { a, b }, selected);
                // The same two ids are left as the editor's implied selection.
                Assert.Equal(new[] { a, b }, d.Doc.Editor.SelectImplied().Value.GetObjectIds());
            }
        }
    }
}
