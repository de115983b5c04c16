/*
 * Drives the plugin's Align, LayoutFromPolyline, ExtractBlockValues and XDATA code against an
 * in-memory Drawing and checks what each leaves in the database, the data grid or the prompt. Each
 * test builds its entities through Drawing, queues the answers to the command's prompts with
 * Answer, and then runs the command, inside its own transaction where the command takes one.
 * UpdateFrame builds a paper-space viewport and a frame block carrying the extended data UpdateVP
 * reads, then calls UpdateVP, so its two tests only inspect what UpdateVP changed.
 */
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using BrimeRix.Acad.Tools;
using BrimeRix.Acad.Tools.Tools.LayoutFromPolyline;
using BrimeRix.Acad.Tools.Tools.WriteXYZ;
using BrimeRix.ACADLib;
using Xunit;

namespace BrimeRixAcadTools.Tests
{
    public class MoreCommandTests
    {
        [Fact]
        public void Align_MovesTheBoundingCornerOntoThePickedGuideLine()
        {
            using (var d = new Drawing())
            {
                // The circle's bounding box runs from (4,4) to (6,6), and the guide line lies
                // along y = 10.
                var circle = d.Add(new Circle(new Point3d(5, 5, 0), Vector3d.ZAxis, 1));
                var guide = d.Add(new Line(new Point3d(0, 10, 0), new Point3d(20, 10, 0)));
                // The prompts are answered in order: first the circle as the selection, then the
                // line as the guide.
                d.Answer(new[] { circle }, guide);

                using (var tr = d.Db.TransactionManager.StartTransaction())
                {
                    var align = new Align(tr);
                    align.AlignBy(EntityBounding.Align.BottomLeft);
                    align.AlignMode(EntityBounding.Mode.Move);
                    align.Start(tr);
                    tr.Commit();
                }

                // BottomLeft puts the box's bottom edge, y = 4, onto y = 10, a move of 6 upward,
                // so the centre goes from (5,5) to (5,11) while x is kept.
                Assert.Equal(new Point3d(5, 11, 0), ((Circle)circle.GetObject(OpenMode.ForRead)).Center);
            }
        }

        [Fact]
        public void Align_ByTwoPoints_UsesTheLineThroughThem()
        {
            using (var d = new Drawing())
            {
                var circle = d.Add(new Circle(new Point3d(5, 5, 0), Vector3d.ZAxis, 1));
                // The keyword "Points" followed by two points gives the guide as the line through
                // them, again y = 10.
                d.Answer(new[] { circle }, "Points", new Point3d(0, 10, 0), new Point3d(20, 10, 0));

                using (var tr = d.Db.TransactionManager.StartTransaction())
                {
                    var align = new Align(tr);
                    align.AlignBy(EntityBounding.Align.TopCenter);
                    align.AlignMode(EntityBounding.Mode.Move);
                    align.Start(tr);
                    tr.Commit();
                }

                // TopCenter brings the top edge, y = 6, up to y = 10, a move of 4, so the centre
                // goes from (5,5) to (5,9).
                Assert.Equal(new Point3d(5, 9, 0), ((Circle)circle.GetObject(OpenMode.ForRead)).Center);
            }
        }

        [Fact]
        public void LayoutFromPolyline_UpdateVP_TurnsTheViewportAndNorthArrowWithTheFrame()
        {
            using (var d = new Drawing())
            {
                var arrow = d.Block("ARROW", new Point3d(10, 10, 0));
                // The arrow's handle goes into the frame's extended data, which is how UpdateVP
                // finds the arrow it turns.
                var vp = UpdateFrame(d, arrow.Handle.ToString());

                // UpdateFrame gives the frame an Angle of PI/2 + 0.5, and the twist is expected to
                // be minus the 0.5 beyond PI/2.
                Assert.Equal(-0.5, vp.TwistAngle, 9);
                // The viewport is 200 x 100 on paper at scale 0.5, so the frame is 400 x 200 in
                // model space. Half of that, (200, 100), is turned by 0.5 and added to the
                // insertion point (100, 50).
                var center = new Point3d(100, 50, 0) + new Vector3d(200, 100, 0).RotateBy(0.5, Vector3d.ZAxis);
                // The view centre is expected in the axes of the twisted view, so the model point
                // is turned back by -0.5 about the origin.
                var expected = new Point2d(center.X, center.Y).RotateBy(-0.5, Point2d.Origin);
                Assert.Equal(expected.X, vp.ViewCenter.X, 9);
                Assert.Equal(expected.Y, vp.ViewCenter.Y, 9);
                Assert.Equal(-0.5, ((BlockReference)arrow.GetObject(OpenMode.ForRead)).Rotation, 9);
                Assert.Equal("Model", LayoutManager.Current.CurrentLayout);
            }
        }

