/*
 * Tests of building a model into a workbook. Some build through HeadlessWorkbookBuilder, which
 * saves a file and returns the series it calculated. Others go through
 * ScenarioAndIngestTests.Preview and open its converter by reflection to reach the private
 * structure adder, format handler and groups. Each test first shapes a SmallModel project: it adds
 * dimensions, table sections with dimensions across, a second timeline or report settings. It then
 * checks cells, sheet names or series values. Options changed on the shared
 * ModelMakerOptions.Instance are reset in finally blocks, and texts and pricesInATableByRegion are
 * helpers for several tests.
 */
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
			// Revenue for each of the four periods.
			Assert.Equal(new double?[] { 20, 30, 40, 50 }, result.Series.Single(s => s.Name == "Revenue").Values);
			// Each rise in Cash (30, 40 and 50) equals that period's Revenue.
			Assert.Equal(new double?[] { 120, 150, 190, 240 }, result.Series.Single(s => s.Name == "Cash").Values);
			// One label per period of the four-period timeline.
			Assert.Equal(4, result.PeriodLabels.Length);
		}

		[Fact]
		public void WorkbookEventsAreOnAgainAfterTheHeadersAreFilledIn()
		{
			// A header item, so that the header pointers are written.
			var project = SmallModel.Build();
			var headers = NodeFactory.Instance.GroupNode(project);
			headers.Name = "Headers";
			// The Headers group sits inside the time and flags group and holds one item worked out
			// from Period number.
			headers.MoveToGroup(project.TopLevelGroups.First(g => g.IsTimeAndFlagsGroup));
			SmallModel.Variable(project, "Year shown", "[Period number] + 2023", "").MoveToGroup(headers);
			var converter = ScenarioAndIngestTests.Preview(project);
			var book = (SpreadsheetStructureAdder)typeof(NativeModelConverter).GetField("_ssBook", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(converter);
			// Workbook events must be enabled again once the preview has written the header
			// pointers.
			Assert.True(book.Workbook.EnableEvents);
		}

		[Fact]
		public void TableInputGetsItsReviewCellOnItsOwnRow()
		{
			// Price by region in a table section of the inputs, with the review column on.
			var project = pricesInATableByRegion(out MMDimension region);
			var options = ModelMakerOptions.Instance;
			bool review = options.ReviewColumn;
			// The review column is on for this test only and restored in finally.
			options.ReviewColumn = true;
			try
			{
				// The cell Price takes for the North element.
				var where = ScenarioAndIngestTests.Preview(project).FunctionTree.ItemByName("Price").GetWhereInExcel(new MMElements(new[] { region.Elements[0] }));
				// Column 0 of Price's own row holds the review marker "?".
				Assert.Equal("?", where.Worksheet.Cells[where.Row, 0].Value);
				// The section's title above it stays.
				Assert.Equal("PRICES", where.Worksheet.Cells[where.Row - 1, 0].Value);
			}
			finally
			{
				options.ReviewColumn = review;
			}
		}

		// Price by region in a table section of the inputs (Region across), summed into Revenue.
		static ModelMaker.Models.Project pricesInATableByRegion(out MMDimension region)
		{
			var project = SmallModel.Build();
			region = new MMDimension("Region", new MMElements(new[] { new MMElement("North"), new MMElement("South") }));
			// Region is added to the project before any group or item refers to it.
			project.Dimensions.Add(region);
			IGroupNode prices = project.NodeFactory.GroupNode(project);
			prices.Name = "Prices";
			prices.MoveToGroup(project.InputsGroup);
			// Region runs across the table, so each Price row spreads its regions over columns.
			prices.DimensionsAcross = new MMDimensions { region };
			IEquationNode price = SmallModel.Item(project, "Price");
			price.Dimensions.Add(region);
			price.IsConstant = true;
			price.MoveToGroup(prices);
			// Revenue sums Price over its regions.
			SmallModel.Item(project, "Revenue").EquationLocal = "SUM([Price]) * [Volume]";
			return project;
		}

		[Fact]
		public void TableFormulaSkipsTheColumnOfACombinationAlreadyPlaced()
		{
			// Price by region in a table section; a clone of it has North placed already.
			var converter = ScenarioAndIngestTests.Preview(pricesInATableByRegion(out _));
			// Two private fields are read in turn: the converter's structure adder, then that
			// adder's format handler.
			var book = typeof(NativeModelConverter).GetField("_ssBook", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(converter);
			var formatter = typeof(SpreadsheetStructureAdder).GetField("_formatHandler", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(book);
			var price = converter.FunctionTree.ItemByName("Price");
			// The clone is positioned by hand, so the placer finds North already placed.
			var clone = price.LocalClone(false);
			MMDimension dimension = price.Dimensions[0];
			var sheet = price.GetWhereInExcel(null, false).Worksheet;
			// North is placed at row 50, column 3.
			clone.InitialisePositionInExcel(sheet.Cells[50, 3], new MMElements(new[] { dimension.Elements[0] }), TimeAxis.Primary);
			// TableFormulaPlacer is not public, so it is found by name and then built and called
			// through reflection.
			var placerType = typeof(SpreadsheetStructureAdder).Assembly.GetType("FenbeRo.TableFormulaPlacer");
			// The constructor gets the dimensions across and the format handler taken from the
			// structure adder.
			var placer = Activator.CreateInstance(placerType, BindingFlags.NonPublic | BindingFlags.Instance, null, new[] { new MMDimensions { dimension }, formatter }, null);

			// Places the clone's formula in row 60 with an empty list of combinations; the other
			// arguments are passed in the order PlaceFormula takes them.
			placerType.GetMethod("PlaceFormula", BindingFlags.NonPublic | BindingFlags.Instance)
				.Invoke(placer, new object[] { false, sheet.Cells[60, 0], clone, false, false, TimeAxis.Unknown, new System.Collections.Generic.List<MMElements>(), null });

			// South goes in its own column of the row, next to where North would have gone.
			var firstColumn = ModelMakerOptions.Instance.FirstTimeColumn - 1;
			// South lands one column to the right of that.
			Assert.Equal(sheet.Cells[60, firstColumn + 1].Address, clone.GetWhereInExcel(new MMElements(new[] { dimension.Elements[1] }), true, TimeAxis.Primary).Address);
		}

		[Fact]
		public void SecondTimelinesSectionTitleGoesOnItsOwnInputSheet()
		{
			// A monthly second timeline with a section of its own holding a monthly input.
			var project = SmallModel.Build();
			// A monthly second timeline of twelve periods.
			project.Nodes.Add(new TimeNode { Axis = TimeAxis.Secondary, TimeStep = timeStep.Month, StartDate = new DateTime(2024, 1, 1), NumberOfPeriods = 12 });
			IGroupNode staffing = project.NodeFactory.GroupNode(project);
			staffing.Name = "Staffing";
			project.TopLevelNodes.Add(staffing);
			// The section follows the second timeline, so its inputs go on the monthly input
			// sheet.
			staffing.TimeAxis = TimeAxis.Secondary;
			SmallModel.Variable(project, "Staff", "3", "person").MoveToGroup(staffing);

			var book = ScenarioAndIngestTests.Preview(project).Spreadsheet;

			// Section titles appear in capitals: STAFFING must be on "InpS - M" and not on the
			// primary input sheet.
			Assert.Contains("STAFFING", texts(book.Worksheets["InpS - M"]));
			Assert.DoesNotContain("STAFFING", texts(book.Worksheets["InpS"]));
		}

		/// <summary>
		/// Cells whose value is not a string give null from the cast and are dropped, so only text
		/// is returned.
		/// </summary>
		private static string[] texts(SpreadsheetGear.IWorksheet sheet) =>
			sheet.UsedRange.Cast<SpreadsheetGear.IRange>().Select(c => c.Value as string).Where(v => v != null).ToArray();

		[Fact]
		public void TheContentsPageLinksAReportOnceEvenWithQuotesInItsTitle()
		{
			var project = SmallModel.Build();
			IReport report = project.Reports.Single();
			// The quotes in the title must not make the report appear twice on the contents page.
			report.Title = "The \"Main\" report";
			var converter = ScenarioAndIngestTests.Preview(project);
			var book = (SpreadsheetStructureAdder)typeof(NativeModelConverter).GetField("_ssBook", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(converter);
			// The shipped template has no contents sheet: one is added with the two names it needs.
			SpreadsheetGear.IWorksheet contents = book.Workbook.UnderlyingBook.Worksheets.Add();
			// TOCFirstLine points at B3 and ReportBarFormat at A1 of the added sheet.
			book.Workbook.Names.Add("TOCFirstLine", "=" + contents.Name + "!$B$3");
			book.Workbook.Names.Add("ReportBarFormat", "=" + contents.Name + "!$A$1");
			var handler = new ContentsPageHandler();
			// The report's sheet is named after its title.
			SpreadsheetGear.IRange title = book.Workbook.UnderlyingBook.Worksheets[report.Title].Cells["A1"];
			handler.AddReportName(book.Workbook, report, null, title);
			// The same report name is added twice, yet only one link is expected.
			handler.AddReportName(book.Workbook, report, null, title);

			Assert.NotNull(handler.AddNavigationSheet(book, new[] { report }, new MMGroups(), true, 4));

			// Exactly one cell mentions Main, and it holds the full title.
			Assert.Equal(new[] { report.Title }, texts(contents).Where(t => t.Contains("Main")));
		}

		[Fact]
		public void ACounterIsBuiltOnEachSheetOfAGroupRepeatedByElement()
		{
			var project = SmallModel.Build();
			var region = new MMDimension("Region", new MMElements(new[] { new MMElement("North"), new MMElement("South") }));
			project.Dimensions.Add(region);
			IGroupNode ops = project.NodeFactory.GroupNode(project);
			ops.Name = "Ops";
			project.TopLevelNodes.Add(ops);
			// Ops is repeated once per Region element, giving one sheet each for North and South.
			ops.OneSheetPerElem = new MMDimensions(new[] { region });
			// Start, the period in which operations begin, is 2 for each region.
			IEquationNode start = SmallModel.Variable(project, "Start", "2", "$");
			start.IsConstant = true;
			start.Dimensions.Add(region);
			IEquationNode operating = project.AddNewVariable(ops);
			operating.Name = "Operating";
			// With period numbers 1 to 4, this flag is 0, 1, 1, 1.
			operating.EquationLocal = "IF([Period number] >= [Start], 1, 0)";
			operating.Units = new Unit("flag");
			operating.Dimensions.Add(region);
			IStockNode years = project.AddNewBalance(ops);
			years.Name = "Years";
			years.Units = new Unit("year");
			years.Dimensions.Add(region);
			// Summed from a zero opening, Years runs 0, 1, 2, 3, the series checked below.
			years.EquationLocal = "BEG() + [Operating]";
			// The option is read first, so the finally can put it back.
			bool together = ModelMakerOptions.Instance.OpeningBalancesTogether;
			HeadlessBuildResult result;
			try
			{
				ModelMakerOptions.Instance.OpeningBalancesTogether = true;
				result = HeadlessWorkbookBuilder.BuildWorkbook(project, Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xlsx"), false);
			}
			finally { ModelMakerOptions.Instance.OpeningBalancesTogether = together; }

			Assert.Null(result.FailureReason);
			// Every Years series must run 0, 1, 2, 3.
			Assert.All(result.Series.Where(s => s.Name == "Years"), s => Assert.Equal(new double?[] { 0, 1, 2, 3 }, s.Values));
			// There is one Years series per region.
			Assert.Equal(2, result.Series.Count(s => s.Name == "Years"));
		}

		[Fact]
		public void EachSignSwitchedBalanceOfABlockWithSpacedRowsShowsItsOwnNegativeOnTheReport()
		{
			// Cash by region, its balance rows kept together one row apart, shown negated on the report.
			var project = SmallModel.Build();
			var region = new MMDimension("Region", new MMElements(new[] { new MMElement("North"), new MMElement("South") }));
			project.Dimensions.Add(region);
			SmallModel.Item(project, "Cash").Dimensions.Add(region);
			// Cash and its opening item both take Region, so the balance and its opening share
			// dimensions.
			SmallModel.Item(project, "Opening Cash").Dimensions.Add(region);
			IReport report = project.Reports.First();
			var cash = (ReportLine)project.NodeFactory.ReportLine(SmallModel.Item(project, "Cash"), report);
			report.AddLine(cash);
			// Cash is shown with its sign switched on the report.
			cash.SwitchSignForReport = true;
			var options = ModelMakerOptions.Instance;
			bool together = options.OpeningBalancesTogether;
			int spacing = options.SpacingBetweenFormulae;
			HeadlessBuildResult result;
			try
			{
				options.OpeningBalancesTogether = true;
				// One row of space between formulae, so the kept-together balance rows are spaced
				// apart.
				options.SpacingBetweenFormulae = 1;
				result = HeadlessWorkbookBuilder.BuildWorkbook(project, Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xlsx"), false);
			}
			finally
			{
				options.OpeningBalancesTogether = together;
				options.SpacingBetweenFormulae = spacing;
			}

			Assert.Null(result.FailureReason);
			SpreadsheetGear.IRange used = SpreadsheetGear.Factory.GetWorkbook(result.WorkbookPath).Worksheets[report.Title].UsedRange;
			// Reads every used row of the report sheet as a list of values, keeping rows where
			// some text starts with "Cash".
			var cashRows = Enumerable.Range(0, used.RowCount)
				.Select(r => Enumerable.Range(0, used.ColumnCount).Select(c => used[r, c].Value).ToList())
				.Where(row => row.Any(v => (v as string)?.StartsWith("Cash") == true)).ToList();
			// Cash closes at 120 in the first period in both regions.
			Assert.Equal(2, cashRows.Count);
			// Each region's row must carry its own -120, the switched sign of 120.
			Assert.All(cashRows, row => Assert.Contains(-120.0, row));
		}

		[Fact]
		public void ATableInputWithNoneOfTheAcrossArraysGetsOneCellPerRow()
		{
			var project = SmallModel.Build();
			var region = new MMDimension("Region", new MMElements(new[] { new MMElement("North"), new MMElement("South") }));
			var product = new MMDimension("Product", new MMElements(new[] { new MMElement("Apples"), new MMElement("Pears") }));
			project.Dimensions.Add(region);
			project.Dimensions.Add(product);
			IGroupNode table = project.NodeFactory.GroupNode(project);
			table.Name = "Weights";
			table.MoveToGroup(project.InputsGroup);
			// With no time axis, each combination holds a single value.
			table.TimeAxis = TimeAxis.None;
			// Region runs across, but Weight has only Product, none of the across dimensions.
			table.DimensionsAcross = new MMDimensions(new[] { region });
			IEquationNode weight = SmallModel.Variable(project, "Weight", "7", "kg");
			weight.IsConstant = true;
			weight.Dimensions.Add(product);
			weight.MoveToGroup(table);

			HeadlessBuildResult result = HeadlessWorkbookBuilder.BuildWorkbook(project, Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xlsx"), false);

			Assert.Null(result.FailureReason);
			// One series per Product element, Apples then Pears, each holding a single 7.
			Assert.Equal(new[] { "Apples", "Pears" }, result.Series.Where(s => s.Name == "Weight").Select(s => s.ElementCombination));
			Assert.All(result.Series.Where(s => s.Name == "Weight"), s => Assert.Equal(new double?[] { 7 }, s.Values));
		}

		[Fact]
		public void TheRowsOfATableCalculationLineUpUnderItsHeadings()
		{
			var project = SmallModel.Build();
			// Three regions, so the last heading, East, is not also the second.
			var region = new MMDimension("Region", new MMElements(new[] { new MMElement("North"), new MMElement("South"), new MMElement("East") }));
			var product = new MMDimension("Product", new MMElements(new[] { new MMElement("Apples"), new MMElement("Pears") }));
			project.Dimensions.Add(region);
			project.Dimensions.Add(product);
			IGroupNode table = project.NodeFactory.GroupNode(project);
			table.Name = "Tables";
			project.TopLevelNodes.Add(table);
			table.TimeAxis = TimeAxis.None;
			table.DimensionsAcross = new MMDimensions(new[] { region });
			IEquationNode rate = SmallModel.Variable(project, "Rate", "3", "$");
			IEquationNode doubled = SmallModel.Variable(project, "Doubled", "[Rate] * 2", "$");
			doubled.MoveToGroup(table);
			foreach (IEquationNode node in new[] { rate, doubled })
			{
				node.IsConstant = true;
				// Rate and Doubled both take Region and Product, but only Doubled sits in the
				// table.
				node.Dimensions.Add(region);
				node.Dimensions.Add(product);
			}

			HeadlessBuildResult result = HeadlessWorkbookBuilder.BuildWorkbook(project, Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xlsx"), false);

			Assert.Null(result.FailureReason);
			// Only the right-most column of the used range is searched for the heading.
			SpreadsheetGear.IRange used = SpreadsheetGear.Factory.GetWorkbook(result.WorkbookPath).Worksheets["Tables"].UsedRange;
			// The last heading, East, is in the right-most column used.
			Assert.Contains("East", Enumerable.Range(0, used.RowCount).Select(r => used[r, used.ColumnCount - 1].Value as string));
		}

		[Fact]
		public void AFormulaInsertedIntoTheBuiltWorkbookGetsItsPrecedentRowsFilledIn()
		{
			var project = SmallModel.Build();
			var revenue = ScenarioAndIngestTests.Preview(project).FunctionTree.ItemByName("Revenue").GetWhereInExcel(null, false);
			var inserter = project.SingleFormulaInserter;
			// ParseEqnNode prepares the new variable before it is inserted.
			var doubled = inserter.ParseEqnNode(SmallModel.Variable(project, "Doubled", "[Volume] * 2", "unit/year"));

			// Inserted at row 40, column 0 of Revenue's sheet, with an empty list of combinations.
			inserter.InsertFormula(doubled, revenue.Worksheet.Cells[40, 0], false, new System.Collections.Generic.List<MMElements>());

			// Volume is 2 in the first period.
			Assert.Equal(4.0, doubled.GetWhereInExcel(null, false).Value);
		}

		[Fact]
		public void InsertingAndDeletingARowWithNoSecondListOfVariablesMoveTheNextRow()
		{
			var converter = ScenarioAndIngestTests.Preview(SmallModel.Build());
			// The converter's private structure adder gives access to the extended workbook.
			var book = (SpreadsheetStructureAdder)typeof(NativeModelConverter).GetField("_ssBook", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(converter);
			var revenue = converter.FunctionTree.ItemByName("Revenue");
			var where = revenue.GetWhereInExcel(null, false);
			WorksheetExtended sheet = book.Workbook.Worksheet(where.Worksheet.Name);
			// The sheet's next free row before any change.
			int nextRow = sheet.CurrentRowZeroBased();

			// As NativeModelConverter's row anchoring inserts a row, with no second list.
			sheet.InsertRow(where.Row, 1, converter.FunctionTree, null, true, true);
			// Inserting one row pushes the next free row down by one.
			Assert.Equal(nextRow + 1, sheet.CurrentRowZeroBased());

			// Deleting the row, with Revenue given as the variable on it, brings the next free row
			// back.
			sheet.DeleteRow(where.Row, new SourceModelVariables { { new VariableNameAndType(revenue), revenue } }, null, true);
			Assert.Equal(nextRow, sheet.CurrentRowZeroBased());
		}

		[Fact]
		public void ARemovedSheetIsNoLongerTheSheetOfItsGroup()
		{
			var converter = ScenarioAndIngestTests.Preview(SmallModel.Build());
			object field(string name) => typeof(NativeModelConverter).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(converter);
			IWorkbookExtended book = ((SpreadsheetStructureAdder)field("_ssBook")).Workbook;
			var groups = (MMGroups)field("_myGroups");
			// The default group's calculation sheet is looked up before removal.
			WorksheetExtended sheet = book.SheetAssociatedWithGroup(groups.DefaultGroup, MMSheetType.CalculationSheet, null, groups);
			Assert.NotNull(sheet);

			book.WorksheetsExtended.Remove(sheet);

			// After removal, the lookup must not return the removed sheet.
			Assert.NotSame(sheet, book.SheetAssociatedWithGroup(groups.DefaultGroup, MMSheetType.CalculationSheet, null, groups));
		}

		[Fact]
		public void AHalfYearReportOnAMonthThenQuarterTimelineGetsItsPeriodCounter()
		{
			var project = SmallModel.Build();
			ITimeNode time = project.TimeNode(TimeAxis.Primary);
			// A quarterly primary timeline of twelve periods, with a monthly second timeline and
			// the hybrid option turned on.
			time.TimeStep = timeStep.Quarter;
			time.NumberOfPeriods = 12;
			project.Nodes.Add(new TimeNode { Axis = TimeAxis.Secondary, TimeStep = timeStep.Month, StartDate = new DateTime(2024, 1, 1), NumberOfPeriods = 12 });
			project.UseHybridTimeline = true;
			// A half-yearly report on the hybrid timeline.
			project.Reports.Single().TimeStep = timeStep.SemiAnnual;

			// The counter is found by the name the month-then-quarter timeline and the half-year
			// step give it.
			var counter = ScenarioAndIngestTests.Preview(project).FunctionTree.ItemByName("Month then quarter to SemiAnnual period number counter");

			// The counter's first cell is 1.
			Assert.Equal(1.0, counter.GetWhereInExcel(null, false).Value);
		}

		[Fact]
		public void ACalendarYearReportOnAMonthlyTimelineFromAprilStartsAtTheYearEndBefore()
		{
			var project = SmallModel.Build();
			ITimeNode time = project.TimeNode(TimeAxis.Primary);
			time.TimeStep = timeStep.Month;
			// Monthly periods from the start of April, over two years.
			time.StartDate = new DateTime(2024, 4, 1);
			time.NumberOfPeriods = 24;
			// Years end at the calendar year end, so the first one ends before the timeline
			// starts.
			project.Reports.Single().YearEndBasis = PeriodEndBasis.CalendarYearEnd;

			var first = ScenarioAndIngestTests.Preview(project).FunctionTree.ItemByName("Month to Year (calendar year) : first timeline date");

			// The first timeline date is compared as an OLE Automation date number, the form Excel
			// stores dates in.
			Assert.Equal(new DateTime(2023, 12, 31).ToOADate(), first.GetWhereInExcel(null, false).Value);
		}

		[Fact]
		public void AYearlyReportOnAMonthlyTimelineWithNoTotalsColumnGetsItsLiveLabels()
		{
			var project = SmallModel.Build();
			ITimeNode time = project.TimeNode(TimeAxis.Primary);
			time.TimeStep = timeStep.Month;
			time.NumberOfPeriods = 24;
			// No totals column; the finally sets the option to int.MinValue.
			ModelMakerOptions.Instance.FastTotalsColumn = 0;
			try
			{
				var book = ScenarioAndIngestTests.Preview(project).Spreadsheet;

				// The yearly report sheet "Ann" must show Revenue's label.
				Assert.Contains("Revenue", texts(book.Worksheets["Ann"]));
			}
			finally { ModelMakerOptions.Instance.FastTotalsColumn = int.MinValue; }
		}
	}
}
