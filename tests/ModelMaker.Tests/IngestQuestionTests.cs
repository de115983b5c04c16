/*
 * Builds a worksheet block in which Revenue multiplies Volume by a row that has units but no name,
 * then ingests it as an edited block. The ingest asks the user to name that row; a WinForms timer
 * answers the modal box with Wage and keeps the text it showed. The stored Revenue formula and the
 * question text are then checked.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using FenbeRo;
using SpreadsheetGear;
using UINext.Compatibility;
using Xunit;

namespace ModelMaker.Tests
{
	public class IngestQuestionTests
	{
		[Fact]
		public void FormulaOnAnUnlabelledRowAsksTheUserForItsName()
		{
			// A changed block as ExcelEditor ingests it: Revenue = (a row without a label) x Volume; the user names the row.
			var o = ModelMakerOptions.Instance;
			// The option rows and columns are 1-based while SpreadsheetGear cells are 0-based,
			// hence the subtractions.
			int r = o.FirstInputFunctionRow - 1, name = o.InputNameColumn - 1, units = o.InputUnitsColumn - 1, t = o.FirstTimeColumn - 1;
			IWorksheet s = Factory.GetWorkbook().Worksheets[0];
			s.Name = "Calcs";
			s.Cells[r, name].Value = "Volume"; s.Cells[r, units].Value = "unit/year";
			s.Cells[r + 1, units].Value = "$/unit";
			for (int p = 0; p < 4; p++) { s.Cells[r, t + p].Value = 3 + p; s.Cells[r + 1, t + p].Value = 100; }
			s.Cells[r + 2, name].Value = "Revenue"; s.Cells[r + 2, units].Value = "$/year";
			// Relative A1 addresses make each of the four time cells multiply the two cells in its
			// own column.
			s.Cells[r + 2, t, r + 2, t + 3].Formula = "=" + s.Cells[r + 1, t].GetAddress(false, false, ReferenceStyle.A1, false) + "*" + s.Cells[r, t].GetAddress(false, false, ReferenceStyle.A1, false);
			var block = new RangeEither(s.Cells[r, 0, r + 2, t + 3]);
			var project = SmallModel.Build();
			var handler = new ProjectReportHandler();
			handler.SetProject(project, false);
			// Row names are cleared and read again from the block's sheet so that Volume and
			// Revenue are known before the ingest runs.
			RowNameReader.Reset();
			RowNameReader.ProcessNamesAndUnitsForBlock(block.Worksheet.TopLeftToLastCell(true), o.InputNameColumn, o.InputUnitsColumn, o.FirstTimeColumn);

			string asked = null;
			var timer = new Timer { Interval = 50 };
			// Every 50 ms on the UI thread the timer looks for a visible form; it stops at the
			// first one, records its controls' text, types Wage and clicks OK.
			timer.Tick += (sender, e) =>
			{
				var box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible);
				if (box == null) { return; }
				timer.Stop();
				asked = string.Join(" ", box.Controls.Cast<Control>().Select(c => c.Text));
				box.Controls.OfType<TextBox>().Single().Text = "Wage";
				box.Controls.OfType<Button>().Single(b => b.Text == "OK").PerformClick();
			};
			timer.Start();
			try { Assert.True(IngestorManager.IngestUserModifications(block, o, project, handler)); }
			finally { timer.Dispose(); }

			// The unlabelled row now appears in Revenue's formula under the name the user gave it.
			Assert.Equal("[Wage]*[Volume]", SmallModel.Item(project, "Revenue").EquationOBXInternal);
			Assert.Contains("is used, but has no label", asked);
		}
	}
}
