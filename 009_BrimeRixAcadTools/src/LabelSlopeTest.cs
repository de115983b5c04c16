/*
 * Runs the slope labelling tool on one entity from the test drawing and compares the result with a
 * reference drawing. Parameters are looked up by test name in labelSlopeTestSettingsList and saved
 * under BrimeRixLabelSlopeSettings before anything is processed. The entity's handle is turned
 * into an ObjectId and checked inside a transaction. The extracted curve ids are stored in the
 * static WriteSlopeTools.SelectedCurves, which ProcessSelection then works on.
 */
using System.Collections.Generic;

using Autodesk.AutoCAD.DatabaseServices;
using MiteroTestEngine;

namespace BrimeRix.Acad.Tools
{
    //Tests for the Label slope modul

    internal class LabelSlopeTest : TestTemplateClass
    {
        public LabelSlopeTest(string testName, string DWGfileName)
            : base(testName, DWGfileName) { }

        //run this test
        public override void RunTest(out bool TestPassed, out string TestException)
        {
            // Both outputs start as a failure; there is no else branch, so a mismatch leaves
            // TestException empty.
            TestException = string.Empty;
            TestPassed = false;

            WriteSlopeTools _tools = new WriteSlopeTools();

            // The test name must match an entry in the list; otherwise currenttest is null and the
            // next lines throw.
            var currenttest = Tests.TestModel.labelSlopeTestSettingsList.Find(
                x => x.name == this._TestName);

            //load params
            MySettingsSlopeWrite mySettings =
                new MySettingsSlopeWrite("BrimeRixLabelSlopeSettings");
            // The parameters are saved before ProcessSelection runs, so the tool works with this
            // test's values.
            mySettings.Settings = currenttest.labelSlopeParams;
            mySettings.SaveSettings();

            var selObj = Utilities.HandleToObjectId(currenttest.handleToProces, null);

            List<ObjectId> handleCol = new List<ObjectId>();

            //get selection
            using (Transaction _Tr = this._doc.Database.TransactionManager.StartTransaction())
            {
                // The transaction is only read from and is disposed without Commit; if the check
                // fails, SelectedCurves keeps whatever value it already had.
                if (_tools.CheckSelectedEntityAndExtractData(selObj, _Tr, ref handleCol))
                {
                    WriteSlopeTools.SelectedCurves = handleCol;
                }
            }
            // Runs after the transaction is closed and uses the static SelectedCurves set above.
            _tools.ProcessSelection();

            if (MiteroCompare.CompareToReferenceDWG(currenttest.fileToCompare, currenttest.handleToCompare, 6))
            {
                TestException += "Text match.";
                TestPassed = true;
            }
        }
    }

}
