/*
 * Registers the plugin's AutoCAD commands and two LISP functions. Nearly every command first
 * checks the license through CheckLicense and returns early when it is invalid, then builds a tool
 * object and calls its entry method. The about, license-dialog and folder commands skip that
 * check. The instance fields capture the active document's editor, database and document when the
 * instance is created. The selection-filter command attaches a temporary AssemblyResolve handler
 * so that the Telerik UI assemblies load from this plugin's own folder. The handler is removed
 * again afterwards.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Mitero.Translations;
using BrimeRix.Acad.Tools.Tools.GeneralSettings;
using BrimeRix.ACADLib;
using BrimeRix.CivilTools.CorridorTools.Tools.PointLegend;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ae = Autodesk.AutoCAD.EditorInput;
using apps = Autodesk.AutoCAD.ApplicationServices;
using db = Autodesk.AutoCAD.DatabaseServices;
using tg = Autodesk.AutoCAD.Geometry;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using excep = Autodesk.AutoCAD.Runtime.Exception;
using dms = Autodesk.AutoCAD.DatabaseServices;

namespace BrimeRix.Acad.Tools
{
    public class MyCommands
    {
        /// <summary>
        /// AutoCAD creates a separate instance of a class with instance command methods for each
        /// document. These fields therefore refer to the document that was active when that
        /// instance was made. _ed and ed both hold the same editor.
        /// </summary>
        private Editor _ed = Application.DocumentManager.MdiActiveDocument.Editor;
        private Database db = Application.DocumentManager.MdiActiveDocument.Database;
        private Document doc = Application.DocumentManager.MdiActiveDocument;
        private Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;

        [DllImport("MiteroGradingAcad.arx", CallingConvention = CallingConvention.StdCall)]
        public static extern ObjectId mitero_autocadgrading(ObjectId id, int mode, double offset, double dz, double startstat,
            double endstat, double midordinatedist);

        //Returns true if user has a valid licence
        private bool CheckLicense()
        {
            // Reports an invalid license on the command line, then returns the same status. Every
            // gated command stops when this returns false.
            if (!MiteroLicense.Status)
                ed.WriteMessage("\nInvalid license".Translate());
            return MiteroLicense.Status;
        }

        #region MITERO Commands

        /// <summary>
        /// CommandFlags.Session runs this command in the application context rather than a single
        /// document's context. It has no license check.
        /// </summary>
        [CommandMethod("MITERO_TestsACAD", CommandFlags.Session)]
        public void CivilTestsCMD()
        {
            new BrimeRix.Acad.Tools.Tests.ACADTests().TreeformtestGUI();
        }

        [CommandMethod("MITERO", "MITERO_Align", CommandFlags.Redraw)]
        public void MITERO_Align()
        {
            if (!CheckLicense()) return;
            // The Align tool gets the transaction both at construction and in Start. Commit runs
            // only after Start returns. If Start throws, disposing the uncommitted transaction
            // rolls back its changes.
            using (var docLock = Application.DocumentManager.CurrentDocument.TransactionManager.StartTransaction())
            {
                Align align = new Align(docLock, Align.Dialog.LivePreview);
                align.Start(docLock);
                docLock.Commit();
            }
        }

        [CommandMethod("Mitero", "MITERO_AcadGeneralSettings", CommandFlags.Modal)]
        public void MyCivilGeneralSettings()
        {
            if (!CheckLicense()) return;
            Application.ShowModalDialog(new FormGeneralSettings());
        }

        [CommandMethod("MITERO", "MITERO_TotalLength", CommandFlags.Redraw)]
        public void MITERO_TotalLength()
        {
            if (!CheckLicense()) return;
            // Constructing TotalLength is the whole command; the object is not kept afterwards.
            new TotalLength();
        }

        [CommandMethod("MITERO", "Mitero_AcadAbout", CommandFlags.Redraw)]
        public void MITERO_Aboutacad()
        {
            apps.Application.ShowModalDialog(new BrimeRix.ACADLib.About.AboutForm());
        }

        [CommandMethod("MITERO", "Mitero_Offset3D", CommandFlags.Redraw)]
        public void MITERO_CreateOffset3D()
        {
            if (!CheckLicense()) return;
            Offset3D offset3D = new Offset3D();
            // The tool's own check must pass before anything is drawn. When it returns false, the
            // command ends quietly.
            if (!offset3D.SameAutoCADRunning()) return;
            offset3D.DrawOffset3D();
        }

        [CommandMethod("MITERO", "Mitero_MultipleOffset", CommandFlags.Redraw)]
        public void MITERO_MultipleOffset()
        {
            if (!CheckLicense()) return;
            var offsett = new MultipleOffset();
            offsett.Start();
        }

        [CommandMethod("MITERO", "Mitero_ConvertTo3DPline", CommandFlags.Redraw)]
        public void Mitero_ConvertTo3DPline()
        {
            if (!CheckLicense()) return;
            ConvertTo3DPoly cp = new ConvertTo3DPoly();
            if (!cp.SameAutoCADRunning()) return;
            cp.ConvertTo3DPline();
        }

        [CommandMethod("MITERO", "MITERO_WriteXYZ", CommandFlags.Redraw)]
        public void KOOWrite()
        {
            if (!CheckLicense()) return;
            Tools.WriteXYZ.ExtractBlockValues eoc = new Tools.WriteXYZ.ExtractBlockValues();

            // The order matters: the stored JSON is read first, then Tool fills blockListParam.
            // The export form opens only when at least one block entry was found.
            eoc.TryReadJson();

            eoc.Tool();

            if (eoc.blockListParam.Count != 0)
            {
                Tools.WriteXYZ.ExportTemplateForm xF = new Tools.WriteXYZ.ExportTemplateForm(eoc);
                Application.ShowModalDialog(xF);
                // ShowModalDialog does not dispose the form, so it is disposed here once the
                // dialog closes.
                xF.Dispose();
            }
        }

        [CommandMethod("MITERO", "MITERO_TextSum", CommandFlags.Redraw)]
        public void PickAndPrintSum()
        {
            if (!CheckLicense()) return;
            SumTool tools = new SumTool();
            tools.SumFromSelText();
        }

        [CommandMethod("MITERO", "MITERO_RenameSheet", CommandFlags.Redraw)]
        public void RenSheetSet()
        {
            if (!CheckLicense()) return;
            Tools.RenameSheetSet.RenameSSCtrl ssC = new Tools.RenameSheetSet.RenameSSCtrl();
            ssC.Start();
        }

        [CommandMethod("MITERO", "MITERO_LabelSlope", CommandFlags.Redraw)]
        public void SlopeWrite()
        {
            if (!CheckLicense()) return;
            WriteSlopeTools swt = new WriteSlopeTools();
            swt.start();
        }

        [CommandMethod("MITERO", "MITERO_PLineWipeout", CommandFlags.Redraw)]
        public void PLineWipeout()
        {
            if (!CheckLicense()) return;
            PlineWipeoutTools wipeout = new PlineWipeoutTools();
            wipeout.run();
        }

        [CommandMethod("MITERO", "MITERO_LabelElevation", CommandFlags.Redraw)]
        public void LabelElev()
        {
            if (!CheckLicense()) return;
            Tools.LabelElevation.LabelElevation eleval =
                new Tools.LabelElevation.LabelElevation();
            eleval.PickElevationPoints();
        }

        [CommandMethod("MITERO", "MITERO_CreateViewport", CommandFlags.Redraw)]
        public void MyLayout()
        {
            if (!CheckLicense()) return;
            // The current DisableDynamicUpdates value is saved and forced to true while the layout
            // dialog loop runs. It is restored after the loop.
            var dynamicUpdate = GeneralSettings.DisableDynamicUpdates;
            GeneralSettings.DisableDynamicUpdates = true;
            Tools.LayoutFromPolyline.LayoutFromPolyline laypol = new Tools.LayoutFromPolyline.LayoutFromPolyline();
            Tools.LayoutFromPolyline.SetLayoutForm setlayfo = new Tools.LayoutFromPolyline.SetLayoutForm();
            // The form gets the controller before it is first shown, so the dialog can use it on
            // every pass of the loop.
            setlayfo._lfpCont = laypol;
            bool start = false;
            //could run Start without show modal but prefer change a little with modal to direct everything back to the form, i.e. PromptResult can be used directly when using control showmodal(), seems easier..
            do
            {
                // The loop reshows the dialog while the user presses OK and Start(false) reports
                // failure. Pressing OK and succeeding ends it. Any other dialog result ends it
                // with start left false. Example: OK with a failed Start shows the dialog again,
                // and a later Cancel exits.
                Application.ShowModalDialog(setlayfo);
                if (setlayfo.DialogResult == DialogResult.OK)
                    start = laypol.Start(false);
            } while (setlayfo.DialogResult == DialogResult.OK && !start);
            GeneralSettings.DisableDynamicUpdates = dynamicUpdate;
        }

        [CommandMethod("MITERO", "MITERO_BlockLegend", CommandFlags.Redraw)]
        public void MyBlockLegend()
        {
            if (!CheckLicense()) return;
            PointLegendCtrl pil = new PointLegendCtrl();
            // The block, hatch and linetype legend commands share PointLegendCtrl.Start and differ
            // only in the LegendType they pass.
            pil.Start(LegendType.Blocks, false);
        }

        [CommandMethod("MITERO", "MITERO_HatchLegend", CommandFlags.Redraw)]
        public void MyHatchLegend()
        {
            if (!CheckLicense()) return;
            PointLegendCtrl pil = new PointLegendCtrl();
            pil.Start(LegendType.Hatches, false);
        }

        [CommandMethod("MITERO", "MITERO_UpdateLegend", CommandFlags.Redraw)]
        public void MyLegendUpdate()
        {
            if (!CheckLicense()) return;
            PointLegendCtrl pointLegend = new PointLegendCtrl();
            // Runs the controller's update path instead of Start, with both flags false.
            pointLegend.UpdateBlockLegend(false, false);
        }

        [CommandMethod("MITERO", "MITERO_DrawOrderByLayer", CommandFlags.Redraw)]
        public void MyDrawOrder()
        {
            if (!CheckLicense()) return;
            DrawOrder draw = new DrawOrder();
            draw.Start();
        }

        [CommandMethod("MITERO", "MITERO_LinetypeLegend", CommandFlags.Redraw)]
        public void MyLineLegend()
        {
            if (!CheckLicense()) return;
            PointLegendCtrl legend = new PointLegendCtrl();
            legend.Start(LegendType.Lines, false);
        }

        [CommandMethod("MITERO", "MITERO_SpreadsheetProperties", CommandFlags.Redraw)]
        public void MyPickFirst()
        {
            if (!CheckLicense()) return;
            // A static flag limits the spreadsheet window to one at a time. This method sets the
            // flag to true before creating the window, and does not reset it.
            if (!Tools.SpreadsheetProperties.PropertySpreadsheetController._isDialogueOpened)
            {
                Tools.SpreadsheetProperties.PropertySpreadsheetController.
                    _isDialogueOpened = true;
                Tools.SpreadsheetProperties.PropertySpreadsheetController
                    controller = new Tools.SpreadsheetProperties.PropertySpreadsheetController();
                controller.Start();
                Tools.SpreadsheetProperties.SpreadsheetPropertiesForm csWindow = new Tools.SpreadsheetProperties.SpreadsheetPropertiesForm();
                // Controller and form are linked both ways before display, so each can reach the
                // other.
                csWindow._PSC = controller;
                controller._csF = csWindow;
                
                // The window is modeless, so the command returns while the window stays open.
                Application.ShowModelessDialog(csWindow);
            }
            else _ed.WriteMessage("\nOnly single instance of dialogue can be opened.".Translate());
        }

        [CommandMethod("MITERO", "MITERO_Interpolate3dPl", CommandFlags.Redraw)]
        public void MyInterpolate3dPl()
        {
            if (!CheckLicense()) return;
            Interpolate3dPl count = new Interpolate3dPl();
            count.RunBusiness();
        }

        [CommandMethod("MITERO", "MITERO_3dFillet", CommandFlags.Redraw)]
        public void MyPoly3dFillet()
        {
            if (!CheckLicense()) return;
            Poly3dFillet pFiller = new Poly3dFillet();
            pFiller.RunBusiness();
        }

        [CommandMethod("MITERO", "MITERO_ElevationEditor", CommandFlags.Redraw)]
        public void ElevationEditor()
        {
            if (!CheckLicense()) return;
            // Here the static flag is only read; it is not set in this method.
            if (!ElevationEditorDialog._isDialogueOpened)
            {
                ElevationEditorEngine ee = new ElevationEditorEngine();
                ee.Start();
            }
            else _ed.WriteMessage("\nOnly single instance of dialogue can be opened.".Translate());
        }

        [CommandMethod("MITERO", "MITERO_ACADLICENSE", CommandFlags.Redraw)]
        public void LicenseDia()
        {
            // Not license-gated, so the license dialog stays reachable when the license is
            // invalid.
            MiteroLicense.ShowLicenseDialog();
        }

        [LispFunction("Mitero_AcadSendEmail")]
        public static void Mitero_SendEmail(ResultBuffer rbArgs)
        {
            // A null argument list does nothing. Only text arguments advance count, so other types
            // are skipped without using a slot. The first text is the recipient, the second is
            // ignored, the third is the subject, and any later texts are ignored. Example:
            // arguments "a", 5, "b", "c" give recipient "a" and subject "c".
            if (rbArgs != null)
            {
                string recipientAddress = "";
                string emailSubject = "";
                int count = 0;
                foreach (TypedValue arg in rbArgs)
                {
                    if (arg.TypeCode == (int)LispDataType.Text)
                    {
                        switch (count)
                        {
                            case 0: recipientAddress = arg.Value.ToString(); break;
                            case 1: break;
                            case 2: emailSubject = arg.Value.ToString(); break;
                        }
                        count++;
                    }
                }

                // Both values are inserted into the mailto URI exactly as received. ProcessStartEx
                // then hands the URI to the system.
                string link = $"mailto:{recipientAddress}?subject={emailSubject}";

                MiteroNetUtils.ProcessStartEx($"{link}");
            }
        }

        [LispFunction("Mitero_AcadMessageDialog")]
        public static void Mitero_MessageDialog(ResultBuffer rbArgs)
        {
            // Collects text arguments in order: the first is the message and the second the title.
            // Further texts and non-text values are ignored. A missing title leaves it empty.
            // MessageBox.Show blocks until the user closes the box.
            if (rbArgs != null)
            {
                string message = "";
                string title = "";
                int count = 0;
                foreach (TypedValue arg in rbArgs)
                {
                    if (arg.TypeCode == (int)LispDataType.Text)
                    {
                        switch (count)
                        {
                            case 0: message = arg.Value.ToString(); break;
                            case 1: title = arg.Value.ToString(); break;
                        }
                        count++;
                    }
                }
                MessageBox.Show(message, title);
            }
        }


        [CommandMethod("Mitero", "MITERO_OPEN_DWG_FOLDER", CommandFlags.Redraw | CommandFlags.NoHistory)]
        public void MiteroOpenDwgFolder()
        {
            // These locals shadow the instance fields and read the document that is active when
            // the command runs.
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            Editor ed = doc.Editor;
            // For an unsaved drawing, doc.Name has no folder. GetDirectoryName then gives an empty
            // string, Directory.Exists returns false, and the message below is shown instead.
            if (Directory.Exists(Path.GetDirectoryName(doc.Name)))
            {
                // The /select switch makes Explorer open the folder with the drawing file
                // highlighted.
                string argument = "/select, " + doc.Name;
                Process.Start("explorer.exe", argument);
                return;
            }
            Mitero.AutoCAD.Library.MiteroPrompts.WriteMessage(String.Format("\nCan not find folder for drawing: {0}. Try to save the drawing.".Translate(), doc.Name));
        }

        [CommandMethod("Mitero", "MITERO_COPY_DWG_FOLDER", CommandFlags.Redraw | CommandFlags.NoHistory)]
        public void MiteroCopyDwgFolder()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            Editor ed = doc.Editor;
            string dwgDir = Path.GetDirectoryName(doc.Name);
            if (Directory.Exists(dwgDir))
            {
                try
                {
                    // Uses the WPF clipboard. Any exception is swallowed, so a failure shows no
                    // message, yet the method still returns without the fallback text.
                    System.Windows.Clipboard.SetText(dwgDir);
                    Mitero.AutoCAD.Library.MiteroPrompts.WriteMessage(String.Format("Folder: {0} copied to clipboard.".Translate(), dwgDir));
                }
                catch { }
                return;
            }
            Mitero.AutoCAD.Library.MiteroPrompts.WriteMessage(String.Format("\nCan not find folder for drawing: {0}. Try to save the drawing.".Translate(), doc.Name));
        }

        [CommandMethod("Mitero", "MITERO_COPY_DWG_PATH", CommandFlags.Redraw | CommandFlags.NoHistory)]
        public void MiteroCopyDwgPath()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            Editor ed = doc.Editor;
            string dwgPath = doc.Name;
            // Checks that the file exists, not just its folder, so an unsaved drawing falls
            // through to the message.
            if (File.Exists(dwgPath))
            {
                try
                {
                    System.Windows.Clipboard.SetText(dwgPath);
                    Mitero.AutoCAD.Library.MiteroPrompts.WriteMessage(String.Format("Path: {0} copied to clipboard.".Translate(), dwgPath));
                }
                catch { }
                return;
            }
            Mitero.AutoCAD.Library.MiteroPrompts.WriteMessage(String.Format("\nCan not find drawing: {0}. Try to save the drawing.".Translate(), doc.Name));
        }

        [CommandMethod("Mitero", "MITERO_OPEN_MYDOCUMENTS", CommandFlags.Redraw | CommandFlags.NoHistory)]
        public void MiteroOpenMyDocuments()
        {
            // Neither this command nor the desktop one checks the license.
            MiteroNetUtils.ProcessStartEx(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments));
        }

        [CommandMethod("Mitero", "MITERO_OPEN_DESKTOP", CommandFlags.Redraw | CommandFlags.NoHistory)]
        public void MiteroOpenDesktop()
        {
            MiteroNetUtils.ProcessStartEx(Environment.GetFolderPath(Environment.SpecialFolder.Desktop));
        }

        [CommandMethod("Mitero", "MITERO_SELECTION_FILTER", CommandFlags.Redraw | CommandFlags.NoHistory)]
        public void MiteroSelectionFilter()
        {
            if (!CheckLicense()) return;
            Database db = Application.DocumentManager.MdiActiveDocument.Database;

            try
            {
                // The handler is attached before the form is created so that the Telerik
                // assemblies the form needs resolve during its construction. The finally block
                // detaches it on success and failure alike.
                AppDomain.CurrentDomain.AssemblyResolve += AssemblyResolveHandler;

                using (var t = db.TransactionManager.StartTransaction())
                {
                    // The form works inside this transaction. The commit happens only after the
                    // dialog closes, and an exception leaves it uncommitted, which rolls it back
                    // on dispose.
                    Application.ShowModalDialog(new Mitero.AcadXT.SelectionFilter.Forms.SelectionFilterForm(t));
                    t.Commit();
                }
            }
            catch (System.Exception ex)
            {
                // Any exception, including one from loading the form's assemblies, is shown in a
                // message box instead of propagating.
                MessageBox.Show($"{ex.Message}");
            }
            finally
            {
                AppDomain.CurrentDomain.AssemblyResolve -= AssemblyResolveHandler;
            }
        }

        [CommandMethod("Mitero", "MITERO_SELECTLAYER", CommandFlags.Redraw | CommandFlags.NoHistory)]
        public void MiteroSelectionLayer()
        {
            if (!CheckLicense()) return;
            var sa = new Mitero.AcadXT.SelectionFilter.SelectAllOnLayer.SelectOnLayer();
            sa.Select();
        }

        [CommandMethod("Mitero", "MITERO_XDATA", CommandFlags.Redraw | CommandFlags.NoHistory)]
        public void MiteroShowXdata()
        {
            if (!CheckLicense()) return;
            var doc = Application.DocumentManager.MdiActiveDocument;
            var db = doc.Database;
            var ed = doc.Editor;
            using (var t = db.TransactionManager.StartTransaction())
            {
                // The transaction is started before the document lock, and the lock is released
                // before the commit.
                using (doc.LockDocument())
                {
                    var selRes = Mitero.AutoCAD.Library.MiteroSelection.SelectEntities("Select an entity:".Translate());
                    if (selRes.Status == PromptStatus.OK)
                    {
                        var ss = selRes.Value;
                        if (ss != null)
                            foreach (SelectedObject selObj in ss)
                            {
                                // Each selected object is opened read-only. Anything that is not
                                // an Entity is skipped by the as-cast.
                                var ent = t.GetObject(selObj.ObjectId, OpenMode.ForRead) as Entity;
                                if (ent != null) Mitero.AutoCAD.Library.MiteroData.DisplayInPrompt(ent);
                            }
                    }
                }
                // The commit runs even when the selection was cancelled; nothing was modified
                // either way.
                t.Commit();
            }
        }

        private System.Reflection.Assembly AssemblyResolveHandler(object sender, ResolveEventArgs args)
        {
            // The trailing comma means only the base assembly's full name matches here, not names
            // like "Telerik.WinControls.UI, ...". Example: "Telerik.WinControls.UI, Version=..."
            // fails this test and the themes test, then matches the UI branch.
            if (args.Name.StartsWith("Telerik.WinControls,"))
            {
                return LoadFromExecutingDirectory("Telerik.WinControls.dll");
            }
            else if (args.Name.Contains("Telerik.WinControls.Themes.Windows11"))
            {
                return LoadFromExecutingDirectory("Telerik.WinControls.Themes.Windows11.dll");
            }
            else if (args.Name.Contains("Telerik.WinControls.UI"))
            {
                return LoadFromExecutingDirectory("Telerik.WinControls.UI.dll");
            }
            // Returning null leaves resolution to the runtime's other lookup steps.
            return null; // all the other resources can be searched by other means
        }

        private System.Reflection.Assembly ResourceResolveHandler(object sender, ResolveEventArgs args)
        {
            return null;
        }

        private System.Reflection.Assembly LoadFromExecutingDirectory(string fileName)
        {
            // The folder comes from this plugin assembly's own location, not the host
            // application's folder. When the file is absent, null is returned so resolution can
            // continue elsewhere.
            var dllPath = Path.Combine(
                Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location),
                fileName);
            if (File.Exists(dllPath))
            {
                return System.Reflection.Assembly.LoadFrom(dllPath);
            }
            return null;
        }

        #endregion
    }
}
