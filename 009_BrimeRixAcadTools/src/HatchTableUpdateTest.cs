/*
 * Runs the legend update routine through PointLegendCtrl, then compares the entity with handle f77
 * in the open drawing with the same handle in the comparison drawing.
 */
using System.Collections.Generic;

using BrimeRix.CivilTools.CorridorTools.Tools.PointLegend;
using MiteroTestEngine;

namespace BrimeRix.Acad.Tools
{
    //Tests for the hatch table legend update process

    internal class HatchTableUpdateTest : TestTemplateClass
    {
        public HatchTableUpdateTest(string testName, string DWGfileName)
            : base(testName, DWGfileName) { }

        //run this test
        public override void RunTest(out bool TestPassed, out string TestException)
        {
            // Both outputs start as a failure, so only the match branch can pass the test.
            TestException = string.Empty;
            TestPassed = false;
            
            PointLegendCtrl _c = new PointLegendCtrl();
            // The update runs before the handles are built, so the comparison sees the updated
            // drawing.
            _c.UpdateBlockLegend(false, true);

            // The reference drawing comes from the inherited _CompFileName.
            string sRefFileName = _CompFileName;

            // The reference and tested lists both hold f77, so the same entity is checked in each
            // drawing.
            List<string> sRefHandleCol = new List<string>();
            sRefHandleCol.Add("f77");

            List<string> sFileToTestHandleCol = new List<string>();
            sFileToTestHandleCol.Add("f77");

            if (MiteroCompare.CompareMultipleEntities(sRefFileName, sRefHandleCol, sFileToTestHandleCol, 6))
            {
                TestException += "Block table match.";
                TestPassed = true;
            }
            else
            {
                TestException += "Block legend table doesn't match.";
            }
        }
    }
}
