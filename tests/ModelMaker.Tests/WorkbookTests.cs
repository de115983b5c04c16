using System;
using System.IO;
using System.Linq;
using Xunit;

namespace ModelMaker.Tests
{
	public class WorkbookTests
	{
		[Fact]
		public void ModelBuildsIntoAWorkbookWithTheRightValues()
		{
			var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xlsx");

			HeadlessBuildResult result = HeadlessWorkbookBuilder.BuildWorkbook(SmallModel.Build(), path, false);

			Assert.Null(result.FailureReason);
			Assert.True(File.Exists(result.WorkbookPath));
			Assert.Equal(new double?[] { 20, 30, 40, 50 }, result.Series.Single(s => s.Name == "Revenue").Values);
			Assert.Equal(new double?[] { 120, 150, 190, 240 }, result.Series.Single(s => s.Name == "Cash").Values);
			Assert.Equal(4, result.PeriodLabels.Length);
		}
	}
}
