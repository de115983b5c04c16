/*
 * Regression tests for AutoCAD tools, each a TestTemplateClass subclass whose RunTest drives one
 * tool against the open drawing and then sets TestPassed from a MiteroCompare check against
 * reference output. That output is an Excel file, an ASCII file, entities by handle in a reference
 * DWG, or a layout's viewports. The inherited _doc, _db, _ed, _TestName and _CompFileName fields
 * supply the active document, its database, its editor and the test identity. Some tests look up
 * their parameters in TestModel settings lists by _TestName, some take them through the
 * constructor, and others hard-code handles and command strings for a specific test drawing.
 */
using System;
using System.Collections.Generic;
using System.Text;

using System.Windows.Forms;

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;


using Autodesk.AutoCAD.GraphicsInterface;

using BrimeRix.Acad.Tools.Tools.SpreadsheetProperties;
using System.IO;
using Mitero.Library;
using BrimeRix.Acad.Tools.Tools;
using MiteroTestEngine;
using BrimeRix.Acad.Tools.Tools.LabelElevation;
using BrimeRix.Acad.Tools.Tools.LayoutFromPolyline;

namespace BrimeRix.Acad.Tools.Tests
{
    /// <summary>
    /// Exports the properties spreadsheet for every selected object to an .xlsx file and compares
    /// it with a stored result.
    /// </summary>
    class SpreadsheetPropertiesCreateExcelFileTest : TestTemplateClass
    {
        public SpreadsheetPropertiesCreateExcelFileTest(string testName, string DWGfileName)
            : base(testName, DWGfileName)
        { }

        public override void RunTest(out bool TestPassed, out string TestException)
        {
            TestException = string.Empty;
            TestPassed = false;
            // The order matters: the controller selects everything before the form receives it,
            // and the form is shown before SaveTest writes the file and closed afterwards.
            var spsc = new PropertySpreadsheetController();
            var spf = new SpreadsheetPropertiesForm();
            spsc.SelectAll();
            spf._PSC = spsc;
            spf.Show();
            spf.SaveTest(MiteroTestEngine.Utilities.pathReport + @"circle_spreadsheet.xlsx");
            spf.Close();
            // The written workbook is compared with circle_spreadsheet_done.xlsx in the same
            // report folder, and the third argument, 10, is passed to the comparer unchanged.
            if (MiteroTestEngine.MiteroCompare.XlsCompareTestWithEpplus(MiteroTestEngine.Utilities.pathReport + @"circle_spreadsheet.xlsx",
                MiteroTestEngine.Utilities.pathReport + @"circle_spreadsheet_done.xlsx", 10))
            {
                TestPassed = true;
            }
            else
            {
                TestPassed = false;
            }
        }
    }

    /// <summary>
    /// Reorders draw order from two layer lists and compares the result with DrawOrder1_done.dwg;
    /// TestPassed stays false unless that comparison succeeds.
    /// </summary>
    class DrawOrderTest : TestTemplateClass
    {
        public DrawOrderTest(string testName, string DWGfileName)
            : base(testName, DWGfileName)
        { } 

