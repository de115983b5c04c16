/*
 * Drives the WinForms dialogs of DataTableImport, ImportData.ShowDatesForm and PivotTableImport
 * through a NetOffice Excel application. Source files are written to temporary .xlsx paths with
 * SpreadsheetGear, and withDialogs answers each modal form from a timer while the import call
 * blocks. Application.OpenForms is process-wide, so the assembly attribute runs the tests one at a
 * time and one test's answer cannot pick up another test's dialog. The tests check the mapping the
 * user chose, the imported table and that no workbook is left open.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using DataImportExport;
using Xunit;
using Excel = NetOffice.ExcelApi;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class ImportTests
{
	/// <summary>
	/// Answers the dialogs that open while <paramref name="run"/> runs: each open form is handed to
	/// <paramref name="answer"/> once, from a timer of the UI loop the modal dialogs run.
	/// </summary>
	private static T withDialogs<T>(Func<T> run, Action<Form> answer)
	{
		// The timer fires again and again while a dialog stays open; the set makes sure each form
		// is answered only once.
		var seen = new HashSet<Form>();
		// A System.Windows.Forms timer raises Tick on the UI message loop, which a modal
		// ShowDialog keeps pumping, so answer runs while run() is blocked.
		using (var timer = new Timer { Interval = 100 })
		{
			timer.Tick += (s, e) =>
			{
				// The list is a snapshot, because answering can close forms and change OpenForms
				// while it is being read.
				foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
					if (f.Visible && seen.Add(f))
						answer(f);
			};
			timer.Start();
			// Returning inside the using block disposes the timer once run() has finished.
			return run();
		}
	}

	/// <summary>
	/// Depth first: each child comes before its own descendants, to any depth.
	/// </summary>
	private static IEnumerable<Control> allControls(Control parent) =>
		parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(allControls(c)));

	[Fact]
	public void DataTableImportReadsTheChosenFileAfterTheMapping()
	{
		string path = Path.Combine(Path.GetTempPath(), "dti-" + Guid.NewGuid().ToString("N") + ".xlsx");
		var book = SpreadsheetGear.Factory.GetWorkbook();
		var cells = book.Worksheets[0].Cells;
		// The data starts at B2 rather than A1, so the import has to find the used area.
		cells["B2"].Value = "Item"; cells["C2"].Value = "2024"; cells["D2"].Value = "Region";
		cells["B3"].Value = "Sales"; cells["C3"].Value = 5; cells["D3"].Value = "North";
		book.SaveAs(path, SpreadsheetGear.FileFormat.OpenXMLWorkbook);

		var xl = new Excel.Application();
		Dictionary<string, string> map = null;
		DataTable dt = withDialogs(() => DataTableImport.ImportRangeAsDataTable(xl), form =>
		{
			if (form is DTColumnsMapping mapping)
			{
				var grid = (DataGridView)mapping.Controls["dgvMapping"];
				// The mapping grid lists one row per source column, with the header text in its
				// first column.
				Assert.Equal(new[] { "Item", "2024", "Region" }, grid.Rows.Cast<DataGridViewRow>().Select(r => (string)r.Cells[0].Value));
				// Only the third column is changed; the other two keep "Formula", as the map check
				// shows.
				grid.Rows[2].Cells[1].Value = "Varies By";
				((Button)mapping.Controls["cmdOK"]).PerformClick();
				// Read after OK so the map reflects the change just made.
				map = mapping.ColumnsMap;
			}
			else
			{
				// The file dialog: type the path and open it.
				allControls(form).OfType<ComboBox>().First(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = path;
				allControls(form).OfType<Button>().First(b => b.Text.Replace("&", "") == "Open").PerformClick();
			}
		});

		// The map's keys are the column positions 1 to 3.
		Assert.Equal(new Dictionary<string, string> { { "1", "Formula" }, { "2", "Formula" }, { "3", "Varies By" } }, map);
		// The used area from B2 to D3, header row included, columns named by position.
		Assert.Equal(new[] { "1", "2", "3" }, dt.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
		// Values come back as text: the number 5 reads as "5".
		Assert.Equal(new object[] { "Item", "2024", "Region" }, dt.Rows[0].ItemArray);
		Assert.Equal(new object[] { "Sales", "5", "North" }, dt.Rows[1].ItemArray);
		// No workbook is left open in Excel after the import.
		Assert.Equal(0, xl.Workbooks.Count);
	}

	[Fact]
	public void DataTableImportKeepsTheColumnsPastTheEndOfTheLastRow()
	{
		string path = Path.Combine(Path.GetTempPath(), "dti-" + Guid.NewGuid().ToString("N") + ".xlsx");
		var book = SpreadsheetGear.Factory.GetWorkbook();
		var cells = book.Worksheets[0].Cells;
		// The last row, "Notes", has only a first cell, which is shorter than the header row.
		cells["A1"].Value = "Item"; cells["B1"].Value = "2024"; cells["C1"].Value = "2025";
		cells["A2"].Value = "Sales"; cells["B2"].Value = 5; cells["C2"].Value = 6;
		cells["A3"].Value = "Notes";
		book.SaveAs(path, SpreadsheetGear.FileFormat.OpenXMLWorkbook);

		DataTable dt = withDialogs(() => DataTableImport.ImportRangeAsDataTable(new Excel.Application()), form =>
		{
			if (form is DTColumnsMapping mapping)
				((Button)mapping.Controls["cmdOK"]).PerformClick();
			else
			{
				allControls(form).OfType<ComboBox>().First(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = path;
				allControls(form).OfType<Button>().First(b => b.Text.Replace("&", "") == "Open").PerformClick();
			}
		});

		Assert.Equal(new object[] { "Sales", "5", "6" }, dt.Rows[1].ItemArray);
		// The cells missing from the short row come back as empty strings, not nulls.
		Assert.Equal(new object[] { "Notes", "", "" }, dt.Rows[2].ItemArray);
	}

	[Fact]
	public void DataTableImportClosesTheWorkbookWhenTheImportFails()
	{
		string path = Path.Combine(Path.GetTempPath(), "dti-" + Guid.NewGuid().ToString("N") + ".xlsx");
		var book = SpreadsheetGear.Factory.GetWorkbook();
		var cells = book.Worksheets[0].Cells;
		// An empty header cell in B1 ends the import.
		cells["A1"].Value = "Item"; cells["C1"].Value = "2025";
		cells["A2"].Value = "Sales"; cells["B2"].Value = 5; cells["C2"].Value = 6;
		book.SaveAs(path, SpreadsheetGear.FileFormat.OpenXMLWorkbook);

		var xl = new Excel.Application();
		DataTable dt = withDialogs(() => DataTableImport.ImportRangeAsDataTable(xl), form =>
		{
			allControls(form).OfType<ComboBox>().First(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = path;
			allControls(form).OfType<Button>().First(b => b.Text.Replace("&", "") == "Open").PerformClick();
		});

		// The failed import returns null and still leaves no workbook open.
		Assert.Null(dt);
		Assert.Equal(0, xl.Workbooks.Count);
	}

	[Fact]
	public void ShowDatesFormIsTrueOnlyForImportAsIs()
	{
		var model = new List<string> { "2024", "2025" };
		// The imported periods include 2026, which the model lacks, and come in a different order.
		var imported = new List<string> { "2025", "2024", "2026" };
		Assert.True(withDialogs(() => ImportData.ShowDatesForm(model, imported), form =>
		{
			var grid = (DataGridView)form.Controls["dgvPeriods"];
			// One grid row per imported period; the third shows "2026" in its third column.
			Assert.Equal(3, grid.Rows.Count);
			Assert.Equal("2026", grid.Rows[2].Cells[2].Value);
			((Button)form.Controls["cmdOK"]).PerformClick();
		}));
		// Choosing the resort button rather than OK makes the call return false.
		Assert.False(withDialogs(() => ImportData.ShowDatesForm(model, imported), form => ((Button)form.Controls["cmdResort"]).PerformClick()));
	}

	[Fact]
	public void PivotCellBecomesAGetPivotDataFormula()
	{
		var book = new Excel.Application().Workbooks.Add();
		var pivotSheet = (Excel.Worksheet)book.Worksheets[1];
		pivotSheet.Name = "Pivot";
		var model = (Excel.Worksheet)book.Worksheets.Add();
		var region = new Excel.PivotField("Region");
		var year = new Excel.PivotField("Year");
		Excel.Range source = pivotSheet.Range("C4");
		source.Value = 42;
		// Builds the pivot cell under the data field "Sum of Sales", with row item North of Region
		// and column item 2024 of Year.
		source.PivotCell = new Excel.PivotCell(new Excel.PivotField("Sum of Sales"), new Excel.PivotItemList(new Excel.PivotItem("North", region)), new Excel.PivotItemList(new Excel.PivotItem("2024", year)));

		PivotTableImport.ProcessSelectedPivotCell(source, model.Range("B2"));
		// The formula holds the data field, the source cell as a quoted absolute reference, and
		// then each field and item pair in turn.
		Assert.Equal("=GETPIVOTDATA(\"Sum of Sales\",'Pivot'!$C$4, \"Region\",\"North\",\"Year\",\"2024\")", model.Range("B2").Formula);
		// A cell outside the pivot table gives a message and leaves the destination's formula.
		string shown = null;
		// A1 carries no pivot cell; the error box is captured through its title and closed, and
		// the lambda returns 0 only because withDialogs needs a value.
		withDialogs(() => { PivotTableImport.ProcessSelectedPivotCell(pivotSheet.Range("A1"), model.Range("B2")); return 0; }, form => { shown = form.Text; form.Close(); });
		Assert.Equal("Openbox - error in getting pivot data", shown);
		Assert.Equal("=GETPIVOTDATA(\"Sum of Sales\",'Pivot'!$C$4, \"Region\",\"North\",\"Year\",\"2024\")", model.Range("B2").Formula);
	}
}
