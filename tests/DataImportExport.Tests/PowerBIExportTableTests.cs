/*
 * Checks PowerBIExportTable.InsertVarInfo in its standard layout and in its one-column-per-item
 * layout. model() writes three period-end dates and three Revenue values to a SpreadsheetGear
 * sheet and registers both rows as Item variables. Item gives its cells directly and fixes or
 * ignores most other members, so the export only reads names, cells and standard names. The
 * standard layout is checked row by row for year and value; the per-item layout is checked for its
 * dates and for the formula linking back to the model.
 */
using System;
using System.Collections.Generic;
using DataImportExport;
using FenbeRo;
using SpreadsheetGear;
using Xunit;

public class PowerBIExportTableTests
{
	// A model item whose cells are given directly (010's NativeVariable finds them in the model).
	private class Item : SourceModelVariable
	{
		/// <summary>
		/// Both GetWhereInExcel overloads return this range, whatever elements or axis are asked
		/// for.
		/// </summary>
		private readonly IRange _where;
		public Item(string name, StandardNameEnum stdName, IRange where) : base(name, stdName) { _where = where; }
		/// <summary>
		/// The setter is ignored, so the item always reports the primary axis.
		/// </summary>
		public override TimeAxis MainAxis { get => TimeAxis.Primary; set { } }
		public override bool IsConstant => false;
		public override IRange GetWhereInExcel(MMElements subscriptElements, bool matchExactly) => _where;
		public override IRange GetWhereInExcel(MMElements subscriptElements, bool matchExactly, TimeAxis axis) => _where;
		public override string RowTotalDependentName => null;
		public override bool HasRowTotalDependent => false;
		public override bool HasScenarioSelectorDependent => false;
		public override string ScenarioSelectorDependentName => null;
		public override ISourceModelVariable PrimaryEquivalent { get; set; }
		public override ISourceModelVariable SecondaryEquivalent { get; set; }
		public override object ValueFinalPeriod { get; set; }
		public override bool IsOpeningBalancePointer => false;
		public override ISourceModelVariable OpeningBalancePointer => null;
		public override bool IsDelayFunction => false;
		public override bool HasPivotTableLink => false;
		public override bool IsPercent => false;
		public override string SourceFormula { get; set; }
		public override bool IsInputExpression => false;
		public override bool IsLocalCloneOfSumAbove => false;
		public override bool HasPivotDataFunction => false;
		public override MMDimensions ProjectDimensions => null;
		public override void SetConstantInput(bool value) { }
		/// <summary>
		/// These members throw NotSupportedException, so any export path that called them would
		/// fail the test.
		/// </summary>
		public override ISourceModelVariable Copy(string newFormula) => throw new NotSupportedException();
		public override string ConstantValue(MMElements elementList) => throw new NotSupportedException();
		public override string ConstantValue(TimeAxis axis, MMElements elementList) => throw new NotSupportedException();
		public override ISourceModelVariable LocalClone(bool pointToClosingBalance) => throw new NotSupportedException();
		public override ISourceModelVariable LocalClone(bool pointToClosingBalance, MMDimensions dimensions) => throw new NotSupportedException();
		public override ISourceModelVariable MakeReportVariableFromMe(IReport report) => throw new NotSupportedException();
	}

	private static SourceModelVariables model(IWorksheet sheet)
	{
		// Row 1: the period-end dates of three periods; row 2: Revenue.
		var dates = new[] { new DateTime(2024, 12, 31), new DateTime(2025, 12, 31), new DateTime(2026, 12, 31) };
		for (int i = 0; i < 3; i++)
		{
			// Dates are stored as OLE Automation serial numbers in row 1, columns B to D; Revenue
			// below them reads 10, 20 and 30.
			sheet.Cells[0, i + 1].Value = dates[i].ToOADate();
			sheet.Cells[1, i + 1].Value = (i + 1) * 10.0;
		}
		var vars = new SourceModelVariables();
		// Only the ModelPeriodEnd item gives the dates row; Revenue carries no standard name.
		foreach (var v in new[] { new Item("Period end", StandardNameEnum.ModelPeriodEnd, sheet.Cells[0, 1, 0, 3]), new Item("Revenue", StandardNameEnum.None, sheet.Cells[1, 1, 1, 3]) })
			vars.Add(new VariableNameAndType(v), v);
		return vars;
	}

	[Fact]
	public void InsertVarInfoWritesBothLayouts()
	{
		IWorkbook book = Factory.GetWorkbook();
		IWorksheet modelSheet = book.Worksheets[0];
		SourceModelVariables vars = model(modelSheet);

		// Standard: one row per item and period (Name, Varies by, Report name, Index, Date, Value, ...).
		IWorksheet standard = book.Worksheets.Add();
		// The period count 3 writes all three periods, which the Revenue check below expects as
		// 2024:10, 2025:20 and 2026:30.
		PowerBIExportTable.InsertVarInfo(standard, vars, new List<IReport>(), false, true, false, true, true, null, PowerBIFormat.StandardTable, 3, "yyyy");
		// Headers are on row 0 and Value is the sixth column (index 5); the Date column is index
		// 4.
		Assert.Equal("Value", standard.Cells[0, 5].Text);
		var revenueRows = new List<string>();
		// Items may come in any order, so the first rows are scanned for Revenue, and its date
		// serial and value are turned into year:value.
		for (int r = 1; r < 10; r++)
			if (standard.Cells[r, 0].Text == "Revenue")
				revenueRows.Add(DateTime.FromOADate(Convert.ToDouble(standard.Cells[r, 4].Value)).Year + ":" + standard.Cells[r, 5].Value);
		Assert.Equal(new[] { "2024:10", "2025:20", "2026:30" }, revenueRows);

		// One column per item: dates down column 0, each item a column headed by its name; links to the model when not static.
		IWorksheet perItem = book.Worksheets.Add();
		// With a count of 2, only 2024 and 2025 are written, so the date cell after them is empty.
		PowerBIExportTable.InsertVarInfo(perItem, vars, null, false, false, false, true, true, null, PowerBIFormat.OneColumnPerItem, 2, "yyyy");
		Assert.Equal("Date", perItem.Cells[0, 0].Text);
		Assert.Equal("2025", perItem.Cells[2, 0].Text);
		Assert.Equal("", perItem.Cells[3, 0].Text);
		// The Revenue column is 1 or 2 depending on the order in which the items are written.
		int col = perItem.Cells[0, 1].Text == "Revenue" ? 1 : 2;
		Assert.Equal("Revenue", perItem.Cells[0, col].Text);
		// The 2025 cell links to C2 on the model sheet, which holds Revenue's second value.
		Assert.Equal("='" + modelSheet.Name + "'!$C$2", perItem.Cells[2, col].Formula);
	}
}
