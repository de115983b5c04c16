/*
 * Runs the block legend command on the open drawing, then passes only if the resulting legend
 * entity matches the one stored in a reference drawing.
 */
using BrimeRix.CivilTools.CorridorTools.Tools.PointLegend;
using MiteroTestEngine;

namespace BrimeRix.Acad.Tools
{
    //Tests for the block table legend

    internal class BlockTableTest : TestTemplateClass
    {
        public BlockTableTest(string testName, string DWGfileName)
            : base(testName, DWGfileName) { }

        //run this test
        public override void RunTest(out bool TestPassed, out string TestException)
        {
            // Both outputs start as a failure, so the test fails unless the comparison succeeds.
            TestException = string.Empty;
            TestPassed = false;

            PointLegendCtrl _c = new PointLegendCtrl();
            _c.Start(LegendType.Blocks, true);

            // Checks the entity with handle c309 against BlockLegend1_done.dwg, with 6 passed
            // through to the comparison.
            if (MiteroCompare.CompareToReferenceDWG("BlockLegend1_done.dwg", "c309", 6))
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
