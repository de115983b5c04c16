/*
 * Tests the ingestion of spreadsheet models into named line items: a block of rows is read into
 * series inputs, constant inputs and formulas rewritten over bracketed row names, with opening,
 * flow and closing rows folded into one balance. In every BlockIngester test the sheet's row names
 * and units are registered before the ingester is built, and Parse runs before results are read.
 * Sheets come from the spreadsheet library or, through NetOffice, from a running Excel, each
 * wrapped in the same Either types. Pre-checks for duplicate labels and unpaired POS rows are
 * covered too.
 */
using System.Collections.Generic;
using System.Linq;
using Ingestor;
using SpreadsheetGear;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class IngestorTests
{
	// Column A names, B units, C constants, D:F three periods.
	private static IWorksheet modelSheet()
	{
		IWorksheet s = Factory.GetWorkbook().Worksheets[0];
		s.Name = "Calcs";
		s.Cells["A2"].Value = "Price"; s.Cells["B2"].Value = "$"; s.Cells["D2"].Value = 10; s.Cells["E2"].Value = 11; s.Cells["F2"].Value = 12;
		s.Cells["A3"].Value = "Volume"; s.Cells["B3"].Value = "units"; s.Cells["D3"].Value = 5; s.Cells["E3"].Value = 6; s.Cells["F3"].Value = 7;
		// With Price 10, 11, 12 and Volume 5, 6, 7, Revenue in D is 50, Costs = 50 - 10 + 5 = 45,
		// and Total = 95.
		s.Cells["A4"].Value = "Revenue"; s.Cells["B4"].Value = "$"; s.Cells["D4:F4"].Formula = "=D2*D3";
		s.Cells["A5"].Value = "Costs"; s.Cells["B5"].Value = "$"; s.Cells["D5:F5"].Formula = "=D4-D2+D3";
		s.Cells["A6"].Value = "Total"; s.Cells["B6"].Value = "$"; s.Cells["D6:F6"].Formula = "=SUM(D4:D5)";
		// A balance: the opening row takes the previous closing value, the closing row adds the flow.
		s.Cells["A8"].Value = "Cash open"; s.Cells["B8"].Value = "$"; s.Cells["D8:F8"].Formula = "=C10";
		s.Cells["A9"].Value = "Cash in"; s.Cells["B9"].Value = "$"; s.Cells["D9:F9"].Formula = "=D4";
		// C10 holds the 100 that D8 reads as the first opening value; D10 = 100 + 50 = 150, which
		// E8 reads for the next period.
		s.Cells["A10"].Value = "Cash close"; s.Cells["B10"].Value = "$"; s.Cells["C10"].Value = 100; s.Cells["D10:F10"].Formula = "=D8+D9";
		// Interest reads the opening row, which the ingester reports as a reference to the
		// balance's start.
		s.Cells["A11"].Value = "Interest"; s.Cells["B11"].Value = "$"; s.Cells["D11:F11"].Formula = "=D8*0.1";
		return s;
	}

	[Fact]
	public void BlockIngesterTurnsABlockIntoLineItems()
	{
		IWorksheet s = modelSheet();
		// As 010's IngestorManager does: the sheet's names and units first, then the block.
		RowNameReader.ProcessNamesAndUnitsForBlock(new WorksheetEither(s).TopLeftToLastCell(true), 1, 2, 4);
		var ingester = new BlockIngester(new RangeEither(s.Cells["A2:F11"]), 1, 3, 4, 6, -1, 2, 2, new Dictionary<string, NameEither>());
		ingester.Parse(new List<string>());
		// CheckForOpeningBalanceRefs runs after Parse, and the assertions below read the state
		// left by both calls.
		ingester.CheckForOpeningBalanceRefs();

		// Rows holding only constants across D:F become series inputs keyed by name, each with its
		// values in period order and its unit from column B.
		Assert.Equal(new[] { "10,11,12 $", "5,6,7 units" }, ingester.SeriesInputValues.Values.Select(v => string.Join(",", v.values) + " " + v.Unit));
		var items = ingester.ParsedFormulas.ToDictionary(p => p.Name, p => p.Formula);
		// References to other rows become bracketed row names, and the range in SUM(D4:D5) becomes
		// a list of the two names.
		Assert.Equal("[Price]*[Volume]", items["Revenue"]);
		Assert.Equal("[Revenue]-[Price]+[Volume]", items["Costs"]);
		Assert.Equal("SUM([Revenue],[Costs])", items["Total"]);
		// Opening, flow and closing rows become one balance; a reference to the opening row reads the closing balance's start.
		Assert.False(items.ContainsKey("Cash open"));
		// D10's =D8+D9 appears as BEG() in place of the opening row, plus the flow row's name.
		Assert.Equal("BEG()+[Cash in]", items["Cash close"]);
		Assert.True(ingester.ParsedFormulas.Single(p => p.Name == "Cash close").IsBalance);
		Assert.Equal("BEG([Cash close])*0.1", items["Interest"]);
		Assert.Equal("$", ingester.ParsedFormulas.Single(p => p.Name == "Revenue").Units);
		Assert.False(ingester.ErrorsFoundDuringIngestion);
	}

	[Fact]
	public void ATableInputKeepsEachValueUnderItsHeadingPastANarrowColumn()
	{
		IWorksheet s = Factory.GetWorkbook().Worksheets[0];
		s.Name = "Calcs";
		s.Cells["D3"].Value = "North"; s.Cells["E3"].Value = "South"; s.Cells["F3"].Value = "West";
		s.Cells["A4"].Value = "Share"; s.Cells["D4"].Value = 1; s.Cells["E4"].Value = 2; s.Cells["F4"].Value = 3;
		// Column E is narrowed to 0.5, yet South's value under it is still keyed by its heading;
		// each constant's name is the row name with its column heading in brackets.
		s.Cells["E:E"].ColumnWidth = 0.5;
		RowNameReader.ProcessNamesAndUnitsForBlock(new WorksheetEither(s).TopLeftToLastCell(true), 1, 2, 4);
		var ingester = new BlockIngester(new RangeEither(s.Cells["A4:F4"]), 1, 3, 4, 6, -1, 2, 4, new Dictionary<string, NameEither>());
		ingester.Parse(new List<string>());
		Assert.Equal(new[] { "Share(North)=1", "Share(South)=2", "Share(West)=3" }, ingester.ConstantInputValues.Select(c => c.Key + "=" + c.Value.Value));
	}

	[Fact]
	public void AConstantPickedByINDEXKeepsEveryValueFromTheFirstTimeColumn()
	{
		IWorksheet s = Factory.GetWorkbook().Worksheets[0];
		s.Name = "Calcs";
		// C4 picks the second value with INDEX, yet the stored constant is an array of all three
		// values from D4:F4, not the picked 2.
		s.Cells["A4"].Value = "Rate"; s.Cells["C4"].Formula = "=INDEX(D4:F4,2)"; s.Cells["D4"].Value = 1; s.Cells["E4"].Value = 2; s.Cells["F4"].Value = 3;
		RowNameReader.ProcessNamesAndUnitsForBlock(new WorksheetEither(s).TopLeftToLastCell(true), 1, 2, 4);
		var ingester = new BlockIngester(new RangeEither(s.Cells["A4:F4"]), 1, 3, 4, 6, -1, 2, 4, new Dictionary<string, NameEither>());
		ingester.Parse(new List<string>());
		Assert.Equal("1,2,3", string.Join(",", (object[])ingester.ConstantInputValues["Rate"].Value));
	}

	[Fact]
	public void APOSRowUnderAnInputIsReadBeforeAnyFormula()
	{
		IWorksheet s = modelSheet();
		// Row 3 becomes "Price POS", holding MAX(D2,0) under the Price input; from the block A2:F3
		// only Price comes out as a series input.
		s.Cells["A3"].Value = "Price POS"; s.Cells["D3:F3"].Formula = "=MAX(D2,0)";
		RowNameReader.ProcessNamesAndUnitsForBlock(new WorksheetEither(s).TopLeftToLastCell(true), 1, 2, 4);
		var ingester = new BlockIngester(new RangeEither(s.Cells["A2:F3"]), 1, 3, 4, 6, -1, 2, 2, new Dictionary<string, NameEither>());
		ingester.Parse(new List<string>());
		Assert.Equal(new[] { "Price" }, ingester.SeriesInputValues.Keys);
	}

	[Fact]
	public void AColumnRangeAsksForTheNameOfItsUnlabelledRow()
	{
		IWorksheet s = modelSheet();
		// Clearing A3 leaves the Volume row without a name, and the new Sum row 7 covers it in
		// D2:D4.
		s.Cells["A3"].Value = null; s.Cells["D7:F7"].Formula = "=SUM(D2:D4)"; s.Cells["A7"].Value = "Sum";
		RowNameReader.ProcessNamesAndUnitsForBlock(new WorksheetEither(s).TopLeftToLastCell(true), 1, 2, 4);
		var ingester = new BlockIngester(new RangeEither(s.Cells["A7:F7"]), 1, 3, 4, 6, -1, 2, 2, new Dictionary<string, NameEither>());
		string asked = null;
		// The handler receives a message naming the unlabelled cell Calcs!D3 and supplies "Wage"
		// by ref; cancel stays false, so parsing uses that name for the row.
		ingester.UserInputNeeded += (string message, string sheet, FenbeRo.RowAndColFromCellRef cell, ref string answer, ref bool cancel) => { asked = message; answer = "Wage"; };
		ingester.Parse(new List<string>());
		Assert.Contains("Calcs!D3 ", asked);
		Assert.Equal("SUM([Price],[Wage],[Revenue])", ingester.ParsedFormulas.Single().Formula);
	}

	[Fact]
	public void BlockIngesterReadsAWorkbookOpenInExcel()
	{
		IWorksheet s = modelSheet();
		string path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.Guid.NewGuid().ToString("N") + ".xlsx");
		// The model is saved to a temp file and opened by Excel through NetOffice, whose
		// Worksheets collection is indexed from 1; the range A2:F6 gives the same inputs and
		// formulas as the in-memory path.
		s.Workbook.SaveAs(path, FileFormat.OpenXMLWorkbook);
		var sheet = (NetOffice.ExcelApi.Worksheet)new NetOffice.ExcelApi.Application().Workbooks.Open(path).Worksheets[1];
		RowNameReader.ProcessNamesAndUnitsForBlock(new WorksheetEither(sheet).TopLeftToLastCell(true), 1, 2, 4);
		var ingester = new BlockIngester(new RangeEither(sheet.Range("A2:F6")), 1, 3, 4, 6, -1, 2, 2, new Dictionary<string, NameEither>());
		ingester.Parse(new List<string>());
		Assert.Equal(new[] { "Price", "Volume" }, ingester.SeriesInputValues.Keys);
		Assert.Equal(new[] { "Revenue: [Price]*[Volume]", "Costs: [Revenue]-[Price]+[Volume]", "Total: SUM([Revenue],[Costs])" },
			ingester.ParsedFormulas.Select(p => p.Name + ": " + p.Formula));
	}

	[Fact]
	public void ANameReadThroughExcelLosesOnlyItsSheet()
	{
		var book = new NetOffice.ExcelApi.Application().Workbooks.Add();
		var sheet = (NetOffice.ExcelApi.Worksheet)book.Worksheets[1];
		// NameEither.Name yields the bare name for both the workbook-level Rate and the
		// sheet-level Tax.
		Assert.Equal(new[] { "Rate", "Tax" }, new[] { book.Names.Add("Rate", "=Sheet1!$A$1"), sheet.Names.Add("Tax", "=Sheet1!$A$2") }.Select(n => new NameEither(n).Name));
	}

	[Fact]
	public void EndDownInTheNameColumnStopsAtTheLastFilledCell()
	{
		IWorksheet s = modelSheet();
		// A2:A6 are filled and A7 is empty, so going down from A2 stops at row 6, counted from 1,
		// even though A8 holds text further down.
		Assert.Equal(6, new RangeEither(s.Cells["A2"]).End(NetOffice.ExcelApi.Enums.XlDirection.xlDown).Row);
	}

	[Fact]
	public void RowsNamedAlikeButForBracketsReadAsOneArray()
	{
		IWorksheet s = modelSheet();
		s.Cells["A13"].Value = "Sales (North)"; s.Cells["A14"].Value = "Sales (South)";
		// Both rows share the text before the bracketed part; from A14 with true and from A13 with
		// false, each call returns that base name.
		Assert.Equal("Sales", RowFormulaAndValueWrapper.mightBeCopyOfAboveOrBelow(new RangeEither(s.Cells["A14:F14"]), 1, true));
		Assert.Equal("Sales", RowFormulaAndValueWrapper.mightBeCopyOfAboveOrBelow(new RangeEither(s.Cells["A13:F13"]), 1, false));
	}

	[Fact]
	public void PreChecksListDuplicateLabelsAndUnpairedPOSLines()
	{
		IWorksheet s = modelSheet();
		var book = new WorkbookEither(s.Workbook);
		var checks = new WorkbookPreChecks(book, 1);
		// On the unchanged model both checks return null; a 0 passed to the constructor is
		// rejected as out of range, as checked at the end.
		Assert.Null(checks.ListOfDuplicateLabels());
		Assert.Null(checks.ListOfPOSMisMatches());

		s.Cells["A13"].Value = "Price";
		s.Cells["A14"].Value = "Revenue POS";   // not beside "Revenue"
		s.Cells["A12"].Value = "Interest POS";  // directly below "Interest": paired
		// Each list comes back as a sheet with findings from row 2 and an empty row after them:
		// here Price at $A$2 and $A$13, and only Revenue POS, since Interest POS sits right under
		// Interest.
		WorksheetEither duplicates = checks.ListOfDuplicateLabels();
		Assert.Equal("Price", duplicates.Cells(2, 1).Formula);
		Assert.EndsWith("!$A$2", duplicates.Cells(2, 2).Formula);
		Assert.EndsWith("!$A$13", duplicates.Cells(2, 3).Formula);
		Assert.Equal("", duplicates.Cells(3, 1).Formula);

		WorksheetEither pos = checks.ListOfPOSMisMatches();
		Assert.Equal("Revenue POS", pos.Cells(2, 1).Formula);
		Assert.Equal("", pos.Cells(3, 1).Formula);
		Assert.Throws<System.ArgumentOutOfRangeException>(() => new WorkbookPreChecks(book, 0));
	}

	[Fact]
	public void ABlockEndingInAnOpeningRowAndItsFlowsKeepsThemAll()
	{
		IWorksheet s = modelSheet();
		RowNameReader.ProcessNamesAndUnitsForBlock(new WorksheetEither(s).TopLeftToLastCell(true), 1, 2, 4);
		// The block stops before the closing row, so no balance is formed: the opening row keeps
		// its reference to C10 as [Cash close], and the flow row reads [Revenue].
		var ingester = new BlockIngester(new RangeEither(s.Cells["A8:F9"]), 1, 3, 4, 6, -1, 2, 2, new Dictionary<string, NameEither>());
		ingester.Parse(new List<string>());
		Assert.Equal(new[] { "Cash open: [Cash close]", "Cash in: [Revenue]" }, ingester.ParsedFormulas.Select(p => p.Name + ": " + p.Formula));
	}
}
