/*
 * Checks the tagged text that the formula-copy command produces for items and reports, including
 * an arrayed series input, and the undo and redo of a rename on the sample model.
 */
using System.Linq;
using Commands;
using FenbeRo;
using ModelMaker;
using Xunit;

namespace ModelMaker.Tests
{
	public class CopyAndUndoTests
	{
		[Fact]
		public void FormulasAndReportsAreCopiedAsTaggedText()
		{
			var project = SmallModel.Build();
			var copy = new CopyFormulasCommand(project);

			Assert.StartsWith("<f> [Revenue] = [Price] * [Volume]", copy.ItemText(SmallModel.Item(project, "Revenue")));
			Assert.StartsWith("<i> [Price] = 10", copy.ItemText(SmallModel.Item(project, "Price")));
			Assert.Contains("<s>Revenue report</s>", copy.ReportText(project.Reports.Single(r => r.Title == "Revenue report")));
			string all = copy.GenerateText();
			// In the whole text, the item formulas come before the reports.
			Assert.True(all.IndexOf("[Revenue] = ") < all.IndexOf("<s>Revenue report</s>"));
		}

		[Fact]
		public void ASeriesInputPutOnAnArrayIsCopiedWithItsValues()
		{
			var project = SmallModel.Build();
			var price = SmallModel.Item(project, "Price");
			// The four values make Price a series input; once Region is added, its text carries
			// the array tag followed by the values joined by commas.
			price.AddMultipleInputValues(null, new object[] { 10d, 11d, 12d, 13d });
			var region = new MMDimension("Region", new MMElements(new[] { new MMElement("North"), new MMElement("South") }));
			project.Dimensions.Add(region);
			price.Dimensions.Add(region);

			Assert.StartsWith("<i> [Price]<a>Region</a> = 10,11,12,13", new CopyFormulasCommand(project).ItemText(price));
		}

		[Fact]
		public void AnEditIsUndoneAndRedone()
		{
			var revenue = SmallModel.Item(SmallModel.Build(), "Revenue");
			// The history is cleared after the model is built, so the first Undo takes back the
			// rename and not a build step.
			UndoManager.Instance.Clear();

			revenue.Name = "Sales";
			UndoManager.Instance.Undo();
			Assert.Equal("Revenue", revenue.Name);
			UndoManager.Instance.Redo();
			Assert.Equal("Sales", revenue.Name);
		}
	}
}
