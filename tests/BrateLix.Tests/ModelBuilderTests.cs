/*
 * Loads OBX text through RoundTrip and checks two engine rules: a merge whose text carries a bad
 * report section keeps the model's period count, and a percent input's decimal point is read the
 * same way under a comma-decimal culture.
 */
using System.Globalization;
using System.Linq;
using System.Threading;
using BrateLix.Engine;
using FenbeRo;
using Xunit;

namespace BrateLix.Tests
{
    /// <summary>016's ModelBuilder: a build and a merge of OBX text.</summary>
    public class ModelBuilderTests
    {
        [Fact]
        public void AMergeWithAReportErrorLeavesTheTimelineAsItWas()
        {
            IProject project = RoundTrip.LoadProject(TestEnv.Model("merge.obx", ToolsTests.Solar));
            // The merge asks for a duration of 6 but also holds a report section titled Bad/Title.
            var warnings = RoundTrip.Merge(project, "<s>Time.Parameters</s>\n<f> [DURATION] = 6{}</f>\n<s>Bad/Title</s>\n<r>\n(Revenue)\n</r>\n");
            Assert.Contains(warnings, w => w.Contains("Bad/Title"));
            // The primary time axis still has the Solar model's 4 periods.
            Assert.Equal(4, project.TimeNode(TimeAxis.Primary).NumberOfPeriods);
        }

        [Fact]
        public void APercentInputReadsItsDotOnACommaMachine()
        {
            CultureInfo culture = Thread.CurrentThread.CurrentCulture;
            // de-DE writes decimals with a comma; the original culture is restored in the finally
            // block.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                IProject project = RoundTrip.LoadProject(TestEnv.Model("percent.obx", "<s>Inputs</s>\n<i> [Rate] = 5.5 {%} constant</i>\n"));
                // 5.5 {%} is stored as the fraction 5.5 / 100 = 0.055, printed with a dot.
                Assert.Equal("0.055", project.EquationNodes().Single(n => n.Name == "Rate").EquationOBXInternal);
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }
    }
}
