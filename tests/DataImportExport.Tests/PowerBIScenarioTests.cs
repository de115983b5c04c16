/*
 * Runs PowerBIScenarioManager against an Excel workbook whose PowerBI table values depend on the
 * CASE_ACTIVE cell, once for each of three scenarios. It checks that the all-scenarios table ends
 * up with one block of four rows per run, each block tagged with its scenario number in a leading
 * column.
 */
using System.Linq;
using DataImportExport;
using Xunit;
using Excel = NetOffice.ExcelApi;

public class PowerBIScenarioTests
{
	[Fact]
	public void ThreeScenarioRunsGiveThreeBlocksOfResults()
	{
		// A built model's scenario chooser (CASE_ACTIVE) and its 4-row PowerBI table, whose values follow the chosen case.
		var book = new Excel.Application().Workbooks.Add();
		var inputs = (Excel.Worksheet)book.Worksheets[1];
		inputs.Name = "InpC";
		book.Names.Add("CASE_ACTIVE", inputs.Range("H3"));
		var pbi = (Excel.Worksheet)book.Worksheets.Add(null, inputs);
		pbi.Name = "PowerBI";
		pbi.Range("A1:C1").Value = new object[,] { { "Item", "Period", "Value" } };
		for (int row = 2; row <= 5; row++)
		{
			pbi.Range("A" + row).Value = "Revenue";
			pbi.Range("B" + row).Value = row - 1;
			// Value = period × 10 × active case; for example, scenario 3 in period 4 gives 4*10*3
			// = 120.
			pbi.Range("C" + row).Formula = "=B" + row + "*10*InpC!$H$3";
		}
		pbi.ListObjects.Add(Excel.Enums.XlListObjectSourceType.xlSrcRange, pbi.Range("A1:C5"), null, Excel.Enums.XlYesNoGuess.xlYes).Name = "tbl_PowerBiSourceTable";

		for (int scenario = 1; scenario <= 3; scenario++)
		{
			inputs.Range("H3").Value = scenario;
			// Each run is expected to return an empty string.
			Assert.Equal("", PowerBIScenarioManager.RunScenarioAndCopyToScenarioTable(book));
		}

		var all = book.Worksheets.Cast<Excel.Worksheet>().SelectMany(s => s.ListObjects).Single(t => t.Name == "tbl_PowerBiTableAllScenarios");
		// One header row plus 3 runs of 4 rows gives 13 rows, with the added Scenario column
		// making four columns, A to D.
		Assert.Equal("$A$1:$D$13", all.Range.Address);
		// The Excel Value array is 1-based in both dimensions.
		var values = (object[,])all.Range.Value;
		Assert.Equal(new object[] { "Scenario", "Item", "Period", "Value" }, Enumerable.Range(1, 4).Select(c => values[1, c]));
		Assert.Equal(new object[] { 3d, "Revenue", 4d, 120d }, Enumerable.Range(1, 4).Select(c => values[13, c]));
		Assert.Equal(new object[] { 1d, 1d, 1d, 1d, 2d, 2d, 2d, 2d, 3d, 3d, 3d, 3d }, Enumerable.Range(2, 12).Select(r => values[r, 1]));
	}
}