        public override void RunTest(out bool TestPassed, out string TestException)
        {
            TestException = string.Empty;
            TestPassed = false;
            DrawOrder drawOrder = new DrawOrder();
            // List order is the order handed to reorder, so "top" comes first in ABOVE and "white"
            // first in BELOW.
            List<string> ListAbove = new List<string>();
            ListAbove.Add("top");
            ListAbove.Add("green");
            ListAbove.Add("red");
            ListAbove.Add("blue");
            List<BrimeRix.Acad.Tools.Tools.DrawOrderByLayer.LayerModel> ABOVE = new List<BrimeRix.Acad.Tools.Tools.DrawOrderByLayer.LayerModel>();
            foreach (string s in ListAbove)
            {
                // Each LayerModel gets a default ObjectId, so in these models a layer is
                // represented by its name string.
                ABOVE.Add(new BrimeRix.Acad.Tools.Tools.DrawOrderByLayer.LayerModel(new ObjectId(), s));
            }
            List<string> ListBelow = new List<string>();
            ListBelow.Add("white");
            ListBelow.Add("yellow");
            ListBelow.Add("brown");
            List<BrimeRix.Acad.Tools.Tools.DrawOrderByLayer.LayerModel> BELOW = new List<BrimeRix.Acad.Tools.Tools.DrawOrderByLayer.LayerModel>();
            foreach (string s in ListBelow)
            {
                BELOW.Add(new BrimeRix.Acad.Tools.Tools.DrawOrderByLayer.LayerModel(new ObjectId(), s));
            }
            drawOrder.reorder(ABOVE, BELOW);
            if (MiteroTestEngine.MiteroCompare.CompareDrawOrderToReferenceDWG("DrawOrder1_done.dwg"))
                TestPassed = true;
        }
    }

    /// <summary>
    /// Extracts block data from model space, writes it out as text through the export template
    /// form, and compares that file byte by byte as ASCII with a reference file.
    /// </summary>
    class WriteXYZTest : TestTemplateClass
    {
        
        public WriteXYZTest(string s1, string s2) : base( s1, s2 ) { }

        public override void RunTest(out bool TestPassed, out string TestException)
            {
            // The WriteXYZTestSettingsList must contain an entry whose name equals _TestName,
            // because Find returns null otherwise and item.fileToWrite would then throw.
            TestModel.WriteXYZTestSettings item = TestModel.WriteXYZTestSettingsList.Find(x => x.name == _TestName);

            BrimeRix.Acad.Tools.Tools.WriteXYZ.ExtractBlockValues ebv = new BrimeRix.Acad.Tools.Tools.WriteXYZ.ExtractBlockValues();

            // DXF code 0 with "INSERT" keeps only block references, and the layout-name code
            // restricts the selection to the Model layout.
            SelectionFilter filter = 
                new SelectionFilter
                (
                    new TypedValue[] {
                                new TypedValue(0, "INSERT"),
                                new TypedValue((int)DxfCode.LayoutName,"Model")
                                 }
                );
            PromptSelectionResult psr = _ed.SelectAll(filter);

            // Precision is assigned after TryReadJson, so any precision loaded there is replaced
            // by 3 for this run, which keeps the output stable for the comparison.
            ebv.TryReadJson();
            ebv.propNames.Precision = 3;
            ebv.DataExtraction(psr);

            BrimeRix.Acad.Tools.Tools.WriteXYZ.ExportTemplateForm eXpTemplateForm = new BrimeRix.Acad.Tools.Tools.WriteXYZ.ExportTemplateForm(ebv);

            // The text comes from the form's spreadsheet data built from ebv, is saved under
            // pathDWG with the configured file name, and is then compared with fileToCompare in
            // the same folder.
            StringBuilder stringBuilder = eXpTemplateForm.CollectDataFromSpreadsheet();
            System.IO.File.WriteAllText(MiteroTestEngine.Utilities.pathDWG + item.fileToWrite, stringBuilder.ToString());
            stringBuilder.Clear();

            if (MiteroTestEngine.MiteroCompare.FileCompareASCIITest
                (MiteroTestEngine.Utilities.pathDWG + item.fileToWrite, MiteroTestEngine.Utilities.pathDWG + item.fileToCompare))
            {
                // TestException carries a readable outcome message in both branches, not only on
                // failure.
                TestException = "Files match by ASCII";
                TestPassed = true;
            }
            else
            {
                TestException = "Files are different by ASCII";
                TestPassed = false;
            }

        }
    }

    /// <summary>
    /// Sums numeric content from text, mtext and block references in model space, prints the total
    /// at the origin, and compares the printed entity, handle "72f0", with the reference drawing.
    /// </summary>
    class TextSumTest : TestTemplateClass
    {
        
        public TextSumTest(string testName, string DWGfileName)
            : base( testName, DWGfileName ) { }

