using System;
using System.Linq;
using System.Runtime.InteropServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using BrimeRix.Acad.Tools;
using Mitero.Translations;
using Xunit;

namespace BrimeRixAcadTools.Tests
{
    public class CommandTests
    {
        [DllImport("MiteroGradingAcad.arx")]
        private static extern void standin_last_grading(out int mode, out double midOrdinateDistance);

        [Fact]
        public void ConvertTo3DPoly_TakesTheMidOrdinateAndEraseOptions_BeforeConverting()
        {
            using (var d = new Drawing())
            {
                var line = d.Add(new Line(Point3d.Origin, new Point3d(10, 0, 0)));
                // the line, Mid-ordinate 0.25, Erase the source: Yes, Enter to convert
                d.Answer(new[] { line }, "Mid-ordinate", 0.25, "Erase", "Yes", null);

                new ConvertTo3DPoly().ConvertTo3DPline();

                standin_last_grading(out var mode, out var distance);
                Assert.Equal((0, 0.25), (mode, distance));
                Assert.True(line.IsErased);
            }
        }

        [Fact]
        public void TextSum_AddsTextMTextAndAttributeNumbers_AndPrintsTheSum()
        {
            using (var d = new Drawing())
            {
                var text = d.Add(new DBText { TextString = "L=12.5 m" });
                var mtext = d.Add(new MText { Contents = "3\\P4.5" });
                d.Answer(new[] { text, mtext }, new Point3d(5, 5, 0));

                new SumTool().SumFromSelText();

                var printed = d.ModelSpace<DBText>().Single(t => t.ObjectId != text);
                Assert.Equal(20.0, double.Parse(printed.TextString));
                Assert.Equal(new Point3d(5, 5, 0), printed.Position);
            }
        }

        [Fact]
        public void TextSum_CancelAtThePointPrompt_PrintsNoSum()
        {
            using (var d = new Drawing())
            {
                var text = d.Add(new DBText { TextString = "12" });
                d.Answer(new[] { text }, Autodesk.AutoCAD.EditorInput.PromptStatus.Cancel);

                new SumTool().SumFromSelText();

                Assert.Single(d.ModelSpace<DBText>());
            }
        }

        [Fact]
        public void TextSum_SkipsAnInvisibleAttribute_AndSumsTheVisibleOnesAfterIt()
        {
            using (var d = new Drawing())
            {
                var block = d.Block("PT", Point3d.Origin, ("ID", "100"), ("L", "3"), ("W", "4.5"));
                using (var tr = d.Db.TransactionManager.StartTransaction())
                {
                    var id = ((BlockReference)tr.GetObject(block, OpenMode.ForRead)).AttributeCollection.Cast<ObjectId>().First();
                    ((AttributeReference)tr.GetObject(id, OpenMode.ForWrite)).Invisible = true;
                    tr.Commit();
                }
                d.Answer(new[] { block }, new Point3d(5, 5, 0));

                new SumTool().SumFromSelText();

                Assert.Equal(7.5, double.Parse(d.ModelSpace<DBText>().Single().TextString));
            }
        }

        [Fact]
        public void Interpolate3dPl_GradesTheVerticesBetweenThePickedEnds()
        {
            using (var d = new Drawing())
            {
                var pl = d.Poly3d(new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(30, 0, 0), new Point3d(40, 0, 0));
                // the polyline, its first vertex (keyword) at 10, its last vertex (Enter takes the default keyword) at 50, Enter to finish
                d.Answer(pl, "First", 10.0, null, 50.0, null);

                new Interpolate3dPl().RunBusiness();

                Assert.Equal(new[] { 10.0, 20.0, 40.0, 50.0 }, Drawing.Vertices(pl).Select(p => Math.Round(p.Z, 9)));
            }
        }

