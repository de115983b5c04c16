/*
 * Checks that the bridge service creates every command that the main window's view model asks for
 * by name, reading those names from the view model's source. The other tests build escalation
 * indexes and discount factors from template libraries with the factor factory. They check item
 * names and rate text, the escalation frequency of a quarterly index, and that fractional rates
 * keep a decimal point in a comma-decimal culture.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using FenbeRo;
using Xunit;

namespace ModelMaker.Tests
{
	/// <summary>The ribbon's commands, made by name by the bridge service, and the factors the ribbon adds.</summary>
	public class RibbonCommandTests
	{
		[Fact]
		public void EveryCommandTheMainWindowAsksForIsMade()
		{
			string dir = AppDomain.CurrentDomain.BaseDirectory;
			// Walks up from the output folder until it finds the solution file, then reads the
			// view model's source from there.
			while (!File.Exists(Path.Combine(dir, "Enterprise.sln"))) { dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar)); }
			string window = File.ReadAllText(Path.Combine(dir, "029_UINext", "src", "ViewModels", "MainWindowViewModel.cs"));
			// Group 1 captures the command name and group 2 an optional ", this"; requiring more
			// than 70 matches keeps the test from passing if the pattern finds nothing.
			var asked = Regex.Matches(window, @"CreateCommand\s*\(\s*""(\w+)""\s*(, this)?\)").Cast<Match>().ToList();
			Assert.True(asked.Count > 70);

			AppContainer.InitApplicationServiceProvider(true);
			var bridge = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>();
			foreach (Match name in asked)
			{
				// The window hands itself to some commands.
				object[] args = name.Groups[2].Success ? new object[] { new object() } : new object[0];
				Assert.NotNull(bridge.CreateCommand(name.Groups[1].Value, args));
			}
			// An unknown name throws ArgumentException rather than returning null.
			Assert.Throws<ArgumentException>(() => bridge.CreateCommand("NoSuchCommand"));
		}

		[Fact]
		public void AnIndexAndADiscountFactorComeFromTheShippedTemplates()
		{
			var project = SmallModel.Build();
			var factory = new FactorFactory(ModelMakerOptions.LibraryLocation);

			var index = new EscalationDescription("Costs", project) { BaseDate = new DateTime(2024, 1, 1), FirstEscalationDate = new DateTime(2025, 1, 1), EscalationRate = 0.03 };
			IGroupNode indexGroup = factory.LoadEscalationOfType(index, project);
			Assert.Equal("Costs index", indexGroup.Name);
			Assert.Equal("Costs Escalation indexation factor", index.FactorNode.Name);
			// The rate 0.03 is written into the rate item as 3%.
			Assert.Equal("3%", SmallModel.Item(project, "Annual Costs Escalation Rate").EquationOBXInternal);

			var discount = new DiscountDescription("Project", new DateTime(2024, 1, 1), 0.1, PeriodBasis.BasisMid, project);
			IGroupNode discountGroup = factory.LoadDiscountOfType(discount, project);
			Assert.Equal("Project discount", discountGroup.Name);
			Assert.Equal("Discount factor Project", discount.FactorNode.Name);
			// The mid-period basis is written into the period-basis item as -1.
			Assert.Equal("-1", SmallModel.Item(project, "Period basis Project").EquationOBXInternal);
			// The factor's formula names the model's own period end, not a copy of it.
			Assert.Contains("[Model period end]", discount.FactorNode.EquationOBXInternal);
			// The group has four children, and the project still holds exactly one Model period
			// end, so the template adds none of its own.
			Assert.Equal(4, discountGroup.Children.Count);
			Assert.Single(project.EquationNodes(), n => n.Name == "Model period end");
		}

		[Fact]
		public void AQuarterlyIndexIsGivenFourEscalationsAYear()
		{
			// A template whose index group has a frequency input (the shipped ones escalate smoothly).
			string flags = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "Flags");
			Directory.CreateDirectory(flags);
			IProject template = ModelMaker.Models.Project.Load(Path.Combine(ModelMakerOptions.LibraryLocation, "Flags", "escalation start period.obc"), false, false);
			SmallModel.Variable(template, "%1 Escalation Frequency", "1", "").MoveToGroup(template.Nodes.OfType<IGroupNode>().First());
			OBZLoadSave.Save(template, Path.Combine(flags, "escalation start period.obc"), null);

			var project = SmallModel.Build();
			new FactorFactory(Path.GetDirectoryName(flags)).LoadEscalationOfType(new EscalationDescription("Costs", project) { BaseDate = new DateTime(2024, 1, 1), FirstEscalationDate = new DateTime(2025, 1, 1), EscalationRate = 0.03, EscalationFrequency = timeStep.Quarter }, project);
			// A quarterly frequency is written as 4 escalations a year, and the template's %1 is
			// replaced by Costs.
			Assert.Equal("4", SmallModel.Item(project, "Costs Escalation Frequency").EquationOBXInternal);
		}

		[Fact]
		public void AFractionalRateKeepsItsFractionInAnyCulture()
		{
			var project = SmallModel.Build();
			var factory = new FactorFactory(ModelMakerOptions.LibraryLocation);
			var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
			// de-DE writes 0.025 as 2,5; the assertions after the culture is restored require a
			// point in the stored rates.
			System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
			try
			{
				factory.LoadEscalationOfType(new EscalationDescription("Costs", project) { BaseDate = new DateTime(2024, 1, 1), FirstEscalationDate = new DateTime(2025, 1, 1), EscalationRate = 0.025 }, project);
				factory.LoadDiscountOfType(new DiscountDescription("Project", new DateTime(2024, 1, 1), 0.075, PeriodBasis.BasisMid, project), project);
			}
			finally
			{
				System.Threading.Thread.CurrentThread.CurrentCulture = culture;
			}
			Assert.Equal("2.5%", SmallModel.Item(project, "Annual Costs Escalation Rate").EquationOBXInternal);
			Assert.Equal("7.5%", SmallModel.Item(project, "Project Discount rate per year").EquationOBXInternal);
		}
	}
}