        public override void RunTest(out bool TestPassed, out string TestException)
        {
            TestException = String.Empty;
            var _srsm = new SumTool();

            // The comma-separated type list in DXF code 0 selects any of the three entity types in
            // a single filter.
            SelectionFilter filter =
                new SelectionFilter
                (
                    new TypedValue[] {
                                new TypedValue(0, "TEXT,MTEXT,INSERT"),
                                new TypedValue((int)DxfCode.LayoutName,"Model")
                                 }
                );

            PromptSelectionResult _acSSPrompt = _ed.SelectAll(filter);

            using (var trans = _doc.Database.TransactionManager.StartTransaction())
            {
                // The sum is computed inside the same transaction that PrintSumToPoint later uses
                // to place the result.
                double _sum = _srsm.ProcesSelection(_acSSPrompt, trans);

                Point3d pickPoint = new Point3d(0, 0, 0);

                _doc.LockDocument();
                _srsm.toolset.PrintSumToPoint(_db, _sum, pickPoint, trans);
            }

            //Execute the test
            if (MiteroTestEngine.MiteroCompare.CompareToReferenceDWG
                (_CompFileName, "72f0", 6))
            {
                TestException = "Texts match";
                TestPassed = true;
            }
            else
            {
                // On failure TestException stays empty; only a match sets a message.
                TestPassed = false;
            }

        }
    }

    /// <summary>
    /// Builds an offset 3D polyline from one source entity using per-test parameters and compares
    /// the new entity with the reference drawing by handle.
    /// </summary>
    class Offset3DTest : TestTemplateClass
    {
        public Offset3DTest(string testName, string DWGfileName)
            : base( testName, DWGfileName) { }

        public override void RunTest(out bool TestPassed, out string TestException)
        {
            TestException = string.Empty;
            var _srsm = new Offset3D();

            // The lookup by _TestName supplies the offset parameters, the source handle, the
            // reference file and the handle to compare, so a matching entry must exist.
            TestModel.Offset3DTestSettings item =
                TestModel.Offset3DTestSettingsList.Find(x => x.name == _TestName);


            Offset3D offset3D = new Offset3D();
            offset3D._settings.Settings = item.offset3dParams;

            using (Transaction trans = _doc.Database.TransactionManager.StartTransaction())//transaction for drawing new objects in model space
            {
                ObjectId idInputPline = MiteroTestEngine.Utilities.HandleToObjectId(
                        item.handleToProces,
                         null);

                // The source handle is turned into an ObjectId in the current database, and the
                // polyline is drawn with the origin as the point argument.
                offset3D.Draw3DPolylineExt(idInputPline,
                    new Point3d(0, 0, 0)
                    );

                _doc.LockDocument();
                trans.Commit();
            }

            //Execute the test
            if (MiteroTestEngine.MiteroCompare.CompareToReferenceDWG
                (item.fileToCompare, item.handleToCompare, 6))
            {
                TestPassed = true;
            }
            else
            {
                TestPassed = false;
            }
        }
    }

    /// <summary>
    /// Creates a layout from a polyline using default settings and compares the viewports of
    /// "Layout1" with those in the reference drawing.
    /// </summary>
    class CreateViewportTest : TestTemplateClass
    {
        
        public CreateViewportTest(string testName, string DWGfileName)
            : base( testName, DWGfileName) { }

        public override void RunTest(out bool TestPassed, out string TestException)
        {
            TestException = string.Empty;

            using (Transaction trans = _doc.Database.TransactionManager.StartTransaction())//transaction for drawing new objects in model space
            {
                _doc.LockDocument();

                LayoutFromPolyline lfp = new LayoutFromPolyline();
                // Settings are reset before Start so values stored from earlier runs cannot change
                // the viewports being compared.
                lfp._laySettings.ResetDefaultSettings();
                lfp.Start(true);

                trans.Commit();
            }

            //Execute the test
            if (MiteroTestEngine.MiteroCompare.CompareViewportToReferenceDWG
                (_CompFileName, "Layout1", 6))
            {
                TestPassed = true;
            }
            else
            {
                TestPassed = false;
            }
        }
    }

