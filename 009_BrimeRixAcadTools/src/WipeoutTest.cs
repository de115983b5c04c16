/*
 * Runs the polyline wipeout tool on one entity from the test drawing and compares the result with
 * a reference drawing. The offset comes from the test entry found by name. The entity is converted
 * to a 3D polyline between start and end, then to a polyline that is added to ClippedLineCol.
 * MakeBoxAroundLine and WipeoutTest then write into model space. All of this runs inside a locked
 * document and a committed transaction, and the comparison is made only after both are closed.
 */
using Autodesk.AutoCAD.DatabaseServices;
using MiteroTestEngine;

namespace BrimeRix.Acad.Tools
{
    //Tests for the Polyline wipeout modul

    internal class WipeoutTest : TestTemplateClass
    {
        public WipeoutTest(string testName, string DWGfileName)
            : base(testName, DWGfileName) { }

        //run this test
        public override void RunTest(out bool TestPassed, out string TestException)
        {
            // TestException only collects progress notes; the pass flag alone reports the result.
            TestException = string.Empty;
            //settings
            PlineWipeoutTools _pTools = new PlineWipeoutTools();

            // The test name must match an entry in PolyWipeoutTestSettingsList; otherwise test_ is
            // null and the next property reads throw.
            var test_ = BrimeRix.Acad.Tools.Tests.TestModel.PolyWipeoutTestSettingsList.Find(
                x => x.name == this._TestName);

            _pTools._mySettings = new MySettingsWipeout("BrimeRixPolylineWipeoutSettings");

            _pTools.offset = test_.polyWipeoutParams.Offset;

            // The document is locked because model space is opened for write.
            using (var docLocker = _doc.LockDocument())
            {
                using (Transaction _Tr = _doc.Database.TransactionManager.StartTransaction())
                {

                    BlockTable _bt = _Tr.GetObject(_db.BlockTableId,
                                OpenMode.ForRead) as BlockTable;

                    // Model space is opened for write because WipeoutTest adds its output there.
                    BlockTableRecord modelSpace = _Tr.GetObject(_bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                    var objId = Utilities.HandleToObjectId(test_.handleToProces, null);

                    DBObject obj = _Tr.GetObject(objId, OpenMode.ForRead);

                    TestException += ("\nConverting to 3D polyline.");

                    var res1 = _pTools.ObjectToPolyline3dObjId(
                                              obj,
                                              test_.start,
                                              test_.end);

                    //convert and add object

                    var _pl = _pTools.GetPolylineFromObjectId(_Tr, res1);

                    // The converted polyline is added to ClippedLineCol before MakeBoxAroundLine,
                    // which comes after it.
                    var newPl = _pTools.Convert3DPLtoPL(_pl, _Tr);
                    _pTools.ClippedLineCol.Add(newPl);

                    //make the box around the line
                    _pTools.MakeBoxAroundLine();

                    _pTools.WipeoutTest(_Tr, modelSpace);

                    // Without Commit the entities added by WipeoutTest would be discarded when the
                    // transaction is disposed.
                    _Tr.Commit();
                }
            }

            // Uses the file and handle from the test entry, with 3 passed through to the
            // comparison.
            if (MiteroCompare.CompareToReferenceDWG(test_.fileToCompare, test_.handleToCompare, 3))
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
