/*
 * Runs whole features against a small sample model: exporting a section as a component, indexing
 * it and importing it into a new project, comparing and merging items, refusing a bad blueprint,
 * the issues log with the Scrubber's clean copy, and dashboard links in a built workbook. Several
 * tests change process-wide state, such as MainScreen.Instance, UIGlobals.SuppressAlerts and the
 * stored template location. They put it back in finally blocks so later tests see it unchanged.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ComponentSuggester;
using FenbeRo;
using ModelMaker.Commands;
using ModelMaker.Models;
using UINext.Compatibility;
using Xunit;

namespace ModelMaker.Tests
{
	/// <summary>Jobs 9 and 10: components, compare and merge, blueprint, issues log, Scrubber, dashboards.</summary>
	public class ComponentsAndCompareTests
	{
		/// <summary>The small model, with its report once (NodeFactory.Report adds no report: SmallModel adds it).</summary>
		private static Project model()
		{
			Project project = SmallModel.Build();
			// If the last two reports are the same object, the duplicate is removed so the model
			// holds the report once.
			if (project.Reports.Count > 1 && project.Reports[project.Reports.Count - 1] == project.Reports[project.Reports.Count - 2])
				project.Reports.RemoveAt(project.Reports.Count - 1);
			return project;
		}

		/// <summary>
		/// Creates a top-level group with the given name and moves each named item into it.
		/// </summary>
		private static IGroupNode section(Project project, string name, params string[] items)
		{
			IGroupNode group = project.NodeFactory.GroupNode(project);
			group.Name = name;
			project.TopLevelNodes.Add(group);
			foreach (string item in items)
				SmallModel.Item(project, item).MoveToGroup(group);
			return group;
		}

		[Fact]
		public void SectionExportedAsComponentIsIndexedAndImportedIntoAnotherModel()
		{
			// Export: the section "Sales" of the small model, through the ribbon's Exporter.
			Project source = model();
			IGroupNode sales = section(source, "Sales", "Revenue");
			source.Selection.DeselectAllItems(false);
			sales.Selected = true;
			var handler = new ProjectReportHandler();
			handler.SetProject(source, false);
			string temp = Path.GetTempPath();
			// The exporter's output is found by listing the temp folder's .tmp files before and
			// after the export and taking the one new, non-empty file.
			var before = new HashSet<string>(Directory.GetFiles(temp, "*.tmp"));
			new Exporter(source, handler, ModelMakerOptions.Instance, new List<string>()).Execute("Sales from price and volume");
			string saved = Directory.GetFiles(temp, "*.tmp").Single(f => !before.Contains(f) && new FileInfo(f).Length > 0);

			// Index: the component library holds it under the name of its calculated item.
			string library = Path.Combine(temp, Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(library);
			// The index is built from the files in a fresh folder, where the export is stored
			// under the name Sales with the .obc extension.
			File.Move(saved, Path.Combine(library, "Sales.obc"));
			ComponentMenuHandler.CreateComponentIndex(new DirectoryInfo(library));
			// A lower-case search finds the component by the name of its calculated item, Revenue.
			IComponentLibraryItem item = ComponentMenuHandler.ComponentIndex.Suggest("revenue").Single();
			Assert.Equal("Sales from price and volume", item.Description);

			// Import: the library item asks the open model to load it; the main screen imports it.
			Project target = new Project(NodeFactory.Instance);
			target.EnsurePredefinedNodes();
			target.Reset(true);
			SmallModel.Variable(target, "Price", "12", "$/unit");
			SmallModel.Variable(target, "Volume", "1, 2, 3, 4", "unit/year");
			handler.SetProject(target, false);
			// The import goes through MainScreen.Instance, so the test points it at a screen on
			// the target and clears it in finally whatever happens.
			MainScreen.Instance = SmallModel.Screen(target, handler);
			try
			{
				item.RunOnClick(target).Execute(null);
			}
			finally
			{
				MainScreen.Instance = null;
			}

			IEquationNode revenue = SmallModel.Item(target, "Revenue");
			Assert.Equal("Sales", revenue.Group.Name);
			// With time and standard items left out, only Price, Revenue and Volume remain, so
			// Revenue was added without a second Price or Volume.
			Assert.Equal(new[] { "Price", "Revenue", "Volume" }, target.EquationNodes().Where(n => !n.IsBuiltInTimeNode && n.StandardName == StandardNameEnum.None).Select(n => n.Name).OrderBy(n => n));
		}

		[Fact]
		public void ComparedProjectsCountTheChangedAddedAndDeletedItems()
		{
			Project original = model();
			Project changed = model();
			SmallModel.Item(changed, "Revenue").EquationLocal = "[Price] * [Volume] * 2";
			SmallModel.Variable(changed, "Costs", "5", "$/year");
			var originalParser = new NativeParser(original);
			var changedParser = new NativeParser(changed);
			// Both projects are parsed before comparing; the changed model has one formula edited
			// and one variable added.
			originalParser.ParseFile(true);
			changedParser.ParseFile(true);
			var compare = new CompareModels();

			compare.Compare(originalParser, changedParser);

			Dictionary<string, object> report = compare.GetReportProperties();
			Assert.Equal(1, report["VariablesWithModifiedFormula"]);
			Assert.Equal(1, report["AddedVariables"]);
			Assert.Equal(0, report["DeletedVariables"]);
		}

		[Fact]
		public void MergeKeepsOneItemAndRefusesABalanceWithACalculation()
		{
			Project project = SmallModel.Build();
			IEquationNode unitPrice = SmallModel.Variable(project, "Unit Price", "", "$/unit");
			SmallModel.Item(project, "Revenue").EquationLocal = "[Unit Price] * [Volume]";
			var helper = new MergeHelper();
			string why = "";

			// Merging the empty Unit Price into Price keeps Price with its value 10 and rewrites
			// Revenue's formula to refer to Price.
			IEquationNode kept = helper.DoMerge(unitPrice, SmallModel.Item(project, "Price"), ref why);

			// The placeholder goes; the formulas that used it now use the input.
			Assert.Equal("Price", kept.Name);
			Assert.Equal("10", kept.EquationLocal);
			Assert.Equal("[Price] * [Volume]", SmallModel.Item(project, "Revenue").EquationLocal);
			Assert.DoesNotContain(project.EquationNodes(), n => n.Name == "Unit Price");
			// A balance cannot be merged with a calculated item: DoMerge returns null and sets the
			// reason through the ref parameter.
			Assert.Null(helper.DoMerge(SmallModel.Item(project, "Cash"), SmallModel.Item(project, "Revenue"), ref why));
			Assert.Equal("Cash is a balance but Revenue is not, and so they cannot be merged", why);
		}

		[Fact]
		public void MergedBalancesKeepTheOpeningItemHandedToTheKeptBalance()
		{
			Project project = SmallModel.Build();
			IStockNode cash = (IStockNode)SmallModel.Item(project, "Cash");
			IStockNode bank = project.AddNewBalance();
			bank.Name = "Bank";
			bank.InitialOpeningVariable = SmallModel.Variable(project, "Bank start", "50", "$");
			bank.EquationLocal = "IF([Period number] = 1, [Bank start], BEG()) + [Revenue]";
			var helper = new MergeHelper();
			// The handler replaces the choices with arguments naming Cash, so the merge keeps
			// Cash.
			helper.FormulaChoiceRequired += (IEquationNode a, IEquationNode b, ref MergeEventArgs choices) =>
				choices = new MergeEventArgs(false, "Cash", cash);
			string why = "";

			Assert.Same(cash, helper.DoMerge(cash, bank, ref why));

			// Cash takes over Bank's opening item, and that item stays in the project.
			Assert.Equal("Bank start", cash.InitialOpeningVariable.Name);
			Assert.Contains(cash.InitialOpeningVariable, project.EquationNodes());
		}

		private static LineItem lineItem(string label) => new LineItem("", new List<string>(), label, label, new Dictionary<string, string>(), "$", false);

		[Fact]
		public void BlueprintWithDuplicateLineItemsIsRefusedBeforeAnythingChanges()
		{
			// Alerts are switched on so the test can check that the refused blueprint leaves the
			// flag as it was.
			UIGlobals.SuppressAlerts = false;
			var setup = new SetupParameters("USD", null, new DateTime(2024, 1, 1), "Demo", 4, "", timeStep.Year, "Base", "Demo.xlsx", null);
			// The two labels differ only in case and surrounding spaces, and they still count as
			// duplicates.
			var items = new List<LineItem> { lineItem("Revenue"), lineItem(" revenue ") };
			var blueprint = new ModelBlueprintv2(items, new List<Output>(), setup);

			try
			{
				// Execute throws InvalidOperationException on the duplicate names instead of
				// building the model.
				var ex = Assert.Throws<InvalidOperationException>(() => new MakeModelCommand(new NetOffice.ExcelApi.Application()).Execute(blueprint));

				Assert.Equal("Duplicate line item names", ex.Message);
				Assert.False(UIGlobals.SuppressAlerts);
			}
			finally
			{
				// Later tests run with alerts suppressed (an alert or WPF dialog would wait for a click).
				UIGlobals.SuppressAlerts = true;
			}
		}

		[Fact]
		public void IssuesLogIsFoundByItsNameAndScrubberSavesACleanCopy()
		{
			string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(folder);
			string path = Path.Combine(folder, "Model.xlsx");
			var xl = new NetOffice.ExcelApi.Application();
			try
			{
				var book = xl.Workbooks.Add();
				book.SaveAs(path);
				book.Close(false);
				// The workbook is saved and closed first so the custom XML can be written into the
				// file, then the file is reopened.
				var writer = new CustomXMLStorerAndRetriever(path) { RawNativeSourceModelDefn = "{}" };
				writer.WriteToCustomXML(new FilePointer(path));
				book = xl.Workbooks.Open(path);
				// Without an Issues sheet no log is found, and AddIssuesLog, given a new blank
				// workbook as its second argument, returns false.
				Assert.Null(Issues.IssueHandler.GetIssuesLog(book));
				Assert.False(Issues.IssueHandler.AddIssuesLog(book, xl.Workbooks.Add()));
				var log = (NetOffice.ExcelApi.Worksheet)book.Worksheets.Add();
				log.Name = "Issues";
				log.Range("B3").Value = "Index";
				// The log is found through the workbook name obxIssuesLog, which points at B3 of
				// the Issues sheet.
				book.Names.Add("obxIssuesLog", "='Issues'!$B$3");
				((NetOffice.ExcelApi.Worksheet)book.Worksheets[2]).Activate();

				// Another sheet is active beforehand, so switching to the log shows up in
				// ActiveSheet.
				Issues.IssueHandler.FlipToIssuesLog(book);

				Assert.Equal("Issues", ((NetOffice.ExcelApi.Worksheet)book.ActiveSheet).Name);
				Assert.NotNull(Scrubber.CalmeToXMLPart(book));

				// RemoveAll writes a copy with the suffix clean next to the original; the copy has
				// no custom XML part but keeps the issues log.
				Assert.True(new Scrubber(book).RemoveAll());

				var clean = xl.Workbooks.Open(Path.Combine(folder, "Model clean.xlsx"));
				Assert.Null(Scrubber.CalmeToXMLPart(clean));
				Assert.Equal("Index", Issues.IssueHandler.GetIssuesLog(clean).Value);
			}
			finally
			{
				xl.Quit();
				Directory.Delete(folder, true);
			}
		}

		[Fact]
		public void DashboardCellsOfTheRealProjectAreLinkedToItsItems()
		{
			// A template whose dashboard sheet asks for model values: the workbook built from it links them.
			string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(folder);
			string template = Path.Combine(folder, "Dashboard template.xlsx");
			// The template is based on the configured template with a Dashboard sheet moved to the
			// front; A1 asks for an item the model has, and A2 asks for one it lacks.
			var book = SpreadsheetGear.Factory.GetWorkbook(ModelMakerOptions.ExcelTemplateLocation);
			var sheet = (SpreadsheetGear.IWorksheet)book.Worksheets.Add();
			sheet.Name = "Dashboard";
			sheet.MoveBefore(book.Worksheets[0]);
			sheet.Cells["A1"].Formula = "=OBXVALUES(\"Revenue\")*2";
			sheet.Cells["A2"].Formula = "=OBXVALUES(\"Missing\")";
			book.SaveAs(template, SpreadsheetGear.FileFormat.OpenXMLWorkbook);
			// The template's place is a stored setting: it is put back as it was.
			string stored = Microsoft.VisualBasic.Interaction.GetSetting("ModelMaker", "Options", "ExcelTemplateLocation");
			ModelMakerOptions.ExcelTemplateLocation = template;
			try
			{
				HeadlessBuildResult result = HeadlessWorkbookBuilder.BuildWorkbook(model(), Path.Combine(folder, "Model.xlsx"), false);

				Assert.Null(result.FailureReason);
				var built = SpreadsheetGear.Factory.GetWorkbook(result.WorkbookPath).Worksheets["Dashboard"];
				// The OBXVALUES call for the known item becomes a reference to its name, and the
				// rest of the formula is kept; the call for the unknown item is left unchanged.
				Assert.Equal("=Revenue*2", built.Cells["A1"].Formula);
				Assert.Equal("=OBXVALUES(\"Missing\")", built.Cells["A2"].Formula);
			}
			finally
			{
				if (stored == "") { Microsoft.VisualBasic.Interaction.DeleteSetting("ModelMaker", "Options", "ExcelTemplateLocation"); }
				else { ModelMakerOptions.ExcelTemplateLocation = stored; }
				Directory.Delete(folder, true);
			}
		}

		[Fact]
		public void DashboardElementNamesIgnoreCase()
		{
			Project project = model();
			var region = new MMDimension("Region", new MMElements(new[] { new MMElement("North"), new MMElement("South") }));
			project.Dimensions.Add(region);
			IEquationNode revenue = SmallModel.Item(project, "Revenue");
			revenue.Dimensions.Add(region);

			// Element lookup ignores case: the parenthesised lower-case south yields the South
			// element.
			Assert.Equal("South", MMElements.FromString(revenue, "(south)").ToString());
		}
	}
}
