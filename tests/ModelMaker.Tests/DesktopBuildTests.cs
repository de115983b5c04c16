/*
 * Builds the sample model into a workbook through the desktop ExcelMaker and compares it with the
 * headless build. It also checks the sheet tagging for a section named like a template sheet. Each
 * test reads the stored output file name (and the PowerBI option, where it is changed) first,
 * restores them in finally, quits Excel and deletes its temp folder. The outline helper reduces a
 * workbook to sheet names, END marker addresses and defined names, so two builds can be compared
 * as lists.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using FenbeRo;
using Xunit;

namespace ModelMaker.Tests
{
	public class DesktopBuildTests
	{
		[Fact]
		public void DesktopBuildGivesTheHeadlessBuildsWorkbook()
		{
			// The same model through bratelix's headless build and through the desktop program's
			// ExcelMaker (on the stand-in Excel), default options: the same sheets, END markers and
			// names; the desktop's PowerBI sheet (the headless build leaves it out) is made an Excel table.
			string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(folder);
			var options = ModelMakerOptions.Instance;
			string output = Microsoft.VisualBasic.Interaction.GetSetting("ModelMaker", "Options", "OutputFileName");
			bool powerBI = ModelMakerOptions.PowerBITable;
			var xl = new NetOffice.ExcelApi.Application();
			var ignore = new List<string>();
			try
			{
				string headless = Path.Combine(folder, "Headless.xlsx");
				// The headless build reports success through a null failure reason.
				Assert.Null(HeadlessWorkbookBuilder.BuildWorkbook(SmallModel.Build(), headless, false).FailureReason);
				var project = SmallModel.Build();
				// The start date is written as an OLE Automation date serial, truncated to whole
				// days.
				project.FindStandardNode(StandardNameEnum.StartDate, true, false).EquationOBXInternal = ((int)new DateTime(2024, 1, 1).ToOADate()).ToString();
				options.OutputFileName = Path.Combine(folder, "Desktop.xlsx");
				ModelMakerOptions.PowerBITable = true;
				NetOffice.ExcelApi.Workbook book;
				// ExcelMaker runs inside a FormulaConstancy scope taken from the project, and the
				// scope is disposed once the workbook is made.
				using (FormulaConstancy.Use(FormulaConstancy.InUseOrWorkOut(project)))
					book = new ExcelMaker(xl).MakeOrModifyExcel(project, true, options, null, ref ignore, null, true, false);

				var desktop = outline(book.FullName);
				Assert.Contains("sheet PowerBI", desktop);
				// Apart from the PowerBI sheet line, the desktop outline must match the headless
				// one line for line, in the same order.
				Assert.Equal(outline(headless), desktop.Where(l => l != "sheet PowerBI"));
				Assert.Contains("name Revenue =Unallocated!$K$19:$N$19", desktop);
				var pbi = (NetOffice.ExcelApi.Worksheet)book.Worksheets["PowerBI"];
				Assert.Equal("tbl_PowerBiSourceTable", pbi.ListObjects.Single().Name);
				Assert.Equal((int)MMSheetType.PowerBISheet, pbi.CustomProperties[1].Value);
			}
			finally
			{
				xl.Quit();
				ModelMakerOptions.PowerBITable = powerBI;
				if (output == "") { Microsoft.VisualBasic.Interaction.DeleteSetting("ModelMaker", "Options", "OutputFileName"); }
				else { options.OutputFileName = output; }
				Directory.Delete(folder, true);
			}
		}

		[Fact]
		public void ASectionNamedCalculationsKeepsItsGroupOnTheCalculationsSheet()
		{
			// The section's sheet takes over the template's name "Calculations" and is still tagged
			// with its group by the desktop build.
			string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(folder);
			var options = ModelMakerOptions.Instance;
			string output = Microsoft.VisualBasic.Interaction.GetSetting("ModelMaker", "Options", "OutputFileName");
			var xl = new NetOffice.ExcelApi.Application();
			var ignore = new List<string>();
			try
			{
				var project = SmallModel.Build();
				IGroupNode group = project.NodeFactory.GroupNode(project);
				group.Name = "Calculations";
				project.TopLevelNodes.Add(group);
				SmallModel.Item(project, "Revenue").MoveToGroup(group);
				options.OutputFileName = Path.Combine(folder, "Desktop.xlsx");
				NetOffice.ExcelApi.Workbook book;
				using (FormulaConstancy.Use(FormulaConstancy.InUseOrWorkOut(project)))
					book = new ExcelMaker(xl).MakeOrModifyExcel(project, true, options, null, ref ignore, null, true, false);

				var sheet = (NetOffice.ExcelApi.Worksheet)book.Worksheets["Calculations"];
				// The group is read from the sheet's custom property named MMGroup; that
				// collection is indexed from 1.
				Assert.Equal("!Calculations", Enumerable.Range(1, sheet.CustomProperties.Count).Select(i => sheet.CustomProperties[i]).Single(p => p.Name == "MMGroup").Value);
			}
			finally
			{
				xl.Quit();
				if (output == "") { Microsoft.VisualBasic.Interaction.DeleteSetting("ModelMaker", "Options", "OutputFileName"); }
				else { options.OutputFileName = output; }
				Directory.Delete(folder, true);
			}
		}

		/// <summary>The workbook's sheets with their END markers, and its names.</summary>
		private static List<string> outline(string path)
		{
			var wb = SpreadsheetGear.Factory.GetWorkbook(path);
			var lines = new List<string>();
			for (int i = 0; i < wb.Worksheets.Count; i++)
			{
				var sheet = wb.Worksheets[i];
				lines.Add("sheet " + sheet.Name);
				var used = sheet.UsedRange;
				// The loops start at row and column 0 and run to the far edge of the used range,
				// so cells above or to the left of it are scanned too.
				for (int r = 0; r < used.Row + used.RowCount; r++)
					for (int c = 0; c < used.Column + used.ColumnCount; c++)
						if (sheet.Cells[r, c].Value as string == ModelMakerOptions.SheetEndText)
							lines.Add("END " + sheet.Cells[r, c].Address);
			}
			foreach (SpreadsheetGear.IName name in wb.Names)
				lines.Add("name " + name.Name + " " + name.RefersTo.Replace("'", ""));
			return lines;
		}
	}
}
