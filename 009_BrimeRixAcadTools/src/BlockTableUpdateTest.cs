/*
 * Runs the legend update routine on the open drawing, then compares one entity with the same
 * entity in a comparison drawing, setting the pass flag and a result message.
 */
using System.Collections.Generic;

using BrimeRix.CivilTools.CorridorTools.Tools.PointLegend;
using MiteroTestEngine;

namespace BrimeRix.Acad.Tools
{
    //Tests for the block table legend update process

    internal class BlockTableUpdateTest : TestTemplateClass
    {
        public BlockTableUpdateTest(string testName, string DWGfileName)
            : base(testName, DWGfileName) { }

        //run this test
        public override void RunTest(out bool TestPassed, out string TestException)
        {
            // Both outputs start as a failure, so only the match branch can pass the test.
            TestException = string.Empty;
            TestPassed = false;

            PointLegendCtrl _c = new PointLegendCtrl();
            // The update runs first, so the comparison below sees the drawing after the update.
            _c.UpdateBlockLegend(false, true);

            // The reference drawing is the inherited _CompFileName, not a fixed file name as in
            // the create tests.
            string sRefFileName = _CompFileName;

            // The reference and tested handle lists both name c2bf, so the same entity is checked
            // in each drawing.
            List<string> sRefHandleCol = new List<string>();
            sRefHandleCol.Add("c2bf");

            List<string> sFileToTestHandleCol = new List<string>();
            sFileToTestHandleCol.Add("c2bf");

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
