/*
 * Runs the legend update routine, then compares the entity with handle 1061 in the open drawing
 * with the same handle in the comparison drawing, setting the pass flag and result message.
 */
using BrimeRix.CivilTools.CorridorTools.Tools.PointLegend;
using System.Collections.Generic;
using MiteroTestEngine;

namespace BrimeRix.Acad.Tools
{
    //Tests for the line table legend update process

    internal class LineTableUpdateTest : TestTemplateClass
    {
        public LineTableUpdateTest(string testName, string DWGfileName)
            : base(testName, DWGfileName) { }

        //run this test
        public override void RunTest(out bool TestPassed, out string TestException)
        {
            // Both outputs start as a failure, so only the match branch can pass the test.
            TestException = string.Empty;
            TestPassed = false;

            PointLegendCtrl _c = new PointLegendCtrl();
            // The update runs first, so the comparison below sees the updated drawing.
            _c.UpdateBlockLegend(false, true);

            // The reference drawing comes from the inherited _CompFileName.
            string sRefFileName = _CompFileName;

            // The reference and tested lists both hold 1061, so the same entity is checked in each
            // drawing.
            List<string> sRefHandleCol = new List<string>();
            sRefHandleCol.Add("1061");

            List<string> sFileToTestHandleCol = new List<string>();
            sFileToTestHandleCol.Add("1061");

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
