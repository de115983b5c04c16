using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Mitero.Library.Components;
using Mitero.Translations;
using MiteroTestEngine;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace BrimeRix.Acad.Tools.Tests
{
    /// <summary>
    /// MITERO_TestsACAD: the in-drawing regression tests. A tree lists them by tool; the checked
    /// ones run, each in its drawing from Utilities.pathDWG (opened and made active), and their
    /// results are shown and written to Utilities.pathReport.
    /// </summary>
    public class ACADTests
    {
        /// <summary>One test: its tool, name, drawing and how to make it (once its drawing is active).</summary>
        public class TestCase
        {
            public string Group;
            public string Name;
            public string DWGfileName;
            public Func<TestTemplateClass> Create;
        }

        public static List<TestCase> AllTests()
        {
            var list = new List<TestCase>();
            void Add(string group, string name, string dwg, Func<string, string, TestTemplateClass> make) =>
                list.Add(new TestCase { Group = group, Name = name, DWGfileName = dwg, Create = () => make(name, dwg) });

            Add("Legend", "Block legend", "BlockLegend1.dwg", (n, f) => new BlockTableTest(n, f));
            Add("Legend", "Block legend update", "BlockLegendUpdate.dwg", (n, f) => new BlockTableUpdateTest(n, f));
            Add("Legend", "Hatch legend", "HatchLegend1.dwg", (n, f) => new HatchTableTest(n, f));
            Add("Legend", "Hatch legend update", "HatchLegendUpdate.dwg", (n, f) => new HatchTableUpdateTest(n, f));
            Add("Legend", "Line legend", "LineLegend1.dwg", (n, f) => new LineTableTest(n, f));
            Add("Legend", "Line legend update", "LineLegendUpdate.dwg", (n, f) => new LineTableUpdateTest(n, f));
            foreach (var t in TestModel.labelSlopeTestSettingsList) Add("Label slope", t.name, t.fileToLoad, (n, f) => new LabelSlopeTest(n, f));
            foreach (var t in TestModel.PolyWipeoutTestSettingsList) Add("Polyline wipeout", t.name, t.fileToLoad, (n, f) => new WipeoutTest(n, f));
            foreach (var t in TestModel.Offset3DTestSettingsList) Add("Offset 3D", t.name, t.fileToLoad, (n, f) => new Offset3DTest(n, f));
            foreach (var t in TestModel.WriteXYZTestSettingsList) Add("Write XYZ", t.name, t.fileToLoad, (n, f) => new WriteXYZTest(n, f));
            Add("Spreadsheet properties", "Create Excel file", "circle.dwg", (n, f) => new SpreadsheetPropertiesCreateExcelFileTest(n, f));
            Add("Draw order", "Draw order by layer", "DrawOrder1.dwg", (n, f) => new DrawOrderTest(n, f));
            Add("Text sum", "Text sum", "TextSum.dwg", (n, f) => new TextSumTest(n, f));
            Add("Viewport", "Create viewport", "CreateViewport.dwg", (n, f) => new CreateViewportTest(n, f));
            Add("Viewport", "Move viewport", "MoveViewport.dwg", (n, f) => new MoveViewportTest(n, f));
            Add("Convert to 3D polyline", "Convert to 3D polyline", "3Dline.dwg", (n, f) => new ConvertTo3DpolylineTest(n, f, 0.01, "6679", "3Dline_3Dpoly.dwg", "52a"));
            foreach (var t in TestModel.LabelElevationTestSettingsList) Add("Label elevation", t.name, "LabelElevation.dwg", (n, f) => new LabelElevationTest(n, f));
            Add("Multiple offset", "Multiple offset", "MultipleOffsetTest.dwg", (n, f) => new MultipleOffsetTest(n, f));
            return list;
        }

        /// <summary>Runs the tests one after the other; a test that throws has failed with that message.</summary>
        public List<TestModel.Rezultati> Run(IEnumerable<TestCase> tests, StringBuilder report)
        {
            var results = new List<TestModel.Rezultati>();
            foreach (var test in tests)
            {
                bool passed = false;
                string message;
                try
                {
                    string file = Path.Combine(Utilities.pathDWG, test.DWGfileName);
                    Document doc = Application.DocumentManager.Open(file, false);
                    Application.DocumentManager.MdiActiveDocument = doc;
                    test.Create().RunTest(out passed, out message);
                }
                catch (Exception ex)
                {
                    message = ex.Message;
                }
                results.Add(new TestModel.Rezultati { ImeTesta = test.Name, RezultatTesta = passed, RunTest = true });
                report.AppendLine((passed ? "PASSED  " : "FAILED  ") + test.Group + " / " + test.Name + (string.IsNullOrEmpty(message) ? "" : "  " + message.Trim()));
            }
            report.AppendLine(string.Format("{0} of {1} passed", results.Count(r => r.RezultatTesta), results.Count));
            return results;
        }

        public void TreeformtestGUI()
        {
            var form = new Form { Text = "MITERO tests", Size = new Size(600, 500), StartPosition = FormStartPosition.CenterScreen };
            var tree = new TreeViewToolbar2 { Dock = DockStyle.Fill, Mitero_ShowCheckBox = true };
            var output = new TextBox { Name = "txtReport", Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical, Dock = DockStyle.Bottom, Height = 150 };
            var run = new Button { Name = "btnRun", Text = "Run checked tests", Dock = DockStyle.Bottom };
            form.Controls.Add(tree);
            form.Controls.Add(run);
            form.Controls.Add(output);

            var helper = new RadTreeHelper(tree.TreeView);
            helper.Init();
            helper.ShowCheckboxesWithoutSelection();
            foreach (var test in AllTests()) helper.AddNewNode(test.Name, test, true, true, test.Group);
            helper.SortAndUpdateCount(true);

            run.Click += (s, e) =>
            {
                var checkedTests = RadTreeHelper.AllNodes(tree.TreeView.Nodes).Where(n => n.Checked && n.Value is TestCase).Select(n => (TestCase)n.Value).ToList();
                var report = new StringBuilder();
                Run(checkedTests, report);
                output.Text = report.ToString().Replace("\n", Environment.NewLine);
                Directory.CreateDirectory(Utilities.pathReport);
                File.WriteAllText(Path.Combine(Utilities.pathReport, "TestReport.txt"), report.ToString());
            };
            form.Translate();
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(form);
        }
    }
}
