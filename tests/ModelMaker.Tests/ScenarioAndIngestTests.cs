/*
 * Tests of calculating a built model, of scenario input sheets, and of reading spreadsheet edits
 * back into the model. Preview runs the parse, the function read and the results-only calculation
 * the preview uses. It returns the NativeModelConverter, whose spreadsheet and private fields
 * other tests, including WorkbookTests, inspect. changedBlock writes a small Price, Volume and
 * Revenue block at the positions the options give, and ingest pushes such a block into a fresh
 * model and checks the three formulas that come back. The Excel-based tests open real workbooks
 * through NetOffice and tag sheets with an MMSheetType custom property. Options live on the shared
 * ModelMakerOptions.Instance, so tests that change one put it back in finally.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using FenbeRo;
using ModelMaker.Scenarios;
using SpreadsheetGear;
using UINext.Compatibility;
using Xunit;

namespace ModelMaker.Tests
{
	public class ScenarioAndIngestTests
	{
		// The preview's calculation as MainScreenCalcBlockHandler.CalculateModel runs it (its
		// WorkbookView is WPF): parse, read the functions, then NativeModelConverter.GetResultsOnly.
		internal static NativeModelConverter Preview(IProject project)
		{
			// The source format is set to ModelMaker on the shared options before anything below
			// reads it.
			var options = ModelMakerOptions.Instance;
			options.SourceModelFormat = SourceModelFormat.ModelMaker;
			// The constancy setting holds only for this using block, so both the parse and the
			// calculation below run under it.
			using (FormulaConstancy.Use(FormulaConstancy.InUseOrWorkOut(project)))
			{
				var parser = new NativeParser(project);
				project.Parser = parser;
				// Duplicate report nodes are cleared before they are added, so nodes left by an
				// earlier run are not added twice.
				ExcelMaker.RemoveDuplicateReportNodes(project);
				ExcelMaker.AddDuplicateReportNodes(project, options.AllReportTimelines);
				try
				{
					// ParseFile is expected to return false on a model that parses. The next
					// assert's message lists every parse error with its item when it fails.
					Assert.False(parser.ParseFile(false));
					Assert.False(parser.HadErrorsDuringParsing, string.Join("; ", parser.ParseErrors.Select(p => p.Message + " @ " + p.FriendlyWhere)));
					var converter = new NativeModelConverter(null);
					// Functions and dimensions are read from the parser before GetResultsOnly
					// calculates.
					Assert.True(converter.ReadFunctionsDimensionsOK(parser));
					Assert.NotNull(converter.GetResultsOnly(options, project, new ContentsPageHandler(), ExcelMaker.GetHeaderNames(options.TemplateBook, project), parser.TimeCompressionFactorVariables));
					return converter;
				}
				finally
				{
					// This runs even when an assert fails, so the project is always left without
					// the duplicate report nodes added above.
					ExcelMaker.RemoveDuplicateReportNodes(project);
				}
			}
		}

		[Fact]
		public void AModelWithoutAPeriodNumberGivesNoResultsInsteadOfThrowing()
		{
			var project = SmallModel.Build();
			SmallModel.Item(project, "Volume").EquationLocal = "2";
			// Deleting these three items leaves a model that still parses but has no period
			// number.
			foreach (var name in new[] { "Cash", "Opening Cash", "Period number" }) { project.Delete(SmallModel.Item(project, name)); }
			var parser = new NativeParser(project);
			project.Parser = parser;
			Assert.False(parser.ParseFile(false));
			var converter = new NativeModelConverter(null);
			Assert.True(converter.ReadFunctionsDimensionsOK(parser));

			var options = ModelMakerOptions.Instance;
			// For such a model GetResultsOnly is expected to return null rather than throw.
			Assert.Null(converter.GetResultsOnly(options, project, new ContentsPageHandler(), ExcelMaker.GetHeaderNames(options.TemplateBook, project), parser.TimeCompressionFactorVariables));
			// The workbook build stops the same way.
			Assert.Equal("the model has no period number", HeadlessWorkbookBuilder.BuildWorkbook(project, Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xlsx"), false).FailureReason);
		}

		[Fact]
		public void TwoScenariosCalculateInTheBackground()
		{
			var project = SmallModel.Build();
			// With two cases, the two input values below give one Price per scenario: 10 for Base
			// and 20 for High.
			project.CasesInModel = new List<string> { "Base", "High" };
			IEquationNode price = SmallModel.Item(project, "Price");
			price.IsConstant = true;
			price.AddMultipleInputValues(null, new object[] { 10d, 20d });
			var converter = Preview(project);
			var book = converter.Spreadsheet;

			var run = new RunSpreadsheetInBackGround(book, converter.FunctionTree.Values);
			// Scenario indexes 0 and 1 are requested, and the case names are passed for both name
			// arguments.
			var task = run.CalculateResults(new List<int>(), new List<int> { 0, 1 }, project.CasesInModel, project.CasesInModel, 4);
			// The task comes back unstarted, since Task.Start throws on a task already running.
			// Result below then blocks until the calculation finishes.
			task.Start();
			IResultsOfModels results = task.Result;

			Assert.Equal(new[] { "Base", "High" }, ((ResultsOfModels)results).ScenarioNames);
			Assert.Equal(new double[] { 20, 30, 40, 50 }, results["Base"]["Revenue"][new MMElements()].TimeValue);
			// Doubling Price doubles every period's Revenue: 20, 30, 40, 50 becomes 40, 60, 80,
			// 100.
			Assert.Equal(new double[] { 40, 60, 80, 100 }, results["High"]["Revenue"][new MMElements()].TimeValue);
		}

		[Fact]
		public void ScenarioInputSheetsLeaveTheSelectorCellANumber()
		{
			// As NativeModelConverter.applyInitialFormatting adds scenario input sheets, with the selector in $A$1,
			// here on the one input sheet of the built book.
			var converter = Preview(SmallModel.Build());
			var options = ModelMakerOptions.Instance;
			var layout = options.InputSheetLayout;
			// Switched to the one-sheet layout for this test only, and restored in finally.
			options.InputSheetLayout = LayoutOption.OneSheet;
			try
			{
				// Reads a private instance field of the converter by reflection, giving access to
				// its structure adder and groups.
				object field(string name) => typeof(NativeModelConverter).GetField(name, System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(converter);
				((SpreadsheetStructureAdder)field("_ssBook")).AddScenarioInputSheets("$A$1", 2, (MMGroups)field("_myGroups"));

				IRange selector = converter.Spreadsheet.Worksheets["InpS"].Cells["A1"];
				// The selector must hold a value, not a formula; if it has one, the formula text
				// is shown as the failure message.
				Assert.False(selector.HasFormula, selector.Formula);
				// The selector starts on the first scenario, value 1.
				Assert.Equal(1d, selector.Value);
			}
			finally
			{
				options.InputSheetLayout = layout;
			}
		}

		[Fact]
		public void ScenarioInputSheetsPutTheCalculationModeBackWhenTheLayoutIsNotSupported()
		{
			var converter = Preview(SmallModel.Build());
			var options = ModelMakerOptions.Instance;
			var layout = options.InputSheetLayout;
			// This layout is expected to make AddScenarioInputSheets throw
			// NotImplementedException.
			options.InputSheetLayout = LayoutOption.OneSheetPerElementKeyDimension;
			try
			{
				object field(string name) => typeof(NativeModelConverter).GetField(name, System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(converter);
				IWorkbookSet set = converter.Spreadsheet.WorkbookSet;
				// Set to Automatic first, so the check after the throw shows that the mode is
				// unchanged.
				set.Calculation = Calculation.Automatic;
				Assert.Throws<NotImplementedException>(() => ((SpreadsheetStructureAdder)field("_ssBook")).AddScenarioInputSheets("$A$1", 2, (MMGroups)field("_myGroups")));

				Assert.Equal(Calculation.Automatic, set.Calculation);
			}
			finally
			{
				options.InputSheetLayout = layout;
			}
		}

		// A block in the template's columns: Price (constant), Volume (series) and Revenue (formula).
		private static IWorksheet changedBlock(out string address)
		{
			var o = ModelMakerOptions.Instance;
			// The options give 1-based rows and columns, while SpreadsheetGear's Cells indexer is
			// zero-based, hence the minus one on each.
			int r = o.FirstInputFunctionRow - 1, name = o.InputNameColumn - 1, units = o.InputUnitsColumn - 1, k = o.ConstantsColumn - 1, t = o.FirstTimeColumn - 1;
			IWorksheet s = Factory.GetWorkbook().Worksheets[0];
			s.Name = "Calcs";
			// Price gets its units and the constant 12 in the constants column.
			s.Cells[r, name].Value = "Price"; s.Cells[r, units].Value = "$/unit"; s.Cells[r, k].Value = 12;
			s.Cells[r + 1, name].Value = "Volume"; s.Cells[r + 1, units].Value = "unit/year";
			// Volume gets 3, 4, 5, 6 across the four time columns.
			for (int p = 0; p < 4; p++) s.Cells[r + 1, t + p].Value = 3 + p;
			s.Cells[r + 2, name].Value = "Revenue"; s.Cells[r + 2, units].Value = "$/year";
			// One formula fills four cells. The Price cell is absolute and the Volume cell
			// relative, so each column multiplies the fixed price by its own period's volume and
			// by 2. Ingest reads this back as [Price]*[Volume]*2.
			s.Cells[r + 2, t, r + 2, t + 3].Formula = "=" + s.Cells[r, k].GetAddress(true, true, ReferenceStyle.A1, false) + "*" + s.Cells[r + 1, t].GetAddress(false, false, ReferenceStyle.A1, false) + "*2";
			// The block spans all three rows, from the name column to the fourth time column.
			address = s.Cells[r, 0, r + 2, t + 3].Address;
			return s;
		}

		// As ExcelEditor does for each changed block: the sheet's row names, then the block into the model.
		private static IProject ingest(RangeEither block)
		{
			var o = ModelMakerOptions.Instance;
			var project = SmallModel.Build();
			var handler = new ProjectReportHandler();
			handler.SetProject(project, false);
			// Reset clears any names read earlier before this sheet's row names and units are read
			// from its used area.
			RowNameReader.Reset();
			RowNameReader.ProcessNamesAndUnitsForBlock(block.Worksheet.TopLeftToLastCell(true), o.InputNameColumn, o.InputUnitsColumn, o.FirstTimeColumn);
			Assert.True(IngestorManager.IngestUserModifications(block, o, project, handler));
			// Price comes back as a plain constant, Volume as a four-value array, and Revenue with
			// its cell references turned into item names.
			Assert.Equal("12", SmallModel.Item(project, "Price").EquationLocal);
			Assert.Equal("{3,4,5,6}", SmallModel.Item(project, "Volume").EquationOBXInternal);
			Assert.Equal("[Price]*[Volume]*2", SmallModel.Item(project, "Revenue").EquationOBXInternal);
			return project;
		}

		[Fact]
		public void IngestorTakesAChangedBlockOfASpreadsheetGearWorkbookIntoTheModel()
		{
			IWorksheet sheet = changedBlock(out string address);
			ingest(new RangeEither(sheet.Range[address]));
		}

		[Fact]
		public void RowsMarkedInExcelAreReadIntoTheModel()
		{
			IWorksheet sheet = changedBlock(out string address);
			string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xlsx");
			sheet.Workbook.SaveAs(path, FileFormat.OpenXMLWorkbook);
			// The saved copy is opened in a real Excel instance through NetOffice.
			var book = new NetOffice.ExcelApi.Application().Workbooks.Open(path);
			var excelSheet = (NetOffice.ExcelApi.Worksheet)book.Worksheets[1];
			excelSheet.CustomProperties.Add("MMSheetType", MMSheetType.InputSheet);
			var marked = excelSheet.Range(address);
			// Marks the first cell of each of the block's three rows as new or modified; a null or
			// empty return is taken as success.
			for (int i = 1; i <= 3; i++)
				Assert.Equal("", ExcelChangeMarker.FillExcelRowColorForSelection((NetOffice.ExcelApi.Range)marked.Cells[i, 1], UserChangesType.NewModified, false) ?? "");

			UserChanges changes = ExcelEditor.WorkbookUserChanges(book, ModelMakerOptions.Instance);
			RowMinMaxPair rows = changes[UserChangesType.NewModified].BlocksForSheet("Calcs").Single();
			// The three marked rows must come back as one block, running from the first marked row
			// to two rows below it.
			Assert.Equal((marked.Row, marked.Row + 2), (rows.Min, rows.Max));
			// The same rows, read through the wrapper around the Excel workbook, go through the
			// same ingest checks.
			ingest(new WorkbookEither(book).Worksheets["Calcs"].TopLeftToLastCell(false).RowNumber(rows.Min, rows.Max));
		}

		[Fact]
		public void RowMarkedDeletedInExcelTakesItsItemOutOfTheModel()
		{
			// Through the main screen's ingest, as for the user's marked rows. Only deleted rows here: rows
			// marked new or modified go through an IngestorManager that asks for a running AppContainer,
			// whose thread is a WPF Dispatcher (the test above takes those rows the rest of their way).
			var o = ModelMakerOptions.Instance;
			IWorksheet sheet = changedBlock(out string address);
			string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xlsx");
			sheet.Workbook.SaveAs(path, FileFormat.OpenXMLWorkbook);
			var xl = new NetOffice.ExcelApi.Application();
			var excelSheet = (NetOffice.ExcelApi.Worksheet)xl.Workbooks.Open(path).Worksheets[1];
			excelSheet.CustomProperties.Add("MMSheetType", MMSheetType.InputSheet);
			// Only the block's second row, Volume, is marked deleted.
			ExcelChangeMarker.FillExcelRowColorForSelection((NetOffice.ExcelApi.Range)excelSheet.Range(address).Cells[2, 1], UserChangesType.Deleted, false);
			var project = SmallModel.Build();
			var handler = new ProjectReportHandler();
			handler.SetProject(project, false);

			// SmallModel.Screen supplies the main screen the ingest runs through.
			Assert.True(ExcelEditor.IngestUserChanges(xl, SmallModel.Screen(project, handler), o));

			Assert.DoesNotContain(project.EquationNodes(), n => n.Name == "Volume");
			File.Delete(path);
		}

		private static NetOffice.ExcelApi.Workbook modelBook(NetOffice.ExcelApi.Application xl, string path, string content, params string[] userSheets)
		{
			var book = xl.Workbooks.Add();
			var inputs = (NetOffice.ExcelApi.Worksheet)book.Worksheets[1];
			inputs.Name = "Inputs";
			// Worksheets.Add takes before and after, so Calcs goes after Inputs.
			var calcs = (NetOffice.ExcelApi.Worksheet)book.Worksheets.Add(null, inputs);
			calcs.Name = "Calcs";
			foreach (var sheet in new[] { inputs, calcs })
			{
				// Inputs is tagged as an input sheet and Calcs as a calculation sheet. Both get
				// the same A1 text, so old and rebuilt content can be told apart.
				sheet.CustomProperties.Add("MMSheetType", sheet == inputs ? MMSheetType.InputSheet : MMSheetType.CalculationSheet);
				sheet.Range("A1").Value = content;
			}
			foreach (string name in userSheets)
			{
				// Each user sheet is added straight after Inputs, so with Notes the order is
				// Inputs, Notes, Calcs.
				var user = (NetOffice.ExcelApi.Worksheet)book.Worksheets.Add(null, inputs);
				user.Name = name;
				user.Range("A1").Value = "mine";
			}
			book.SaveAs(path);
			return book;
		}

		[Fact]
		public void RebuiltModelTakesTheUsersWorkbookWithItsOwnSheetsInPlace()
		{
			// As ExcelMaker hands a rebuilt model to the user's open workbook (the rebuild itself runs through Excel).
			string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(folder);
			var xl = new NetOffice.ExcelApi.Application();
			modelBook(xl, Path.Combine(folder, "Model.xlsx"), "old", "Notes");
			var rebuilt = modelBook(xl, Path.Combine(folder, "Rebuilt.xlsx"), "new");

			// Model.xlsx names the user's open workbook that the rebuilt one replaces.
			var book = ExcelEditor.UpdateWorkbook(xl, rebuilt, "Model.xlsx", ModelMakerOptions.Instance, "{}");

			Assert.Equal(Path.Combine(folder, "Model.xlsx"), book.FullName);
			// The rebuilt file must not be left behind: only Model.xlsx remains in the folder.
			Assert.Equal(new[] { "Model.xlsx" }, Directory.GetFiles(folder).Select(Path.GetFileName));
			var saved = Factory.GetWorkbook(book.FullName);
			Assert.Equal(new[] { "Inputs", "Notes", "Calcs" }, Enumerable.Range(0, saved.Worksheets.Count).Select(i => saved.Worksheets[i].Name));
			// Inputs and Calcs take the rebuilt text, while the user's Notes sheet keeps its own.
			Assert.Equal(new object[] { "new", "mine", "new" }, Enumerable.Range(0, 3).Select(i => saved.Worksheets[i].Cells["A1"].Value));
			xl.Quit();
			Directory.Delete(folder, true);
		}

		[Fact]
		public void UpdatingTheWorkbookPutsBackExcelsCalculationMode()
		{
			string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(folder);
			var xl = new NetOffice.ExcelApi.Application();
			modelBook(xl, Path.Combine(folder, "Model.xlsx"), "old");
			var rebuilt = modelBook(xl, Path.Combine(folder, "Rebuilt.xlsx"), "new");
			// Automatic is set before the update, so the check afterwards shows the mode is the
			// same.
			xl.Calculation = NetOffice.ExcelApi.Enums.XlCalculation.xlCalculationAutomatic;

			Assert.NotNull(ExcelEditor.UpdateWorkbook(xl, rebuilt, "Model.xlsx", ModelMakerOptions.Instance, "{}"));

			Assert.Equal(NetOffice.ExcelApi.Enums.XlCalculation.xlCalculationAutomatic, xl.Calculation);
			xl.Quit();
			Directory.Delete(folder, true);
		}
	}
}
