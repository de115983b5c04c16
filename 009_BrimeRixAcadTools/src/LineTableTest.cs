/*
 * Runs the line legend command on the open drawing, then passes only if the resulting legend
 * entity matches the one stored in a reference drawing.
 */
using BrimeRix.CivilTools.CorridorTools.Tools.PointLegend;
using MiteroTestEngine;

namespace BrimeRix.Acad.Tools
{
    //Tests for the line table legend

    internal class LineTableTest : TestTemplateClass
    {
        public LineTableTest(string testName, string DWGfileName)
            : base(testName, DWGfileName) { }

        //run this test
        public override void RunTest(out bool TestPassed, out string TestException)
        {
            // Both outputs start as a failure, so the test fails unless the comparison succeeds.
            TestException = string.Empty;
            TestPassed = false;

            PointLegendCtrl _c = new PointLegendCtrl();
            _c.Start(LegendType.Lines, true);

            // Checks the entity with handle 1061 against LineLegend1_done.dwg, with 6 passed
            // through to the comparison.
            if (MiteroCompare.CompareToReferenceDWG("LineLegend1_done.dwg", "1061", 6))
            {
                TestException += "Line table match.";
                TestPassed = true;
            }
            else
            {
                TestException += "Line legend table doesn't match.";
            }
        }
    }
}
