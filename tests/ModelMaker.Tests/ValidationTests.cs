/*
 * Runs DiagramValidator.ValidateDiagram on small variations of SmallModel and checks both the
 * problems it lists and the repairs it makes to the model. Each test adds items to a fresh model,
 * sometimes through a JSON round-trip or by unlinking nodes, to reach states the program's editing
 * would not produce. All tests pass the same flags except one, which turns on the second flag and
 * suppresses auto-fix.
 */
using System.Collections.Generic;
using System.Linq;
using FenbeRo;
using Xunit;

namespace ModelMaker.Tests
{
	public class ValidationTests
	{
		[Fact]
		public void ValidatorListsAUnitMismatchAgainstItsItem()
		{
			var project = SmallModel.Build();
			// Price in $/unit plus Volume in unit/year gives a sum whose units disagree with each
			// other.
			var mixed = SmallModel.Variable(project, "Mixed", "[Price] + [Volume]", "$/unit");

			// Unused items are left out here (with alerts suppressed every item counts as used).
			List<IProblem> problems = new DiagramValidator().ValidateDiagram(project, null, ModelMakerOptions.Instance, false, false, false, true, false, false, false);

			Assert.False(mixed.UnitsValid);
			Assert.Contains(problems, p => ReferenceEquals(p.Where, mixed) && p.Check == "units");
			// Revenue multiplies the same two items, which is not a mismatch, so it must not be
			// listed.
			Assert.DoesNotContain(problems, p => ReferenceEquals(p.Where, SmallModel.Item(project, "Revenue")) && p.Check == "units");
		}

		[Fact]
		public void ValidatorListsACircularReference()
		{
			var project = SmallModel.Build();
			var a = SmallModel.Variable(project, "Loop A", "1", "$");
			SmallModel.Variable(project, "Loop B", "[Loop A] + 1", "$");
			// Loop A gets its real formula only after Loop B exists, closing the loop A to B to A.
			a.EquationLocal = "[Loop B] + 1";

			List<IProblem> problems = new DiagramValidator().ValidateDiagram(project, null, ModelMakerOptions.Instance, false, false, false, true, false, false, false);

			Assert.Contains(problems, p => p.Severity == Severity.CriticalError && p.Check == "references" && p.Message.Contains("circular reference"));
		}

		[Fact]
		public void ValidatorKeepsTheSecondTimelinesInputsWithAlertsSuppressed()
		{
			var project = SmallModel.Build();
			// A monthly second timeline is added next to the yearly primary one.
			project.Nodes.Add(new TimeNode { Axis = TimeAxis.Secondary, TimeStep = timeStep.Month, StartDate = new System.DateTime(2024, 1, 1), NumberOfPeriods = 12 });
			var monthly = SmallModel.Variable(project, "Monthly cost", "3", "$/month");
			monthly.NonPrimaryInput = true;

			new DiagramValidator().ValidateDiagram(project, null, ModelMakerOptions.Instance, false, false, false, true, false, false, false);

			// The item's NonPrimaryInput flag must still be set after validation.
			Assert.True(monthly.NonPrimaryInput);
		}

		[Fact]
		public void ValidatorKeepsOneOfTwoIdenticalPlaceholders()
		{
			// A stored model holding two placeholders of one name (a name can't be given twice in the program).
			var project = SmallModel.Build();
			SmallModel.Variable(project, "Fee", "5", "$");
			SmallModel.Variable(project, "Fee2", "5", "$");
			// The JSON text is edited so that Fee2 becomes Fee, and loading gives two items
			// sharing one name.
			var loaded = OBZLoadSave.FromJsonString(OBZLoadSave.ToJson(project).Replace("\"Fee2\"", "\"Fee\""), true);
			Assert.Equal(2, loaded.EquationNodes().Count(n => n.Name == "Fee"));

			new DiagramValidator().ValidateDiagram(loaded, null, ModelMakerOptions.Instance, false, false, false, true, false, false, false);

			// Validation leaves exactly one item named Fee.
			Assert.Single(loaded.EquationNodes(), n => n.Name == "Fee");
		}

		[Fact]
		public void ValidatorListsAnUnusedItemWithoutAsking()
		{
			var project = SmallModel.Build();
			var spare = SmallModel.Variable(project, "Spare", "5", "$");
			// As the headless programs run it: no dialog, an unused item is reported instead.
			bool autoFix = UIGlobals.SuppressAutoFix;
			// The old SuppressAutoFix value is kept and put back in finally, so later tests see it
			// unchanged.
			UIGlobals.SuppressAutoFix = true;
			try
			{
				// Unlike the other tests, this call passes true as its second flag.
				List<IProblem> problems = new DiagramValidator().ValidateDiagram(project, null, ModelMakerOptions.Instance, false, true, false, true, false, false, false);

				Assert.Contains(problems, p => ReferenceEquals(p.Where, spare) && p.Check == "unused");
				// Price is used by Revenue, so it is not reported as unused.
				Assert.DoesNotContain(problems, p => ReferenceEquals(p.Where, SmallModel.Item(project, "Price")) && p.Check == "unused");
			}
			finally
			{
				UIGlobals.SuppressAutoFix = autoFix;
			}
		}

		[Fact]
		public void ValidatorComparesOptimisationItemsWithNamesShorterThanTheSuffix()
		{
			var project = SmallModel.Build();
			project.MakeOptimisationGroupIfNeeded();
			var copy = SmallModel.Variable(project, "Cp", "[Price]", "$/unit");
			var paste = SmallModel.Variable(project, "Ps", "5", "$/unit");
			copy.MoveToGroup(project.OptimisationGroup);
			// Both items go into the optimisation group, and their two-letter names are shorter
			// than the suffix the comparison handles.
			paste.MoveToGroup(project.OptimisationGroup);

			List<IProblem> problems = new DiagramValidator().ValidateDiagram(project, null, ModelMakerOptions.Instance, false, false, false, true, false, false, false);

			Assert.Contains(problems, p => ReferenceEquals(p.Where, copy) && p.Message.EndsWith("The names don't match for Cp"));
		}

		[Fact]
		public void ValidatorPutsAnActualsItemWithNoParentIntoUnallocated()
		{
			var project = SmallModel.Build();
			IGroupNode sales = project.NodeFactory.GroupNode(project);
			sales.Name = "Sales";
			project.TopLevelNodes.Add(sales);
			var revenue = SmallModel.Item(project, "Revenue");
			revenue.MoveToGroup(sales);
			var actuals = SmallModel.Variable(project, "Revenue Actuals", "25", "$/year");
			revenue.EquationLocal = "[Revenue Actuals]([Price] * [Volume])";
			revenue.Actuals = actuals;
			// A stored model whose actuals item is in no group and not in the project.
			actuals.Group.Children.Remove(actuals);
			project.Nodes.Remove(actuals);
			actuals.Parent = null;

			new DiagramValidator().ValidateDiagram(project, null, ModelMakerOptions.Instance, false, false, false, true, false, false, false);

			Assert.Same(sales, revenue.Group);
			Assert.Contains(actuals, project.Nodes);
			// Revenue stays in Sales, while the orphaned actuals item is put back into the project
			// and placed in the unallocated group.
			Assert.Same(project.UnallocatedGroup, actuals.Group);
		}
	}
}