        [Fact]
        public void LayoutFromPolyline_UpdateVP_TurnsTheViewportOfAFrameMadeWithoutNorthArrow()
        {
            using (var d = new Drawing())
            {
                // as Start stores it when the north arrow is turned off
                var vp = UpdateFrame(d, ObjectId.Null.Handle.ToString());

                // The null handle names no arrow, yet the viewport's twist is still expected to
                // follow the frame.
                Assert.Equal(-0.5, vp.TwistAngle, 9);
            }
        }

        // LayoutFromPolyline.Start shows a WPF message box, which Mono cannot load; the frame
        // and viewport that Start leaves are made here, and UpdateVP realigns them.
        private static Viewport UpdateFrame(Drawing d, string northArrowHandle)
        {
            // The frame's H, W and Scale data below repeat these numbers: paper size 200 x 100 at
            // CustomScale 0.5.
            var vp = new Viewport { Width = 200, Height = 100, CustomScale = 0.5 };
            // The viewport is added first so that it has a handle for the frame's
            // Mitero_Frame_Layout entry.
            d.Add(vp, BlockTableRecord.PaperSpace);
            var frameId = d.Block("FRAME", new Point3d(100, 50, 0));
            using (var tr = d.Db.TransactionManager.StartTransaction())
            {
                var frame = (BlockReference)tr.GetObject(frameId, OpenMode.ForWrite);
                // This Angle is the value from which the tests derive the expected twist of -0.5
                // and the turned view centre.
                frame.DynamicBlockReferencePropertyCollection.Add(new DynamicBlockReferenceProperty("Angle", System.Math.PI / 2 + 0.5));
                Eed.EedSet(tr, frameId, "Mitero_Frame_Layout", vp.Handle.ToString());
                Eed.EedSet(tr, frameId, "Mitero_Frame_H", 100.0);
                Eed.EedSet(tr, frameId, "Mitero_Frame_W", 200.0);
                Eed.EedSet(tr, frameId, "Mitero_Frame_Scale", 0.5);
                Eed.EedSet(tr, frameId, "Mitero_North_Arrow", northArrowHandle);
                LayoutFromPolyline.UpdateVP(tr, frame);
                tr.Commit();
            }
            return vp;
        }

        [Fact]
        public void WriteXYZ_ReadsNameAndElevationAttributesOfTheSelectedBlocks()
        {
            using (var d = new Drawing())
            {
                // The attributes supply the name P1 and the elevation 12.5, while easting and
                // northing come from the insertion point (10, 20).
                var block = d.Block("PT", new Point3d(10, 20, 0), ("OZNAKA", "P1"), ("VISINA", "12.5"));
                d.Answer(new[] { block });

                var eoc = new ExtractBlockValues();
                // TryReadJson runs before Tool, and Tool fills blockListParam from the selected
                // block.
                eoc.TryReadJson();
                eoc.Tool();

                var row = eoc.blockListParam.Single();
                // Each value is written with three decimals, so 12.5 becomes 12.500 and 10 becomes
                // 10.000.
                Assert.Equal(("P1", "10.000", "20.000", "12.500"), (row.name, row.easting, row.northing, row.elevation));
                using (var form = new ExportTemplateForm(eoc))
                {
                    // The text holds a tab-separated header row and then one CRLF-ended row for
                    // the block.
                    Assert.Equal("Name\tEasting\tNorthing\tElevation\r\nP1\t10.000\t20.000\t12.500\r\n", form.CollectDataFromSpreadsheet().ToString());
                }
            }
        }

