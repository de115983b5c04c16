/*
 * Runs the hatch legend command on the open drawing, then passes only if the resulting legend
 * entity matches the one stored in a reference drawing.
 */
using BrimeRix.CivilTools.CorridorTools.Tools.PointLegend;
using MiteroTestEngine;

namespace BrimeRix.Acad.Tools
{
    //Tests for the hatch table legend

    internal class HatchTableTest : TestTemplateClass
    {
        public HatchTableTest(string testName, string DWGfileName)
            : base(testName, DWGfileName) { }

        //run this test
        public override void RunTest(out bool TestPassed, out string TestException)
        {
            // Both outputs start as a failure, so the test fails unless the comparison succeeds.
            TestException = string.Empty;
            TestPassed = false;

            PointLegendCtrl _c = new PointLegendCtrl();
            _c.Start(LegendType.Hatches, true);

            // Checks the entity with handle f77b against HatchLegend1_done.dwg, with 6 passed
            // through to the comparison.
            if (MiteroCompare.CompareToReferenceDWG("HatchLegend1_done.dwg", "f7b", 6))
            {
                TestException += "Hatch table match.";
                TestPassed = true;
            }
            else
            {
                TestException += "Hatch legend table doesn't match.";
            }
        }
    }
}
