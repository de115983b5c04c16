using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using BrimeRix.Acad.Tools;
using Xunit;

namespace BrimeRixAcadTools.Tests
{
    public class FormCommandTests
    {
        [Fact]
        public void TotalLength_ShowsTheLengthsOfTheSelectedCurvesByType()
        {
            using (var d = new Drawing())
            {
                var a = d.Add(new Line(new Point3d(0, 0, 0), new Point3d(3, 0, 0)));
                var b = d.Add(new Line(new Point3d(0, 0, 0), new Point3d(0, 4, 0)));
                var pl = new Polyline();
                pl.AddVertexAt(0, new Point2d(0, 0), 0, 0, 0);
                pl.AddVertexAt(1, new Point2d(10, 0), 0, 0, 0);
                var c = d.Add(pl);
                var text = d.Add(new DBText { TextString = "not a curve" });
                d.Answer(new[] { a, b, c, text });
                string shown = null;
                Dialogs.WhenShown<TotalLengthForm>(f => shown = Dialogs.Control<System.Windows.Forms.TextBox>(f, "txtTotalLength").Text);

                var total = new TotalLength();

                Assert.Equal(new[] { ("Line", 2, 7.0), ("Polyline", 1, 10.0) },
                    total.totalLengthList.Select(t => (t.Entity, t.TotalCount, t.TotalLength)));
                Assert.Equal("17.0000", shown);
            }
        }
    }
}

namespace BrimeRixAcadTools.Tests
{
    using System.Windows.Forms;
    using Autodesk.AutoCAD.ApplicationServices;
    using Autodesk.AutoCAD.DatabaseServices;
    using Autodesk.AutoCAD.Geometry;
    using BrimeRix.ACADLib;
    using Mitero.AcadXT.SelectionFilter.Forms;
    using Mitero.Library.Components;
    using Xunit;

    public class SelectionFilterTests
    {
        [Fact]
        public void SelectionFilter_SelectsTheCheckedTypeOfTheCurrentLayout()
        {
            using (var d = new Drawing())
            {
                var a = d.Add(new Line(Point3d.Origin, new Point3d(1, 0, 0)));
                var b = d.Add(new Line(Point3d.Origin, new Point3d(0, 1, 0)));
                d.Add(new Circle(Point3d.Origin, Vector3d.ZAxis, 1));
                d.Add(new Line(Point3d.Origin, new Point3d(1, 1, 0)), BlockTableRecord.PaperSpace);
                string[] groups = null;
                Dialogs.WhenShown<SelectionFilterForm>(f =>
                {
                    var tree = Dialogs.Control<TreeViewToolbar2>(f, "treeControl").TreeView;
                    groups = tree.Nodes.Select(n => n.Text).ToArray();
                    foreach (var leaf in tree.Nodes.Single(n => n.Text.StartsWith("Line")).Nodes) leaf.Checked = true;
                    Dialogs.Control<Button>(f, "butOK").PerformClick();
                });

                using (var t = d.Db.TransactionManager.StartTransaction())
                {
                    Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(new SelectionFilterForm(t));
                    t.Commit();
                }

                Assert.Equal(new[] { "Circle (1)", "Line (2)" }, groups);
                Assert.Equal(new[] { a, b }, d.Doc.Editor.SelectImplied().Value.GetObjectIds());
            }
        }

        [Fact]
        public void License_RefusesAndSaysSo()
        {
            using (var d = new Drawing())
            {
                string text = null;
                Dialogs.WhenShown<Form>(f => text = string.Join(" ", f.Controls.OfType<Label>().Select(l => l.Text)));

                MiteroLicense.ShowLicenseDialog();

                Assert.False(MiteroLicense.Status);
                Assert.Contains("No valid license", text);
            }
        }
    }
}