        [Fact]
        public void WriteXYZ_EditingACoordinateCellWithACommaDecimalCulture_KeepsItsValue()
        {
            // The culture is saved before any change so that the finally block can restore it for
            // the tests that run after this one.
            var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            using (var d = new Drawing())
            {
                var block = d.Block("PT", new Point3d(10, 20, 0), ("OZNAKA", "P1"), ("VISINA", "12.5"));
                d.Answer(new[] { block });
                var eoc = new ExtractBlockValues();
                eoc.TryReadJson();
                eoc.Tool();
                try
                {
                    // de-DE uses a comma as its decimal separator. It is set after Tool, so only
                    // the grid editing runs under it.
                    System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
                    using (var form = new ExportTemplateForm(eoc))
                    {
                        var grid = Dialogs.Control<System.Windows.Forms.DataGridView>(form, "TableAttData");
                        object elevation = null;
                        // The edits are made in the shown callback because ShowDialog does not
                        // return until the form closes.
                        Dialogs.WhenShown<ExportTemplateForm>(f =>
                        {
                            // the elevation cell, "12.500", opened for editing and left as it is
                            grid.CurrentCell = grid.Rows[0].Cells[3];
                            grid.BeginEdit(true);
                            grid.EndEdit();
                            elevation = grid.Rows[0].Cells[3].Value;
                            // the easting typed in the culture's own way
                            grid.CurrentCell = grid.Rows[0].Cells[1];
                            grid.BeginEdit(true);
                            grid.EditingControl.Text = "10,5";
                            grid.EndEdit();
                        });
                        form.ShowDialog();
                        // Opening and closing the cell leaves "12.500" unchanged, and "10,5" typed
                        // in the comma culture is stored as "10.500", with a dot and three
                        // decimals.
                        Assert.Equal(("12.500", "10.500"), (elevation, grid.Rows[0].Cells[1].Value));
                    }
                }
                finally
                {
                    // This restores the thread culture even when an assertion fails, so later
                    // tests do not run under de-DE.
                    System.Threading.Thread.CurrentThread.CurrentCulture = culture;
                }
            }
        }
    }
}

namespace BrimeRixAcadTools.Tests
{
    using Autodesk.AutoCAD.DatabaseServices;
    using Autodesk.AutoCAD.EditorInput;
    using Autodesk.AutoCAD.Geometry;
    using BrimeRix.ACADLib;
    using Mitero.AutoCAD.Library;
    using Xunit;

    /// <summary>
    /// Checks that the XDATA of a selected entity is written to the command line, with the
    /// application name followed by its value as a DXF pair.
    /// </summary>
    public class XDataTests
    {
        [Fact]
        public void XData_OfTheSelectedEntity_IsWrittenToThePrompt()
        {
            // What MITERO_XDATA does: select, then show each entity's XDATA.
            using (var d = new Drawing())
            {
                var line = d.Add(new Line(Point3d.Origin, new Point3d(1, 0, 0)));
                using (var tr = d.Db.TransactionManager.StartTransaction())
                {
                    // One real value is stored under the application name Mitero_Frame_H before
                    // the selection is made.
                    Eed.EedSet(tr, line, "Mitero_Frame_H", 2.5);
                    tr.Commit();
                }
                d.Answer(new[] { line });

                var res = MiteroSelection.SelectEntities("Select an entity:");
                Assert.Equal(PromptStatus.OK, res.Status);
                MiteroData.DisplayInPrompt((Entity)res.Value[0].ObjectId.GetObject(OpenMode.ForRead));

                Assert.Contains("Line <" + line.Handle + ">, Layer: 0", d.Messages);
                // 1040 is the DXF group code for a real number in extended data, so the 2.5 stored
                // above is shown as (1040 . 2.5) under its application name.
                Assert.Contains("Mitero_Frame_H\n    (1040 . 2.5)", d.Messages);
            }
        }
    }
}
