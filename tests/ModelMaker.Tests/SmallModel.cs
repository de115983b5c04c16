using System;
using System.Linq;
using FenbeRo;
using ModelMaker;
using ModelMaker.Models;

namespace ModelMaker.Tests
{
	/// <summary>
	/// The model the tests share, built through the program's own classes: yearly, four periods from
	/// 2024, volume = period number + 1, revenue = price x volume, and cash, a balance whose first period opens at 100 with revenue flowing in.
	/// Hand-checked: volume 2, 3, 4, 5; revenue 20, 30, 40, 50; cash closes at 120, 150, 190, 240.
	/// </summary>
	internal static class SmallModel
	{
		internal static Project Build()
		{
			UIGlobals.SuppressAlerts = true;
			var project = new Project(NodeFactory.Instance);
			project.EnsurePredefinedNodes();
			project.Reset(true);
			DiagramValidator.ValidateStandardTimeItems(project, null, true, false);
			ITimeNode time = project.TimeNode(TimeAxis.Primary);
			time.TimeStep = timeStep.Year;
			time.StartDate = new DateTime(2024, 1, 1);
			time.NumberOfPeriods = 4;

			Variable(project, "Price", "10", "$/unit");
			Variable(project, "Volume", "[Period number] + 1", "unit/year");
			Variable(project, "Revenue", "[Price] * [Volume]", "$/year");
			IStockNode cash = project.AddNewBalance();
			cash.Name = "Cash";
			cash.Units = new Unit("$");
			cash.InitialOpeningVariable = Variable(project, "Opening Cash", "100", "$");
			cash.EquationLocal = "IF([Period number] = 1, [Opening Cash], BEG()) + [Revenue]";

			IReport report = project.NodeFactory.Report(project);
			project.Reports.Add(report);
			report.Title = "Revenue report";
			report.AddLine(project.NodeFactory.ReportLine(Item(project, "Revenue"), report));
			return project;
		}

		internal static IEquationNode Variable(IProject project, string name, string formula, string units)
		{
			IEquationNode node = project.AddNewVariable();
			node.Name = name;
			node.EquationLocal = formula;
			node.Units = new Unit(units);
			return node;
		}

		internal static IEquationNode Item(IProject project, string name) =>
			project.EquationNodes().Single(n => n.Name == name);

		/// <summary>
		/// The main screen for a project. MainScreen holds a WPF host (no WPF under Mono): it is taken
		/// without its controls, given the project and the report handler its Reset would give it.
		/// </summary>
		internal static MainScreen Screen(IProject project, UINext.Compatibility.ISchematicReportHandler handler)
		{
			var screen = (MainScreen)System.Runtime.Serialization.FormatterServices.GetUninitializedObject(typeof(MainScreen));
			screen.Project = project;
			typeof(MainScreen).GetProperty("_schematicReportHandler", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
				.SetValue(screen, handler);
			return screen;
		}
	}
}
