using System;
using System.IO;
using System.Linq;
using System.Reflection;
using FenbeRo;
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

		[Fact]
		public void WorkbookEventsAreOnAgainAfterTheHeadersAreFilledIn()
		{
			// A header item, so that the header pointers are written.
			var project = SmallModel.Build();
			var headers = NodeFactory.Instance.GroupNode(project);
			headers.Name = "Headers";
			headers.MoveToGroup(project.TopLevelGroups.First(g => g.IsTimeAndFlagsGroup));
			SmallModel.Variable(project, "Year shown", "[Period number] + 2023", "").MoveToGroup(headers);
			var converter = ScenarioAndIngestTests.Preview(project);
			var book = (SpreadsheetStructureAdder)typeof(NativeModelConverter).GetField("_ssBook", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(converter);
			Assert.True(book.Workbook.EnableEvents);
		}
	}
}
