/*
 * Runs commands of MyCommands, the sheet renaming dialog and the in-drawing test runner without
 * AutoCAD's UI. Dialogs.WhenShown is registered before the call that shows a form, and its
 * callback then reads or drives the form's controls by name. Results are checked on the form, the
 * controller's sheet model, the report text or the editor's messages. Process-wide state that a
 * test changes, such as the dynamic-update setting or an added document, is put back so that later
 * tests see it as it was.
 */
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using ACSMCOMPONENTS26Lib;
using Autodesk.AutoCAD.DatabaseServices;
using BrimeRix.Acad.Tools;
using BrimeRix.Acad.Tools.Tests;
using BrimeRix.Acad.Tools.Tools.RenameSheetSet;
using Xunit;

namespace BrimeRixAcadTools.Tests
{
    /// <summary>Commands of MyCommands that need no licence, and the sheet renaming and in-drawing test runner.</summary>
    public class PluginCommandTests
    {
        [Fact]
        public void RenameSheet_Dialog_WritesThePatternIntoTheSheetsLayoutNames()
        {
            using (var d = new Drawing())
            {
                var dst = Path.Combine(Drawing.Home, "Rename.dst");
                // The sheet set file holds one sheet, number A-01 with title Plan. It is opened
                // before the form is made, and the combo box is then set to the set's name,
                // Rename.
                File.WriteAllText(dst, "{\"Name\":\"Rename\",\"Sheets\":[{\"Number\":\"A-01\",\"Title\":\"Plan\",\"RevisionNumber\":\"0\",\"DrawingFile\":\"x.dwg\",\"LayoutHandle\":\"1\",\"LayoutName\":\"Layout1\",\"Properties\":[]}]}");
                new AcSmSheetSetMgr().OpenDatabase(dst, false);
                var ctrl = new RenameSSCtrl();
                var form = new FormRenameSheet { _SSCtrl = ctrl };
                Dialogs.WhenShown<FormRenameSheet>(f =>
                {
                    Dialogs.Control<ComboBox>(f, "ssCombo").SelectedItem = "Rename";
                    // The fields are filled from the sheet, so the pattern {Number} {Title} gives
                    // A-01 Plan.
                    Dialogs.Control<TextBox>(f, "txtPattern").Text = "{Number} {Title}";
                    Dialogs.Control<Button>(f, "btnPatternTest").PerformClick();
                    Dialogs.Control<Button>(f, "repBtn").PerformClick();
                });

                // RenameSSCtrl.Start shows the dialog so, then writes the sheet set (SetSSModel, which
                // needs WPF's MessageBox and cannot run under Mono).
                Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(form);

                // After the test button and then the replace button, the form is expected to close
                // with OK and report the chosen set.
                Assert.Equal((DialogResult.OK, "Rename"), (form.DialogResult, form.SSName));
                Assert.Equal("A-01 Plan", ctrl._SSModel[0].LayoutName);
            }
        }

        [Fact]
        public void InDrawingTests_ReportEachTest_AndFailWhereTheirDrawingIsMissing()
        {
            using (var d = new Drawing())
            {
                var report = new StringBuilder();
                var tests = ACADTests.AllTests();

                // Only the first two tests run. This Drawing holds none of the drawings they need,
                // so both are expected to fail and the summary to read 0 of 2.
                var results = new ACADTests().Run(tests.Take(2), report);

                Assert.Equal(new[] { false, false }, results.Select(r => r.RezultatTesta));
                Assert.Contains("FAILED  Legend / Block legend", report.ToString());
                Assert.Contains("0 of 2 passed", report.ToString());
            }
        }

        [Fact]
        public void About_ShowsTheVersionAndThatThereIsNoLicence()
        {
            using (var d = new Drawing())
            {
                string version = null, licence = null;
                // The labels are read while the form is up, because the About command shows the
                // form itself.
                Dialogs.WhenShown<BrimeRix.ACADLib.About.AboutForm>(f =>
                {
                    version = Dialogs.Control<Label>(f, "lblVersion").Text;
                    licence = Dialogs.Control<Label>(f, "lblLicense").Text;
                });

                new MyCommands().MITERO_Aboutacad();

                Assert.StartsWith("Version ", version);
                // No licence is present here, so the licence label is expected to read No valid
                // license.
                Assert.Equal("No valid license", licence);
            }
        }

        [Fact]
        public void GeneralSettings_ShowsTheChoicesInForce()
        {
            using (var d = new Drawing())
            {
                // The setting is flipped so that the checkbox can only match if the form reads the
                // value in force rather than a default.
                var before = BrimeRix.Acad.Tools.Tools.GeneralSettings.GeneralSettings.DisableDynamicUpdates;
                BrimeRix.Acad.Tools.Tools.GeneralSettings.GeneralSettings.DisableDynamicUpdates = !before;
                bool? shown = null;
                Dialogs.WhenShown<BrimeRix.Acad.Tools.Tools.GeneralSettings.FormGeneralSettings>(f => shown = Dialogs.Control<CheckBox>(f, "checkBoxDisableUpdates").Checked);

                // OK (btnOk_Click) sets the feature-line overrule of MiteroCLibAcad.arx and may show WPF's MessageBox: not run here.
                Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(new BrimeRix.Acad.Tools.Tools.GeneralSettings.FormGeneralSettings());

                // The setting is restored before the assertion so that a failing check does not
                // leave it flipped for later tests.
                BrimeRix.Acad.Tools.Tools.GeneralSettings.GeneralSettings.DisableDynamicUpdates = before;
                Assert.Equal(!before, shown);
            }
        }

        [Fact]
        public void MessageDialogLisp_ShowsTheFirstTextAsMessage_AndTheSecondAsTitle()
        {
            string title = null;
            // The next form shown of any type is caught, and its caption is taken as the title.
            Dialogs.WhenShown<Form>(f => title = f.Text);

            // The argument list is Text, Int16, Text. The first text is the message and the last
            // text is the title.
            MyCommands.Mitero_MessageDialog(new ResultBuffer(new TypedValue((int)Autodesk.AutoCAD.Runtime.LispDataType.Text, "Hello"),
                new TypedValue((int)Autodesk.AutoCAD.Runtime.LispDataType.Int16, (short)1), new TypedValue((int)Autodesk.AutoCAD.Runtime.LispDataType.Text, "Title")));

            Assert.Equal("Title", title);
        }

        [Fact]
        public void OpenDwgFolder_OfADrawingWithNoFolder_AsksToSaveIt()
        {
            var db = new Database(true, true);
            // The document's path lies in a folder that does not exist, so the command is expected
            // to report that it cannot find the folder.
            var doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Add(db, Path.Combine(Drawing.Home, "no-such-folder", "x.dwg"));
            try
            {
                new MyCommands().MiteroOpenDwgFolder();

                Assert.Contains("Can not find folder for drawing", doc.Editor.Messages.ToString());
            }
            finally
            {
                // The document is closed even on failure, so it does not stay open for the tests
                // that follow.
                Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Close(doc);
            }
        }
    }
}
