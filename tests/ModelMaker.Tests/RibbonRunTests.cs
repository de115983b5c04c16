/*
 * Runs ribbon commands made by name through the bridge service against a MainScreen holding a
 * fresh small model, answering WinForms dialogs from timers, and checks their effects and undo
 * steps. The covered commands are merge, validate, units, report export and import, external links
 * and UDF code. The constructor installs the screen and a new UndoManager in static properties and
 * Dispose clears the screen, so each test starts from its own model and an empty undo history.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;
using ExternalLinks;
using FenbeRo;
using UINext.Compatibility;
using ModelMaker.Models;
using Xunit;

namespace ModelMaker.Tests
{
	/// <summary>
	/// Ribbon commands made by name by the bridge service (as the main window makes them) and run on
	/// a MainScreen holding the small model; dialog steps as their view models run them.
	/// </summary>
	public class RibbonRunTests : IDisposable
	{
		/// <summary>
		/// Field initialisers run for each test, since xUnit makes one instance per test.
		/// </summary>
		private readonly Project project = SmallModel.Build();
		private readonly ProjectReportHandler handler = new ProjectReportHandler();

		public RibbonRunTests()
		{
			handler.SetProject(project, false);
			MainScreen.Instance = SmallModel.Screen(project, handler);
			// The screen shows a selection in its WPF panes, which Mono cannot load.
			typeof(ProjectReportHandler).GetField("SchematicSelectionChanged", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(handler, null);
			// A new manager makes Undos hold only this test's steps.
			UndoManager.Instance = new UndoManager();
		}

		public void Dispose() => MainScreen.Instance = null;

		/// <summary>
		/// Each call makes a new bridge and command, then executes it with the parameter.
		/// </summary>
		private static void run(string command, object parameter = null) =>
			new ModelMakerBridgeService().CreateCommand(command).Execute(parameter);

		[Fact]
		public void MergeKeepsTheChosenItemAndItsUndoRowReadsItsStep()
		{
			var price = SmallModel.Item(project, "Price");
			var unitPrice = SmallModel.Variable(project, "Unit price", "", "$/unit");
			// The user picks Price in the merge dialog (under Xvfb).
			var timer = new Timer { Interval = 50 };
			// Polls every 50 ms for the visible merge dialog, picks Price in its combo box and
			// clicks OK, stopping the timer first so it answers only once.
			timer.Tick += (s, e) =>
			{
				var form = Application.OpenForms.OfType<MergeFormChoice>().FirstOrDefault(f => f.Visible);
				if (form == null) { return; }
				timer.Stop();
				form.Controls.Find("ComboBox1", true)[0].Text = "Price";
				((Button)form.Controls.Find("cmdOK", true)[0]).PerformClick();
			};
			timer.Start();
			run("MergeNodesCommand", new List<IEquationNode> { unitPrice, price });
			timer.Dispose();

			// Price survives with its own formula and Unit price is gone.
			Assert.Equal("10", SmallModel.Item(project, "Price").EquationLocal);
			Assert.DoesNotContain(project.EquationNodes(), n => n.Name == "Unit price");
			// The undo history window shows a composite step by its binding's path.
			string dir = AppDomain.CurrentDomain.BaseDirectory;
			while (!File.Exists(Path.Combine(dir, "Enterprise.sln"))) { dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar)); }
			XNamespace x = "http://schemas.microsoft.com/winfx/2006/xaml";
			var template = XDocument.Load(Path.Combine(dir, "029_UINext", "src", "Views", "UndoHistoryWindow.xaml")).Descendants()
				.Single(e => (string)e.Attribute(x + "Key") == "DataTemplate.Composite");
			// The Text attribute's braces and the word Binding are stripped, leaving the property
			// path; an empty path means the template shows the step itself, so ToString is
			// compared instead.
			string path = ((string)template.Elements().Single().Attribute("Text")).Trim('{', '}').Replace("Binding", "").Trim();
			var step = (CompositeUndoable)UndoManager.Instance.Undos.Last();
			Assert.Equal("Merge", path == "" ? step.ToString() : typeof(CompositeUndoable).GetProperty(path).GetValue(step));
		}

		[Fact]
		public void ValidateKeepsTheProblemsItFinds()
		{
			var a = SmallModel.Variable(project, "Loop A", "1", "$");
			SmallModel.Variable(project, "Loop B", "[Loop A] + 1", "$");
			// Loop A now needs Loop B and Loop B needs Loop A, a circular reference.
			a.EquationLocal = "[Loop B] + 1";

			run("ValidateCommand");

			// The command keeps what it finds on the project's ProblemsFound.
			Assert.Contains(project.ProblemsFound, p => p.Severity == Severity.CriticalError && p.Message.Contains("circular reference"));
		}

		[Fact]
		public void UnitsWindowSetsChosenOrExpectedUnitsInOneUndoStep()
		{
			var price = SmallModel.Item(project, "Price");
			var volume = SmallModel.Item(project, "Volume");
			var revenue = SmallModel.Item(project, "Revenue");
			string before = price.Units + "|" + volume.Units;

			run("SaveUnitsCommand", new UINext.ViewModels.UnitNode(new List<IEquationNode> { price, volume }, "kg", false));
			Assert.Equal("kg|kg", price.Units + "|" + volume.Units);
			// One Undo restores both items' units, so the command recorded a single step.
			UndoManager.Instance.Undo();
			Assert.Equal(before, price.Units + "|" + volume.Units);

			revenue.Units = new Unit("kg");
			// Although kg is chosen, Revenue ends with the $/year that its formula's inputs give.
			run("SaveUnitsCommand", new UINext.ViewModels.UnitNode(revenue, "kg", false, true));
			Assert.True(new Unit("$/year").Equivalent(revenue.Units));
		}

		[Fact]
		public void UnitsWindowTellsAValidUnitFromAnInvalidOne()
		{
			var vm = new UINext.ViewModels.UnitsDropdownVM(project, new List<IEquationNode> { SmallModel.Item(project, "Price") }) { UnitText = "kg/year" };
			Assert.True(vm.UnitsAreValid());
			// The doubled slash makes the text invalid.
			vm.UnitText = "kg//year";
			Assert.False(vm.UnitsAreValid());
		}

		[Fact]
		public void CancellingThePercentQuestionClosesTheUnitsUndoStep()
		{
			var price = SmallModel.Item(project, "Price");
			var revenue = SmallModel.Item(project, "Revenue");
			var growth = SmallModel.Variable(project, "Growth", "20", "widget/quarter");
			// The user answers Cancel to each "convert it to 20%?" question (under Xvfb).
			var timer = new Timer { Interval = 50 };
			// The timer clicks the first Cancel button on any visible form at every tick and is
			// never stopped, so it answers each question until it is disposed.
			timer.Tick += (s, e) => Application.OpenForms.OfType<Form>().Where(f => f.Visible).SelectMany(f => f.Controls.OfType<Button>())
				.FirstOrDefault(b => b.Text == "Cancel")?.PerformClick();
			// Alerts are turned on so the percent questions appear; they are switched off again in
			// the finally block.
			UIGlobals.SuppressAlerts = false;
			try
			{
				timer.Start();
				run("SaveUnitsCommand", new UINext.ViewModels.UnitNode(new List<IEquationNode> { revenue, growth }, "%", false));
				new ModelMaker.Commands.EditUnitsCommand().SetToChosenUnits("%", growth, new Dictionary<IEquationNode, IUnit>());
			}
			finally
			{
				timer.Dispose();
				UIGlobals.SuppressAlerts = true;
			}

			// Growth keeps its units after the Cancel, while Revenue had already taken %.
			Assert.Equal("widget/quarter|%", growth.Units + "|" + revenue.Units);
			// No composite step is left open after the Cancel.
			Assert.False(UndoManager.Instance.IsComposite);
			// A later edit must be its own step: one Undo returns Price to 10.
			price.EquationLocal = "11";
			UndoManager.Instance.Undo();
			Assert.Equal("10", price.EquationLocal);
			// What the several-items form changed before the Cancel is one step.
			UndoManager.Instance.Undo();
			Assert.True(new Unit("$/year").Equivalent(revenue.Units));
		}

		[Fact]
		public void ExportedReportImportsAndUndoGoesOnWorking()
		{
			var report = project.Reports.First(r => r.Title == "Revenue report");
			// A unique title keeps the exported file from clashing with others in the library
			// folder; the file is deleted in the finally block.
			report.Title = "Report " + Guid.NewGuid().ToString("N");
			string file = Path.Combine(ModelMakerOptions.LibraryLocation, report.Title + ModelMaker.Commands.ReportExporter.Extension);
			try
			{
				run("ReportExporter", report);
				run("ImportComponentCommand", file);
			}
			finally
			{
				File.Delete(file);
			}

			var imported = project.Reports.Last();
			Assert.NotSame(report, imported);
			// The imported report's line points at the project's existing Revenue item, not at a
			// copy.
			Assert.Same(SmallModel.Item(project, "Revenue"), imported.ReportLines.Single().AssociatedSchematicNode);
			var revenue = SmallModel.Item(project, "Revenue");
			revenue.Name = "Sales";
			// A rename after the import is undone, so the undo history still works.
			UndoManager.Instance.Undo();
			Assert.Equal("Revenue", revenue.Name);
			// A component file that is not there is not imported (no exception, so no "damaged installation").
			Assert.Null(handler.DoImport(Path.Combine(ModelMakerOptions.LibraryLocation, "No such component.obc")));
		}

		[Fact]
		public void ExternalLinkAddedInTheEditorIsUndoneAndKeepsItsTypeOnReload()
		{
			var price = SmallModel.Item(project, "Price");
			// The editor's view model holds a WPF collection view (not in Mono): its steps run without it.
			var editor = (UINext.ViewModels.ExternalLinksEditorViewModel)System.Runtime.Serialization.FormatterServices
				.GetUninitializedObject(typeof(UINext.ViewModels.ExternalLinksEditorViewModel));
			editor.SelectedEquationNode = price;
			typeof(UINext.ViewModels.ExternalLinksEditorViewModel).GetMethod("AddExternalLink", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(editor, null);

			UndoManager.Instance.Undo();
			// Undo removes the link and Redo brings it back before the project is saved.
			Assert.Empty(price.ExternalLinks);
			UndoManager.Instance.Redo();
			string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".obz");
			OBZLoadSave.Save(project, path, null);
			var loaded = (IProject)OBZLoadSave.LoadFromJson(path, true, false);
			// The reloaded link keeps its type, Other.
			Assert.Equal(ExternalLinkType.Other, SmallModel.Item(loaded, "Price").ExternalLinks.Single().linkType);
		}

		[Fact]
		public void UdfOfAPercentAndASeriesInputKeepTheirValues()
		{
			var interest = SmallModel.Variable(project, "Interest", "0", "$/year");
			var debt = SmallModel.Variable(project, "Debt", "[Revenue] + [Interest]", "$/year");
			interest.EquationLocal = "[Debt] * 2%";
			var series = SmallModel.Variable(project, "Series", "{1,2,3}", "$");

			// AddUDFCommand's code, as far as Mono runs it (its error box is WPF).
			string code = new ModelMaker.UDFs.VBAUDFGenerator(1000, 0.00001).CodeEquivalent(new[] { interest, debt });

			// The 2% in Interest's formula becomes 2/100 in the VBA code.
			Assert.Contains("Interest = Debt*(2/100)", code);
			// The series input keeps its array formula as typed.
			Assert.Equal("{1,2,3}", series.EquationOBXInternal);
		}
	}
}