        [Fact]
        public void Interpolate3dPl_RefusesAVertexPickedTwice_AfterItsElevationWasEntered()
        {
            using (var d = new Drawing())
            {
                var pl = d.Poly3d(new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(30, 0, 0), new Point3d(40, 0, 0));
                // the first vertex at 10, the second at 20, the second again (refused), the last at 50, Enter to finish
                d.Answer(pl, "First", 10.0, new Point3d(10, 0, 0), 20.0, new Point3d(10, 0, 0), new Point3d(40, 0, 0), 50.0, null);

                new Interpolate3dPl().RunBusiness();

                Assert.Contains("Cannot select the same point twice.", d.Messages);
                Assert.Equal(new[] { 10.0, 20.0, 40.0, 50.0 }, Drawing.Vertices(pl).Select(p => Math.Round(p.Z, 9)));
            }
        }

        [Fact]
        public void Interpolate3dPl_Extrapolate_CarriesTheEndGradesToTheEnds()
        {
            using (var d = new Drawing())
            {
                var pl = d.Poly3d(new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(20, 0, 0), new Point3d(25, 0, 0), new Point3d(40, 0, 0));
                d.Answer(pl, new Point3d(10, 0, 0), 10.0, new Point3d(20, 0, 0), 20.0, new Point3d(25, 0, 0), 30.0, "Extrapolate");

                new Interpolate3dPl().RunBusiness();

                Assert.Equal(new[] { 0.0, 10.0, 20.0, 30.0, 60.0 }, Drawing.Vertices(pl).Select(p => Math.Round(p.Z, 9)));
            }
        }

        [Fact]
        public void Translations_ComeFromTheProductsLanguageFile_AndMissingOnesStayAsTheyAre()
        {
            var folder = System.IO.Path.Combine(Drawing.Home, "Languages", "MITERO_ACADToolkit");
            System.IO.Directory.CreateDirectory(folder);
            System.IO.File.WriteAllText(System.IO.Path.Combine(folder, "Deutsch.json"), "{ \"\\nSelect a 3d polyline\": \"\\nEine 3D-Polylinie wählen\" }");
            using (var d = new Drawing())
            {
                try
                {
                    Mitero.Translations.TranslationManager.Instance.SetProduct("MITERO_ACADToolkit", BrimeRix.ACADLib.MiteroSetupUtils.LanguageFolder);
                    Mitero.Translations.TranslationManager.Instance.SetCurrentLanguage("Deutsch");
                    d.Answer(Autodesk.AutoCAD.EditorInput.PromptStatus.Cancel);

                    new Interpolate3dPl().RunBusiness();
                }
                finally
                {
                    Mitero.Translations.TranslationManager.Instance.SetCurrentLanguage("English");
                }
                Assert.Contains("Eine 3D-Polylinie wählen", d.Messages);
                Assert.Equal("Done", "Done".Translate());
            }
        }

        [Fact]
        public void Poly3dFillet_ReplacesTheCornerWithAnArcOfTheGivenRadius()
        {
            using (var d = new Drawing())
            {
                var pl = d.Poly3d(new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 10, 0));
                d.Answer(pl, new Point3d(10, 0, 0), 2.0, null);

                new Poly3dFillet().RunBusiness();

                var v = Drawing.Vertices(pl);
                Assert.DoesNotContain(new Point3d(10, 0, 0), v);
                Assert.True(v.Length > 4);
                var center = new Point3d(8, 2, 0);
                Assert.All(v.Skip(1).Take(v.Length - 2), p => Assert.Equal(2.0, p.DistanceTo(center), 6));
                var length = ((Polyline3d)pl.GetObject(OpenMode.ForRead)).Length;
                Assert.InRange(length, 16 + Math.PI - 0.01, 16 + Math.PI);
                // the radius is remembered for the next run
                Assert.Equal(2.0, new SettingsFillet("BrimeRixPoly3dFillettSettings", "FILLETPOLY3D").Settings.DefaultRadius);
            }
        }
    }
}
