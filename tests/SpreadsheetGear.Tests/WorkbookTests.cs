/*
 * Exercises a spreadsheet library's workbook model end to end: calculation in automatic and manual
 * modes, formula entry and parsing, A1 and R1C1 references, row and sheet edits that rewrite
 * references, sheet management, custom worksheet functions, and round trips through OpenXML, XLS,
 * CSV and tab-separated text. Each test builds its own workbook or workbook set through the
 * factory, so tests share no workbook state. Files saved to disk get a fresh name from Temp and
 * are read back into a new workbook before the assertions.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using SpreadsheetGear;
using SpreadsheetGear.CustomFunctions;
using Xunit;

public class WorkbookTests
{
    /// <summary>
    /// Puts a 32-digit hex GUID in front of the suffix, so each call yields a new path in the temp
    /// directory and a name such as "missing.xlsx" points at a file that does not exist.
    /// </summary>
    static string Temp(string name) => Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + name);

    /// <summary>
    /// With A1 = 2 the formula gives 2*3 + 2 = 8, and after A1 = 5 it gives 15 + 5 = 20 without any
    /// explicit calculate call.
    /// </summary>
    [Fact]
    public void DependentFormulaFollowsAutomaticallyAndWaitsForCalculateWhenManual()
    {
        IWorkbook book = Factory.GetWorkbook();
        IRange cells = book.Worksheets[0].Cells;
        cells["A1"].Value = 2;
        cells["B1"].Formula = "=A1*3+SUM(A1:A1)";
        Assert.Equal(8.0, cells["B1"].Value);
        cells["A1"].Value = 5;
        Assert.Equal(20.0, cells["B1"].Value);

        // The mode is set on the workbook set rather than the workbook; from here a change to A1
        // leaves B1 at its last value until Calculate runs.
        book.WorkbookSet.Calculation = Calculation.Manual;
        cells["A1"].Value = 7;
        Assert.Equal(20.0, cells["B1"].Value);
        // Recalculation now uses A1 = 7, giving 21 + 7 = 28, and the formula text itself is left
        // unchanged by calculation.
        book.WorkbookSet.Calculate();
        Assert.Equal(28.0, cells["B1"].Value);
        Assert.Equal("=A1*3+SUM(A1:A1)", cells["B1"].Formula);
    }

    [Fact]
    public void WorkbookWrittenByAnotherToolOpensChangesAndSaves()
    {
        // Cells[2, 0] is zero-based, so it reads the label in A3; B3 = B1*B2 evaluates to 12 in
        // the file as shipped.
        IWorkbook book = Factory.GetWorkbook(Path.Combine(AppContext.BaseDirectory, "Data", "tiny.xlsx"), CultureInfo.InvariantCulture);
        IWorksheet sheet = book.Worksheets["Data"];
        Assert.Equal("Total", sheet.Cells[2, 0].Text);
        Assert.Equal("=B1*B2", sheet.Cells["B3"].Formula);
        Assert.Equal(12.0, sheet.Cells["B3"].Value);

        // The reopened B3 of 4936 implies B1 is 4, since 4 × 1234 = 4936, which also means B2 held
        // 3 for the original 12. Bold is applied after the named style is assigned, and the
        // reopened cell is expected to carry both.
        sheet.Cells["B2"].Value = 1234;
        sheet.Cells["B2"].Style = book.Styles["InputStyle"];
        sheet.Cells["B2"].Font.Bold = true;
        string path = Temp(".xlsx");
        book.SaveAs(path, FileFormat.OpenXMLWorkbook);

        // The text "1,234" comes from the number format the cell carries after the round trip, and
        // the interior color is the one InputStyle carries, as the style test below also checks.
        IWorkbook reopened = Factory.GetWorkbook(path);
        IRange b = reopened.Worksheets["Data"].Cells;
        Assert.Equal("1,234", b["B2"].Text);
        Assert.Equal("InputStyle", b["B2"].Style.Name);
        Assert.Equal(Color.FromArgb(255, 255, 153), b["B2"].Interior.Color);
        Assert.True(b["B2"].Font.Bold);
        Assert.Equal(4936.0, b["B3"].Value);
        File.Delete(path);
    }

    /// <summary>
    /// Registers as TWICE with Invariant volatility and a Number result; Evaluate doubles its
    /// single argument and answers #VALUE! for any other argument count, zero included.
    /// </summary>
    class Twice : Function
    {
        public Twice() : base("TWICE", Volatility.Invariant, SpreadsheetGear.CustomFunctions.ValueType.Number) { }

        public override void Evaluate(IArguments arguments, IValue result)
        {
            if (arguments.Count != 1)
                result.Error = ValueError.Value;
            else
                result.Number = 2 * arguments.GetNumber(0);
        }
    }

    /// <summary>
    /// The function is added to the workbook set, so a workbook created from that set can call it:
    /// with A1 = 21, TWICE(A1)+1 = 43, while TWICE(1,2) fails the count check and yields the error
    /// value whose text is #VALUE!.
    /// </summary>
    [Fact]
    public void CustomFunctionOfTheWorkbookSetIsEvaluatedInFormulas()
    {
        IWorkbookSet set = Factory.GetWorkbookSet(CultureInfo.InvariantCulture);
        set.Add(new Twice());
        IRange cells = set.Workbooks.Add().Worksheets[0].Cells;
        cells["A1"].Value = 21;
        cells["A2"].Formula = "=TWICE(A1)+1";
        cells["A3"].Formula = "=TWICE(1,2)";
        Assert.Equal(43.0, cells["A2"].Value);
        Assert.Equal(ValueError.Value, cells["A3"].Value);
        Assert.Equal("#VALUE!", cells["A3"].Text);
    }

    [Fact]
    public void BadFormulaAndMissingFileThrowWhatCallersCatch()
    {
        // ThrowsAny accepts the named exception or any subclass; an unbalanced formula is rejected
        // at assignment, and opening a path that does not exist makes the factory throw an
        // IOException.
        IRange cell = Factory.GetWorkbook().Worksheets[0].Cells["A1"];
        Assert.ThrowsAny<ArgumentException>(() => cell.Formula = "=SUM(1,");
        // Refused on every entry, after a valid formula too.
        cell.Formula = "=1+1";
        Assert.ThrowsAny<ArgumentException>(() => cell.Formula = "=SUM(A1");
        Assert.ThrowsAny<IOException>(() => Factory.GetWorkbook(Temp("missing.xlsx")));
    }

    [Fact]
    public void R1C1FormulasAndCopiesMoveRelativeToTheirCells()
    {
        IRange cells = Factory.GetWorkbook().Worksheets[0].Cells;
        cells["A1:A3"].Value = new object[,] { { 1.0 }, { 2.0 }, { 3.0 } };
        // RC[-1] means the same row one column to the left and R1C1 the absolute first cell, so in
        // B1 the A1 form is =A1*10+$A$1.
        cells["B1"].FormulaR1C1 = "=RC[-1]*10+R1C1";
        Assert.Equal("=A1*10+$A$1", cells["B1"].Formula);
        // Copying shifts only the relative part: B3 gets =A3*10+$A$1 = 3*10 + 1 = 31, while its
        // R1C1 text matches B1's exactly.
        cells["B1"].Copy(cells["B2:B3"]);
        Assert.Equal("=A3*10+$A$1", cells["B3"].Formula);
        Assert.Equal(31.0, cells["B3"].Value);
        Assert.Equal("=RC[-1]*10+R1C1", cells["B3"].FormulaR1C1);
        // Every cell of B1:B3 holds a formula; A1:B1 mixes a constant with a formula and reports
        // false for both checks.
        Assert.True(cells["B1:B3"].HasFormula);
        Assert.False(cells["A1:B1"].HasFormula || cells["A1:B1"].HasFormulaDefined);
        cells.Worksheet.Name = "My data";
        // The sheet name contains a space, so the external A1 address quotes the workbook and
        // sheet name together.
        Assert.Equal("'[Book1]My data'!$B$3", cells["B3"].GetAddress(true, true, ReferenceStyle.A1, true));
        // A relative R1C1 address taken from B1: B3 is two rows down in the same column, hence
        // R[2]C.
        Assert.Equal("R[2]C", cells["B3"].GetAddress(false, false, ReferenceStyle.R1C1, false, cells["B1"]));
    }

    [Fact]
    public void InsertedAndDeletedRowsAdjustFormulasAndNames()
    {
        IWorkbook book = Factory.GetWorkbook();
        IWorksheet sheet = book.Worksheets[0];
        IRange cells = sheet.Cells;
        cells["A1"].Value = 1;
        cells["A2"].Value = 2;
        cells["C1"].Formula = "=SUM(A1:A2)";
        book.Names.Add("Second", "=Sheet1!$A$2");
        cells["C2"].Formula = "=Second*100";

        // Inserting at row 2 pushes A2 to A3, so SUM(A1:A2) grows to A1:A3, the name Second
        // follows its cell and still reads 2, and the formula in C2 moves to C3, where Second*100
        // = 200.
        cells["A2"].EntireRow.Insert();
        Assert.Equal("=SUM(A1:A3)", cells["C1"].Formula);
        Assert.Equal(2.0, book.Names["Second"].RefersToRange.Value);
        Assert.Equal(200.0, cells["C3"].Value);

        // Deleting the now-empty row 2 moves everything back up, restoring the original SUM range
        // and the name's original reference.
        cells["A2"].EntireRow.Delete();
        Assert.Equal(2.0, cells["A2"].Value);
        Assert.Equal("=SUM(A1:A2)", cells["C1"].Formula);
        Assert.Equal("=Sheet1!$A$2", book.Names["Second"].RefersTo);
    }

    [Fact]
    public void WorksheetsAreAddedCopiedHiddenAndDeleted()
    {
        IWorkbook book = Factory.GetWorkbook();
        IWorksheet first = book.Worksheets[0];
        first.Cells["A1"].Formula = "=1+1";
        // AddAfter places the new sheet right after Sheet1; CopyAfter duplicates Sheet1 with its
        // formula and names the copy "Sheet1 (2)".
        IWorksheet added = book.Worksheets.AddAfter(first);
        added.Name = "Inputs";
        var copy = (IWorksheet)first.CopyAfter(added);
        Assert.Equal(new[] { "Sheet1", "Inputs", "Sheet1 (2)" }, book.Worksheets.Cast<IWorksheet>().Select(s => s.Name));
        Assert.Equal(2.0, copy.Cells["A1"].Value);

        // With Inputs hidden and Sheet1 deleted, the copy is the only visible sheet left, and
        // deleting it throws.
        added.Visible = SheetVisibility.Hidden;
        first.Delete();
        Assert.Throws<InvalidOperationException>(() => copy.Delete());
        Assert.Equal(new[] { "Inputs", "Sheet1 (2)" }, book.Worksheets.Cast<IWorksheet>().Select(s => s.Name));
    }

    [Fact]
    public void ClipboardTextOpensAsCells()
    {
        IWorkbookSet set = Factory.GetWorkbookSet(CultureInfo.InvariantCulture);
        // The bytes are a UTF-8 byte-order mark followed by two tab-separated lines; opened from
        // memory they fill A1:B2, with "2.5" read as a number under the invariant culture and
        // "TRUE" as a boolean.
        byte[] text = Encoding.UTF8.GetPreamble().Concat(Encoding.UTF8.GetBytes("Name\t2.5\nTotal\tTRUE\n")).ToArray();
        IRange used = set.Workbooks.OpenFromMemory(text).ActiveWorksheet.UsedRange;
        Assert.Equal("$A$1:$B$2", used.Address);
        Assert.Equal(2.5, used[0, 1].Value);
        Assert.Equal(true, used[1, 1].Value);
    }

    [Fact]
    public void OpenXmlWorkbookSavedAsXlsReopensWithFormulasAndFormats()
    {
        IWorkbook book = Factory.GetWorkbook();
        IRange cells = book.Worksheets[0].Cells;
        cells["A1"].Value = 4;
        cells["A2"].Formula = "=A1*A1";
        cells["A2"].Interior.Color = Color.FromArgb(255, 0, 0);
        var stream = new MemoryStream();
        // The stream is rewound to 0 after writing so the open reads from the first byte; the
        // reopened A2 is 4*4 = 16 and keeps its fill color.
        book.SaveToStream(stream, FileFormat.Excel8);
        stream.Position = 0;

        IWorkbook xls = Factory.GetWorkbookSet().Workbooks.OpenFromStream(stream);
        Assert.Equal(FileFormat.Excel8, xls.FileFormat);
        IRange a2 = xls.Worksheets[0].Cells["A2"];
        Assert.Equal("=A1*A1", a2.Formula);
        Assert.Equal(16.0, a2.Value);
        Assert.Equal(Color.FromArgb(255, 0, 0), a2.Interior.Color);
    }

    [Fact]
    public void NamedStyleOfAnotherWorkbookIsTakenByName()
    {
        IWorkbook template = Factory.GetWorkbook(Path.Combine(AppContext.BaseDirectory, "Data", "tiny.xlsx"));
        IRange cell = Factory.GetWorkbook().Worksheets[0].Cells["A1"];
        // Assigning a style object from another workbook gives the cell a style of the same name
        // in its own workbook, with the template's fill color.
        cell.Style = template.Styles["InputStyle"];
        Assert.Equal("InputStyle", cell.Style.Name);
        Assert.Equal(Color.FromArgb(255, 255, 153), cell.Interior.Color);
    }

    [Fact]
    public void ValueWrittenOverAFormulaReplacesIt()
    {
        IRange cells = Factory.GetWorkbook().Worksheets[0].Cells;
        cells["A1"].Value = 3;
        cells["A2:A4"].Formula = "=A1*2";
        // A2:A4 first share the relative formula =A1*2; then A2 gets a plain value, A3 a Formula
        // string without "=", taken as the constant 9, and A4 a values-only paste of B1. Changing
        // A1 to 4 afterwards would make a surviving formula in A2 read 8, so 5, 9 and 1 show each
        // formula was replaced, and Formula returns the constant's text.
        cells["A2"].Value = 5;
        cells["A3"].Formula = "9";
        cells["B1"].Value = 1;
        cells["B1"].Copy(cells["A4"], PasteType.Values, PasteOperation.None);
        cells["A1"].Value = 4;
        Assert.Equal(new[] { "5", "9", "1" }, new[] { cells["A2"].Formula, cells["A3"].Formula, cells["A4"].Formula });
        Assert.Equal(new object[] { 5.0, 9.0, 1.0 }, new[] { cells["A2"].Value, cells["A3"].Value, cells["A4"].Value });
    }

    [Fact]
    public void FormulaEnteredUnderAutomaticCalculationIsCalculatedAtEntry()
    {
        IWorkbook book = Factory.GetWorkbook();
        IRange cells = book.Worksheets[0].Cells;
        cells["A1"].Value = 3;
        cells["A2"].Formula = "=A1*2";
        // A2 was calculated when entered, so after switching to manual it still shows 3*2 = 6 with
        // no Calculate call.
        book.WorkbookSet.Calculation = Calculation.Manual;
        Assert.Equal(6.0, cells["A2"].Value);
    }

    [Fact]
    public void DeletedSheetLeavesRefErrorsInNamesAndFormulas()
    {
        IWorkbook book = Factory.GetWorkbook();
        IWorksheet gone = book.Worksheets.Add();
        gone.Name = "Gone";
        gone.Cells["A1"].Value = 5;
        book.Names.Add("Five", "=Gone!$A$1");
        IRange cells = book.Worksheets[0].Cells;
        cells["A1"].Formula = "=Gone!A1*3";
        cells["A2"].Formula = "=Five+A1";
        // Before the delete, A1 = 5*3 = 15 and A2 = Five + A1 = 5 + 15 = 20.
        Assert.Equal(20.0, cells["A2"].Value);

        // Deleting the sheet rewrites each reference to it as #REF!, both in the name's definition
        // and in A1's formula, and A2 then evaluates to the #REF! error.
        gone.Delete();
        Assert.Equal("=#REF!", book.Names["Five"].RefersTo);
        Assert.Equal("=#REF!*3", cells["A1"].Formula);
        Assert.Equal(ValueError.Ref, cells["A2"].Value);
    }

    [Fact]
    public void QuotedCsvFieldsReadBackAsOneCell()
    {
        IWorkbook book = Factory.GetWorkbook(CultureInfo.InvariantCulture);
        IRange cells = book.Worksheets[0].Cells;
        cells["A1"].Value = "x, y";
        cells["B1"].Value = 2.5;
        cells["C1"].Value = "say \"hi\"";
        byte[] csv = book.SaveToMemory(FileFormat.CSV);
        // The field containing a comma is quoted and the embedded quotes are doubled; TrimEnd
        // drops the trailing line end so the comparison covers just the one record.
        Assert.Equal("\"x, y\",2.5,\"say \"\"hi\"\"\"", Encoding.UTF8.GetString(csv).TrimEnd());

        // Read back under the invariant culture, each quoted field returns whole, giving exactly
        // A1:C1 with the number 2.5 between two strings.
        IRange used = Factory.GetWorkbookSet(CultureInfo.InvariantCulture).Workbooks.OpenFromMemory(csv).ActiveWorksheet.UsedRange;
        Assert.Equal("$A$1:$C$1", used.Address);
        Assert.Equal(new object[] { "x, y", 2.5, "say \"hi\"" }, new[] { used[0, 0].Value, used[0, 1].Value, used[0, 2].Value });
    }

    /// <summary>
    /// Registers EXCELLINK as a volatile function of variant type whose result is 0 whatever its
    /// arguments.
    /// </summary>
    class Link : Function
    {
        public Link() : base("EXCELLINK", Volatility.Volatile, SpreadsheetGear.CustomFunctions.ValueType.Variant) { }

        public override void Evaluate(IArguments arguments, IValue result)
        {
            result.Number = 0;
        }
    }

    [Fact]
    public void FormulaReferringToAnotherWorkbookIsKept()
    {
        // As 020's FormulaPopulator writes an ExcelLink item.
        IWorkbookSet set = Factory.GetWorkbookSet();
        set.Add(new Link());
        IWorkbook book = set.Workbooks.Add();
        IRange cell = book.Worksheets[0].Cells["B3"];
        // The cell starts as #DIV/0!, so the 0 read afterwards must come from the new formula.
        cell.Value = ValueError.Div0;
        // Entered with a space after "=" and a trailing CR LF; the stored text has both removed
        // and keeps the external [SOURCE.XLSX]INPUTS!B2 reference.
        cell.Formula = "= ExcelLink([SOURCE.XLSX]INPUTS!B2)\r\n";
        Assert.Equal("=ExcelLink([SOURCE.XLSX]INPUTS!B2)", cell.Formula);
        Assert.Equal(0.0, cell.Value);
        // A formula that cannot be parsed is still refused in this workbook.
        Assert.ThrowsAny<ArgumentException>(() => book.Worksheets[0].Cells["C3"].Formula = "=SUM(A1");

        // The OpenXML bytes are reopened in the same set, where EXCELLINK is registered, and both
        // the formula and its 0 result survive.
        IRange reopened = set.Workbooks.OpenFromMemory(book.SaveToMemory(FileFormat.OpenXMLWorkbook)).Worksheets[0].Cells["B3"];
        Assert.Equal("=ExcelLink([SOURCE.XLSX]INPUTS!B2)", reopened.Formula);
        Assert.Equal(0.0, reopened.Value);
    }

    [Fact]
    public void ColumnsHiddenToTheLastColumnReadBackHidden()
    {
        // As 020 hides the columns past a model's end, and the workbook is read again.
        IWorkbook book = Factory.GetWorkbook();
        IWorksheet sheet = book.Worksheets[0];
        sheet.Cells["A1:N1"].Value = 1;
        // The four-index form is zero-based, so this spans columns 15 (P) through 16383 (XFD) on
        // rows 0 to 1048575; O, just past the data in A:N, stays visible.
        sheet.Cells[0, 15, 1048575, 16383].EntireColumn.Hidden = true;

        IRange cells = book.WorkbookSet.Workbooks.OpenFromMemory(book.SaveToMemory(FileFormat.OpenXMLWorkbook)).Worksheets[0].Cells;
        Assert.False(cells["O1"].EntireColumn.Hidden);
        Assert.True(cells["P1:XFD1"].EntireColumn.Hidden);
    }
}