    /// <summary>
    /// Moves an entity by a fixed displacement from the command line and checks that the viewport
    /// on "Layout3" matches the reference.
    /// </summary>
    class MoveViewportTest : TestTemplateClass
    {
        public MoveViewportTest(string testName, string DWGfileName)
            : base( testName, DWGfileName){}

        public override void RunTest(out bool TestPassed, out string TestException)
        {
            TestException = String.Empty;

            // The COM document object is reached through the managed document, and SendCommand is
            // called late-bound via reflection on the dynamic object.
            dynamic acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.GetAcadDocument(); // do not create instance of object acad application

            if (acadDoc != null)
            {
                object[] inParams = new object[1];
                // The leading "_." selects the built-in English MOVE command, handent picks the
                // entity with handle 337F, the blank entries end the selection, and "D 500,0,0"
                // moves it by 500 along X.
                inParams[0] = "_.MOVE (handent \"337F\")  D 500,0,0 ";
                acadDoc.GetType().InvokeMember("SendCommand", System.Reflection.BindingFlags.InvokeMethod, null, acadDoc, inParams);
            }

            //Execute the test
            if (MiteroTestEngine.MiteroCompare.CompareViewportToReferenceDWG
                (_CompFileName, "Layout3", 6))
            {
                TestPassed = true;
            }
            else
            {
                TestPassed = false;
            }
        }
    }

    /// <summary>
    /// Converts one entity into a 3D polyline with a given mid-ordinate distance, taking all its
    /// parameters through the constructor rather than from TestModel.
    /// </summary>
    class ConvertTo3DpolylineTest : TestTemplateClass
    {
        public double midOrdinateDistance;
        public string handleToProcess;
        public string fileToCompare;
        public string handleToCompare;

        public ConvertTo3DpolylineTest(string testName, string DWGfileName, 
            double MidOrdinateDistance, string HandleToProcess, 
            string FileToCompare, string HandleToCompare)
            : base( testName, DWGfileName ) 
        { 
            midOrdinateDistance = MidOrdinateDistance;
            handleToProcess = HandleToProcess;
            fileToCompare = FileToCompare;
            handleToCompare = HandleToCompare;
        }

        public override void RunTest(out bool TestPassed, out string TestException)
        {
            TestException = string.Empty;

            ConvertTo3DPoly ct3dp = new ConvertTo3DPoly();
            // The distance must be set before Draw3DPolyline, which reads it from the tool's
            // settings while converting.
            ct3dp._settings.Settings.MidOrdinateDist = midOrdinateDistance;

            ObjectId[] idInputPlines = new ObjectId[] { 
                MiteroTestEngine.Utilities.HandleToObjectId(handleToProcess, null) };

            ct3dp.Draw3DPolyline(idInputPlines);

            if (MiteroTestEngine.MiteroCompare.CompareToReferenceDWG
                (fileToCompare, handleToCompare, 6))
            {
                TestPassed = true;
            }
            else
            {
                TestPassed = false;
            }
        }
    }

    /// <summary>
    /// Moves a labelled block 2 units in Y from the command line and passes only if its ELEVATION
    /// attribute then reads exactly "543.46".
    /// </summary>
    class LabelElevationTest : TestTemplateClass
    {
        public LabelElevationTest(string testName, string DWGfileName)
            : base(testName, DWGfileName)
        { }

