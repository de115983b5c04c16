/*
 * Builds the small model into a new Excel workbook and checks its Revenue row, then adds a user
 * sheet, changes Price and rebuilds into that same open workbook. It checks that the workbook
 * keeps its path, that its sheets stay within the expected set and that the values follow the new
 * price. The stored output-file setting is read before anything runs and put back in the finally
 * block, which also quits Excel and deletes the temporary folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using FenbeRo;
using Xunit;

namespace ModelMaker.Tests
{
	public class ExcelMakerTests
	{
		[Fact]
		public void ModelIsBuiltIntoExcelAndThenRebuiltIntoTheUsersWorkbook()
		{
			// As MainScreen.createModelAfterValidation sends the model to Excel (the stand-in Excel here): first a new
			// workbook, then, with a changed price, the user's open workbook rebuilt around the sheet the user added.
			string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(folder);
			var project = SmallModel.Build();
			// The start date is stored as text holding a whole OLE Automation day number, the form
			// the start-date node's formula takes.
			project.FindStandardNode(StandardNameEnum.StartDate, true, false).EquationOBXInternal = ((int)new DateTime(2024, 1, 1).ToOADate()).ToString();
			var options = ModelMakerOptions.Instance;
			// The output file is a stored setting: it is put back as it was.
			string output = Microsoft.VisualBasic.Interaction.GetSetting("ModelMaker", "Options", "OutputFileName");
			var xl = new NetOffice.ExcelApi.Application();
			var ignore = new List<string>();
			try
			{
				options.OutputFileName = Path.Combine(folder, "Model.xlsx");
				NetOffice.ExcelApi.Workbook book;
				using (FormulaConstancy.Use(FormulaConstancy.InUseOrWorkOut(project)))
				{
					book = new ExcelMaker(xl).MakeOrModifyExcel(project, true, options, null, ref ignore, null, true, false);
				}
				// Revenue is read back from the saved file, one value per period of the four.
				Assert.Equal(new object[] { 20d, 30d, 40d, 50d }, revenue(book.FullName));
				var notes = (NetOffice.ExcelApi.Worksheet)book.Worksheets.Add();
				notes.Name = "Notes";
				book.Save();

				// Raising Price to 20 must double every period's revenue in the rebuilt book: 20
				// becomes 40 and 50 becomes 100.
				SmallModel.Item(project, "Price").EquationLocal = "20";
				options.OutputFileName = Path.Combine(folder, "Rebuilt.xlsx");
				using (FormulaConstancy.Use(FormulaConstancy.InUseOrWorkOut(project)))
				{
					// Passing false with the open book's name rebuilds into that workbook instead
					// of making a new one.
					book = new ExcelMaker(xl).MakeOrModifyExcel(project, false, options, null, ref ignore, book.Name, true, false);
				}

				// The rebuilt book keeps Model.xlsx's path even though OutputFileName now names
				// Rebuilt.xlsx.
				Assert.Equal(Path.Combine(folder, "Model.xlsx"), book.FullName);
				var saved = SpreadsheetGear.Factory.GetWorkbook(book.FullName);
				var sheets = Enumerable.Range(0, saved.Worksheets.Count).Select(i => saved.Worksheets[i].Name).ToList();
				// xUnit's Subset takes the smaller set first, so this requires every sheet in the
				// saved book to be one of these five names.
				Assert.Subset(new HashSet<string>(sheets), new HashSet<string> { "InpC", "InpS", "Unallocated", "Revenue report", "Notes" });
				Assert.Equal(new object[] { 40d, 60d, 80d, 100d }, revenue(book.FullName));
			}
			finally
			{
				xl.Quit();
				// GetSetting gives an empty string when nothing was stored, so the setting is
				// deleted rather than written back empty.
				if (output == "") { Microsoft.VisualBasic.Interaction.DeleteSetting("ModelMaker", "Options", "OutputFileName"); }
				else { options.OutputFileName = output; }
				Directory.Delete(folder, true);
			}
		}

		/// <summary>
		/// Opens the file with SpreadsheetGear and takes the first row's first four cells of the
		/// range that the workbook name Revenue refers to.
		/// </summary>
		private static object[] revenue(string path)
		{
			var cells = SpreadsheetGear.Factory.GetWorkbook(path).Names["Revenue"].RefersToRange;
			return Enumerable.Range(0, 4).Select(p => cells[0, p].Value).ToArray();
		}
	}
}