        public override void RunTest(out bool TestPassed, out string TestException)
        {
            TestException = string.Empty;
            LabelElevation le = new LabelElevation();
            TestPassed = false;

            // "2cb" and the "2CB" used in the MOVE command are the same hexadecimal handle, so the
            // block that gets moved is the one inspected below.
            ObjectId idInputBlockReference = MiteroTestEngine.Utilities.HandleToObjectId(
                        "2cb",
                         null);

            dynamic acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.GetAcadDocument(); // do not create instance of object acad application

            if (acadDoc != null)
            {
                object[] inParams = new object[1];
                inParams[0] = "_.MOVE (handent \"2CB\")  D 0,2,0 ";
                acadDoc.GetType().InvokeMember("SendCommand", System.Reflection.BindingFlags.InvokeMethod, null, acadDoc, inParams);
            }

            using (Transaction trans = _db.TransactionManager.StartTransaction())
            {
                BlockReference bref = trans.GetObject(idInputBlockReference, OpenMode.ForRead) as BlockReference;
                if (bref != null)
                {
                    foreach (ObjectId id in bref.AttributeCollection)
                    {
                        AttributeReference attRef = trans.GetObject(id, OpenMode.ForRead) as AttributeReference;
                        if (attRef != null)
                        {
                            // Both the tag and the value are matched as exact strings, so a
                            // different number format such as "543.460" fails the test.
                            if (attRef.Tag == "ELEVATION")
                            {
                                if ((attRef).TextString == "543.46")
                                {
                                    TestPassed = true;
                                }
                            }
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Locks the document, opens the entity for write in its own transaction, shifts it by
        /// vector3D through a displacement matrix, commits, and returns the entity.
        /// </summary>
        private Entity MoveObjectByVector(ObjectId objectId, Vector3d vector3D)
        {
            Entity entity;
            using (var documentLock = _doc.LockDocument())
            {
                using (Transaction tr = _db.TransactionManager.StartTransaction())
                {
                    BlockTable blockTable = tr.GetObject(_db.BlockTableId, OpenMode.ForRead) as BlockTable;
                    BlockTableRecord modelSpace = tr.GetObject(blockTable[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                    entity = tr.GetObject(objectId, OpenMode.ForWrite) as Entity;
                    entity.TransformBy(Matrix3d.Displacement(vector3D));

                    tr.Commit();
                }
            }
            return entity;
        }
    }

    /// <summary>
    /// Offsets seven source entities using a distance expression and checks that the created
    /// entities match 21 expected handles in MultipleOffsetTest_done.dwg.
    /// </summary>
    class MultipleOffsetTest : TestTemplateClass
    {
        public MultipleOffsetTest(string testName, string DWGfileName)
            : base(testName, DWGfileName)
        { }

        public override void RunTest(out bool TestPassed, out string TestException)
        {
            TestException = string.Empty;



            TestPassed = false;
            MultipleOffset smo = new MultipleOffset();
            // These 21 handles are the expected identities of the created entities in the
            // reference drawing, and they are compared with the handles the tool reports.
            List<string> handles = new List<string> { "61B", "622", "629", "630", "631", "632", "636", "637", "638", "639", "63A", "63B", "63C", "63D", "63E", "63F", "640", "641", "642", "643", "644" };
            List<string> handlesToProcess = new List<string> { "51a", "263", "237", "239", "238", "266", "542" };
            List<ObjectId> ids = new List<ObjectId>();
            foreach (string item in handlesToProcess) { ids.Add(MiteroTestEngine.Utilities.HandleToObjectId(item, null)); }
            ObjectId[] entities = ids.ToArray();
            // side selects the offset direction for this run, and the distance text "2*2, 3" is
            // passed to Offset as typed, together with three boolean options.
            smo.side = 1;
            smo.Offset("2*2, 3", entities, false, false, true);

            List<string> stringHandles = new List<string>();



            // testHandlesList holds the handles of entities the offset created, and they are
            // converted to strings for the comparison.
            foreach (Handle handle in smo.testHandlesList)
            {
                stringHandles.Add(handle.ToString());
            }

            if (MiteroTestEngine.MiteroCompare.CompareMultipleEntities(
                "MultipleOffsetTest_done.dwg"
                , stringHandles,
                handles, 6
                    ))
            {
                TestPassed = true;
            }
            else
            {
                TestPassed = false;
            }
        }
    }
}
