/*
 * Turns a range reference from a parsed Excel formula into text expressions over named rows, and
 * keeps the row-name cache those expressions depend on. MultiCellRangeParser walks the parse tree,
 * picks one of several forms (a single bracketed row name, PASTVALUES, FUTUREVALUES,
 * PREVIOUSVALUES or ALLVALUES) from where the range sits relative to the time columns, and records
 * every row name it uses. RowNameReader is process-wide static state: ProcessNamesAndUnitsForBlock
 * must run first, after which rows are read lazily and cached under SheetRowRef keys.
 * WorkbookEither hides whether a workbook comes from a live Excel instance or from
 * SpreadsheetGear, and Strings offers Basic-style text helpers.
 */
using Exceptionless;
using Irony.Parsing;
using XLParser;
using FenbeRo;
using SpreadsheetGear;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using static FenbeRo.ModelMakerManualAttribute;

/// <summary>
/// Converts one two-ended range reference per Parse call; every result property describes only the
/// most recent call, because Parse resets them at its start.
/// </summary>
internal class MultiCellRangeParser
{
    /// <summary>
    /// Null after a successful parse; holds a message when the range cannot be converted, in which
    /// case the returned list is empty or holds a single "".
    /// </summary>
    private string _errorFound;
    private bool _isVerticalRange;
    private bool _is2DRange;
    private bool _isMultiSheetRange;
    /// <summary>
    /// Sheet column numbers on the same scale as RowAndColFromCellRef.Column; all horizontal
    /// decisions compare cell columns against the first one.
    /// </summary>
    private int _firstTimeColumn;
    private int _lastTimeColumn;
    private RowAndColFromCellRef _firstCell;
    private RowAndColFromCellRef _secondCell;
    /// <summary>
    /// Names of every row the last parse referred to; rebuilt by Parse, so the helper methods that
    /// add to it must run only after Parse has created it.
    /// </summary>
    private List<string> _precedentNames;
    /// <summary>
    /// Handlers answer through the ref parameters: UserResponse becomes the row name, and setting
    /// UserCancel aborts the vertical parse with an error.
    /// </summary>
    public delegate void UserInputNeededEventHandler(string UserMessage, string WorksheetWithIssue, RowAndColFromCellRef CellWithIssue, ref string UserResponse, ref bool UserCancel);
    public event UserInputNeededEventHandler UserInputNeeded;

    public List<string> PrecedentNames
    {
        get { return _precedentNames;}
    }
    public MultiCellRangeParser(int FirstTimeColumn, int LastTimeColumn)
    {
        _firstTimeColumn = FirstTimeColumn;
        _lastTimeColumn = LastTimeColumn;
    }

    public bool IsVerticalRange
    { get { return _isVerticalRange; } }

    public bool Is2DRange
    { get { return _is2DRange; } }
    public bool IsMultiSheetRange
    { get { return _isMultiSheetRange; } }
    public string ErrorFound
    { get { return _errorFound; } }

    public RowAndColFromCellRef FirstCell { get { return _firstCell; } }
    public RowAndColFromCellRef SecondCell { get { return _secondCell; } }

    /// <summary>
    /// Expects ChildNodes[0] to hold the first reference (a lone cell node, or a sheet prefix
    /// followed by a cell node) and ChildNodes[2] the second cell. Throws ArgumentNullException for
    /// a null node, a null sheet, or a sheet whose name is empty.
    /// </summary>
    public List<string> Parse(ParseTreeNode parseNode, WorksheetEither baseSheet, bool IsConstantFormula, int RowOfItemBeingParsed)
    {
        if (parseNode == null)
        {
            throw new ArgumentNullException(nameof(parseNode));
        }

        if ((baseSheet == null) || (baseSheet.Name == ""))
        {
            throw new System.ArgumentNullException();
        }

        // Defaults to the formula's own sheet; replaced only when the first reference carries a
        // sheet prefix, and the second cell is then taken to be on that same sheet.
        string refSheetName = baseSheet.Name;
         _precedentNames = new List<string>(); 
         _errorFound = null;
         _isVerticalRange = false;
         _is2DRange = false;
         _isMultiSheetRange = false;

        try
        {
            // One child means a bare cell such as A5; two mean a sheet prefix plus a cell, as in
            // Costs!A5.
            int childNodeCount = parseNode.ChildNodes[0].ChildNodes.Count;
            switch (childNodeCount)
            {
                case 1:
                    _firstCell = new RowAndColFromCellRef(
                        parseNode.ChildNodes[0].ChildNodes[0].ChildNodes[0].Token.Text);
                    break;
                case 2:
                    refSheetName = getSheetName(parseNode.ChildNodes[0].ChildNodes[0]);
                    // A colon inside the prefix marks a three-dimensional reference such as
                    // Jan:Mar!A5, which is reported through ErrorFound instead of converted.
                    if (refSheetName.Contains(":"))
                    {
                        _isMultiSheetRange = true;
                        _errorFound = "Cannot process multi-sheet ranges";
                        return new List<string>();
                    }
                    else
                    {
                        _firstCell = new RowAndColFromCellRef(parseNode.ChildNodes[0].ChildNodes[1].ChildNodes[0].Token.Text);
                    }
                    break;
                default:
                    // Any other shape raises InvalidOperationException, which the two handlers
                    // below do not catch, so it reaches the caller.
                    throw new System.InvalidOperationException();
            }
        }
        catch (NullReferenceException e)
        {
            // Tree shapes that lack the expected children are reported to telemetry and yield an
            // empty list while ErrorFound stays null.
            Telemetry.SubmitException(e, null);
            Telemetry.SubmitIssue("Could not parse: " + ExcelFormulaParser.Print(parseNode), null);
            return new List<string>();
        }
        catch (ArgumentOutOfRangeException e2)
        {
            Telemetry.SubmitException(e2, null);
            Telemetry.SubmitIssue("Could not parse: " + ExcelFormulaParser.Print(parseNode), null);
            return new List<string>();
        }
        _secondCell = new RowAndColFromCellRef(parseNode.ChildNodes[2].ChildNodes[0].ChildNodes[0].Token.Text);
        // A range that names one cell twice with relative columns, e.g. A5:A5, collapses to that
        // row's name in brackets, such as "[Revenue]".
        if (_firstCell.CellRef == _secondCell.CellRef && !_firstCell.AbsoluteColumn && !_secondCell.AbsoluteColumn)
        {
            SheetRowRef st = new SheetRowRef(refSheetName, _firstCell.Row);
            return new List<string>() { "[" + RowNameReader.LineNames(st) + "]" };
        }
        else
        {
            // Same row means a horizontal range returned as one string; different rows go to the
            // vertical parser, which may return one entry per row.
            if (_firstCell.Row == _secondCell.Row)
            {
                return new List<string>() { parseHorizontalRange(_firstCell, _secondCell, IsConstantFormula, refSheetName, baseSheet, RowOfItemBeingParsed, true) };
            }
            else
            {
                return parseVerticalRange(_firstCell, _secondCell, refSheetName, baseSheet);
            }
        }
    }

    /// <summary>
    /// Handles horizontal ranges whose first cell sits in the first time column. An anchored first
    /// column or a constant formula yields PASTVALUES, ALLVALUES, a plain row reference or an
    /// error, depending on the second cell; a relative, non-constant first column yields
    /// FUTUREVALUES.
    /// </summary>
    private string horizontalRangeStartingThisColumn(RowAndColFromCellRef _firstCell, RowAndColFromCellRef _secondCell, bool isConstantFormula, string refSheetName, WorksheetEither baseSheet, bool returnFirstCellIfPartialRowRef)
    {
        SheetRowRef st;
        StringBuilder b = new StringBuilder();
        if (_firstCell.AbsoluteColumn || isConstantFormula)
        {
            // With first time column 6, $F5:F5 on a row named Revenue gives
            // "PASTVALUES([Revenue],1)"; an unnamed row gives "PASTVALUES([],1)".
            if (_secondCell.Column == _firstTimeColumn && !_secondCell.AbsoluteColumn)
            {
                b.Append("PASTVALUES([");
                st = new SheetRowRef(refSheetName, _firstCell.Row);
                if (RowNameReader.LineHasName(st))
                {
                    b.Append(RowNameReader.LineNames(st));
                }
                b.Append("]");
                b.Append(",1");
                b.Append(")");
                return b.ToString();
            }
            else
            {
                // HasFormula is nullable, so only an explicit false for the cell just right of the
                // range selects ALLVALUES; null falls through with true to the formula branch.
                bool? HasFormula = sheetNamed(baseSheet, refSheetName).Cells(_secondCell.Row, _secondCell.Column + 1).HasFormula;
                if (HasFormula == false)
                {
                    b.Append("ALLVALUES([");
                    st = new SheetRowRef(refSheetName, _firstCell.Row);
                    b.Append(nameOrWorkbookAddress(st));
                    b.Append("])");
                    _precedentNames.Add(RowNameReader.LineNames(st));
                    return b.ToString();
                }
                else
                {
                    // When the caller allows it, the range is reduced to its first cell's row;
                    // parseHorizontalRange is always passed true from Parse, so the error branch
                    // is reached only through other callers.
                    if (returnFirstCellIfPartialRowRef)
                    {
                        b.Append("[");
                        st = new SheetRowRef(refSheetName, _firstCell.Row);
                        b.Append(nameOrWorkbookAddress(st));
                        b.Append("]");
                        return b.ToString();
                    }
                    else
                    {
                        _errorFound = "The cell reference " + _firstCell.CellRef + ":" + _secondCell.CellRef + " is effectively a hard-coded constant lag or look forward. It should be replaced with a structure such as SUMIF plus a flag.";
                        return "";
                    }
                }
            }
        }
        else
        {
            b.Append("FUTUREVALUES([");
            st = new SheetRowRef(refSheetName, _firstCell.Row);
            b.Append(nameOrWorkbookAddress(st));
            b.Append("]");
            b.Append(",1");
            // probableLastColumn is false for any relative column, so F5:J5 gives
            // "FUTUREVALUES([Revenue],1,5)", the count being 10 - 6 + 1; F5:$J5 with K5 blank
            // drops the count and gives "FUTUREVALUES([Revenue],1)".
            if (!probableLastColumn(_secondCell, sheetNamed(baseSheet, refSheetName)))
            {
                b.Append(",");
                b.Append(Convert.ToString(_secondCell.Column - _firstCell.Column + 1));
            }
            b.Append(")");
            _precedentNames.Add(RowNameReader.LineNames(st));
            return b.ToString();
        }

    }

    /// <summary>
    /// Returns the cached row name, or falls back to the row's column-A address such as "Costs!A12"
    /// when the row has no name.
    /// </summary>
    private string nameOrWorkbookAddress(SheetRowRef firstCell)
    {
        string naame = "";
        if (RowNameReader.LineHasName(firstCell))
        {
            naame = RowNameReader.LineNames(firstCell);
        }

        if (string.IsNullOrEmpty(naame))
        {
            return firstCell.workbookLevelAddress;
        }
        else
        {
            return naame;
        }
    }

    /// <summary>
    /// Chooses the conversion by where the first cell sits: exactly on the first time column, one
    /// column to its right, or anywhere else.
    /// </summary>
    private string parseHorizontalRange(RowAndColFromCellRef _firstCell, RowAndColFromCellRef _secondCell, bool IsConstantFormula, string refSheetName, WorksheetEither baseSheet, int RowOfItemBeingParsed, bool returnFirstCellIfPartialRange)
    {
        this._isVerticalRange = false;
        if ((_firstCell.Column == _firstTimeColumn))
        {
            return horizontalRangeStartingThisColumn(_firstCell, _secondCell, IsConstantFormula, refSheetName, baseSheet, returnFirstCellIfPartialRange);
        }
        else if (_firstCell.Column == (_firstTimeColumn + 1))
        {
            return horizontalRangeStartingNextColumnToRight(_firstCell, _secondCell, refSheetName, baseSheet);
        }
        else
        {
            return horizontalRangeStartingOtherColumn(_firstCell, _secondCell, refSheetName, RowOfItemBeingParsed);
        }
    }

    /// <summary>
    /// Handles ranges starting away from the time columns by how the second cell's column compares
    /// with the first time column; only ending one column before it or exactly on it is accepted,
    /// and any other end is recorded as an error and returns "".
    /// </summary>
    private string horizontalRangeStartingOtherColumn(RowAndColFromCellRef pFirstCell, RowAndColFromCellRef pSecondCell, string refSheetName, int RowOfItemBeingParsed)
    {
        StringBuilder b = new StringBuilder();
        SheetRowRef st;

        switch (pSecondCell.Column - _firstTimeColumn)
        {
            // With first time column 6, C5:E5 ends at column 5; on the item's own row this is
            // "PREVIOUSVALUES()", otherwise "PASTVALUES([Cost],0,3)" since 5 - 3 + 1 = 3.
            case -1:
                if (RowOfItemBeingParsed == pFirstCell.Row)
                {
                    return "PREVIOUSVALUES()";
                }
                else
                {
                    b.Append("PASTVALUES([");
                    
                    // Left empty when the row has no name, which writes "[]" into the expression.
                    String eTEXT = "";
                    
                    st = new SheetRowRef(refSheetName, pFirstCell.Row);
                    if (RowNameReader.LineHasName(st))
                    {
                        eTEXT = RowNameReader.LineNames(st);
                    }
                    if (!string.IsNullOrEmpty(eTEXT))
                    {
                        b.Append(eTEXT);
                    }

                    b.Append("]");
                    b.Append(",0,");

                    b.Append(Convert.ToString(pSecondCell.Column - pFirstCell.Column + 1));

                    _precedentNames.Add(RowNameReader.LineNames(st));

                    b.Append(")");
                    return b.ToString();
                }

            // With first time column 6, C5:F5 ends on it and gives "PASTVALUES([Cost],1,4)",
            // counting columns 3 through 6.
            case 0:
                b.Append("PASTVALUES([");
                st = new SheetRowRef(refSheetName, pFirstCell.Row);
                if (RowNameReader.LineHasName(st))
                {
                    b.Append(RowNameReader.LineNames(st));
                }
                b.Append("]");
                b.Append(",1,");
                b.Append(Convert.ToString(pSecondCell.Column - pFirstCell.Column + 1));
                b.Append(")");
                _precedentNames.Add(RowNameReader.LineNames(st));
                return b.ToString();

            default:
                _errorFound = "The cell reference " + pFirstCell.CellRef + ":" + pSecondCell.CellRef + " is effectively a hard-coded constant lag or look forward. It should be replaced with a structure such as SUMIF plus a flag.";
                return "";
        }
    }

    /// <summary>
    /// Handles a range starting one column right of the first time column, e.g. G5:J5 with first
    /// time column 6 gives "FUTUREVALUES([Revenue],0,4)"; the count is dropped when
    /// probableLastColumn says the range runs to the sheet's end.
    /// </summary>
    private string horizontalRangeStartingNextColumnToRight(RowAndColFromCellRef pFirstCell, RowAndColFromCellRef pSecondCell, string refSheetName, WorksheetEither baseSheet)
    {
        StringBuilder b = new StringBuilder();
        b.Append("FUTUREVALUES([");

        SheetRowRef st = new SheetRowRef(refSheetName, pFirstCell.Row);
        if (RowNameReader.LineHasName(st))
        {
            b.Append(RowNameReader.LineNames(st));
        }
        b.Append("]");
        b.Append(",0");
        if (!probableLastColumn(pSecondCell, sheetNamed(baseSheet, refSheetName)))
        {
            b.Append(",");
            b.Append(Convert.ToString(pSecondCell.Column - pFirstCell.Column + 1));
        }
        b.Append(")");

        _precedentNames.Add(RowNameReader.LineNames(st));

        return b.ToString();
    }

    private List<string> parseVerticalRange(RowAndColFromCellRef _firstCell, RowAndColFromCellRef _secondCell, string refSheetName, WorksheetEither baseSheet)
    {
        return parseVerticalRange(_firstCell.Row, _firstCell.Column, _firstCell.CellRef, _secondCell.Row, _secondCell.Column, refSheetName, baseSheet);

    }

    /// <summary>
    /// A single-column range becomes one "[name]" entry per row from the first row to the second
    /// inclusive; if the first row is below the second the loop never runs and an empty list comes
    /// back with no error.
    /// </summary>
    private List<string> parseVerticalRange(Int32 firstCellRow, Int32 firstCellColumn, String firstCellRef, Int32 secondCellRow, Int32 secondCellColumn, string refSheetName, WorksheetEither baseSheet)
    {
        // One instance is re-pointed on every pass; the cache builds its own key objects when it
        // stores a row, so these changes do not alter stored keys.
        SheetRowRef sTemp = new SheetRowRef();
        
        if (firstCellColumn == secondCellColumn)
        {
            this._isVerticalRange = true;
            List<string> result = new List<string>();
            for (Int32 i = firstCellRow; i <= secondCellRow; i++)
            {
                sTemp.WorksheetName = refSheetName;
                sTemp.RowNumber = i;
                string rowName;
                if (RowNameReader.LineHasName(sTemp))
                {
                    rowName = RowNameReader.LineNames(sTemp);
                }
                else
                {
                    // LineHasName is true for any row it has processed, even with an empty name,
                    // so this throw is reached only when processing the row failed.
                    throw new InvalidOperationException();
                }

                if (string.IsNullOrEmpty(rowName))
                {
                    string userInput = "";
                    bool cancel = false;

                    // The prompt names the cell in the unlabelled row, and an empty answer with
                    // no cancel is used as the name.
                    string issueCellRef = firstCellRef.TrimEnd("0123456789".ToCharArray()) + Convert.ToString(i);
                    RowAndColFromCellRef issueCell = new RowAndColFromCellRef(issueCellRef);
                    UserInputNeeded?.Invoke("The cell " + refSheetName + "!" + issueCellRef + " is used, but has no label. What should it be called?", refSheetName, issueCell, ref userInput, ref cancel);
                    if (cancel)
                    {
                        // Rows collected before the cancel are dropped from the result, though
                        // their names stay in _precedentNames.
                        _errorFound = "The cell " + sTemp.workbookLevelAddress + " is used, but has no label.";
                        return new List<string>();
                    }
                    else
                    {
                        rowName = userInput;
                    }
                }
                result.Add("[" + rowName + "]");
                _precedentNames.Add(rowName);
            }
            return result;

        }
        else
        {
            // A multi-column range spanning exactly the first to the last time column is read as
            // the rows of its first column wrapped as "ALLVALUES(", "[a]", "[b]", ")"; the
            // recursive call passes the first column twice so it takes the single-column branch.
            if ((firstCellColumn == _firstTimeColumn) && (secondCellColumn == _lastTimeColumn) && ((_firstTimeColumn != _lastTimeColumn)))
            {
                List<string> results = new List<string>() { "ALLVALUES(" };
                results.AddRange(parseVerticalRange(firstCellRow, firstCellColumn, firstCellRef, secondCellRow, firstCellColumn, refSheetName, baseSheet));
                results.Add(")");
                return results;
            }
            else
            {
                // The message is built from the fields set in Parse, not from this method's
                // parameters.
                this._is2DRange = true;
                this._errorFound = "Cannot yet deal with 2D ranges such as " + _firstCell.CellRef + ":" + _secondCell.CellRef;
                return new List<string>();
            }


        }
    }

    /// <summary>
    /// Decides whether an anchored range end reaches the end of the row's data: a relative column
    /// always answers false, a very high column answers true, and otherwise the cell just right of
    /// it must be null or have empty text.
    /// </summary>
    private static bool probableLastColumn(RowAndColFromCellRef secondCell, WorksheetEither pSheet)
    {
        if (!secondCell.AbsoluteColumn)
        {
            return false;
        }
        if (secondCell.Column >= 16350)
        {
            //// We're including the last column in Excel, so this is a WHOLE ROW reference
            return true;

        }
        else
        {
            RangeEither range = pSheet.Cells(secondCell.Row, secondCell.Column + 1);
            if (range.Value == null || range.Value.ToString() == "")
            {
                ////Column beyond apparently empty
                return true;
            }
            else
            {
                return false;
            }
        }
    }

    /// <summary>
    /// Returns the formula's own sheet directly; for any other name the Worksheets dictionary is
    /// rebuilt and indexed, so an unknown sheet name throws KeyNotFoundException.
    /// </summary>
    private static WorksheetEither sheetNamed(WorksheetEither baseSheet, string refSheetName)
    {
        if (refSheetName == baseSheet.Name)
        {
            return baseSheet;
        }
        return baseSheet.Workbook.Worksheets[refSheetName];
    }

    /// <summary>
    /// Reads the sheet token from a one-child or two-child prefix node and strips '!' and single
    /// quotes from both ends, e.g. "'My Costs'!" becomes "My Costs".
    /// </summary>
    private string getSheetName(ParseTreeNode parentNode)
    {
        string sheetName;
        switch (parentNode.ChildNodes.Count)
        {
            case 1:
                sheetName = parentNode.ChildNodes[0].Token.Text;
                break;
            case 2:
                sheetName = parentNode.ChildNodes[1].Token.Text;
                break;
            default:
                throw new ArgumentException();
        }
        return sheetName.Trim('!', Convert.ToChar("'"));
    }
}

/// <summary>
/// Static caches shared by every caller in the process. ProcessNamesAndUnitsForBlock resets them
/// and records the workbook and column settings, after which LineNames and LineHasName read and
/// cache rows on first use.
/// </summary>
public class RowNameReader
{
    /// <summary>
    /// Row to name; a stored name may be null or empty when the name cells are blank or no names
    /// column is set.
    /// </summary>
    private static Dictionary<SheetRowRef, string> _lineNames;
    /// <summary>
    /// Name to units text; the first row seen with a given name decides its units.
    /// </summary>
    private static Dictionary<string, string> _units;
    /// <summary>
    /// Names of rows whose first time-column cell is empty; may include null or empty names.
    /// </summary>
    private static List<string> _constants;
    /// <summary>
    /// Units for rows that have no name, keyed by row instead.
    /// </summary>
    private static Dictionary<SheetRowRef,string> _unitsByRef;
    private static Int32 _unitsCol, _firstTimeColumn, _namesColumn;
    private static WorkbookEither _baseBook;
    /// <summary>
    /// Name to the section headers above it, filled by the block scan; Reset does not clear it.
    /// </summary>
    private static Dictionary<string, List<string>> namesOnSheetAndSection;

    #region new app level

    /// <summary>
    /// Processes the row on a cache miss, then indexes the cache, which throws if processing did
    /// not store the row.
    /// </summary>
    public static string LineNames(SheetRowRef pRef)
    {

        if (!(_lineNames.ContainsKey(pRef)))
        {
            processSingleLine(pRef);
        }
        return _lineNames[pRef];
    }

    public static List<string> Constants
    {
        get { return _constants; }
    }

    /// <summary>
    /// Only named rows are held here, so an unknown name throws KeyNotFoundException.
    /// </summary>
    public static string UnitsByLine(string lineName)
    {

        return _units[lineName];
    }

    /// <summary>
    /// Clears the row, units and constants caches but leaves the workbook, the column settings and
    /// the section map in place.
    /// </summary>
    public static void Reset()
    {
        _lineNames = new Dictionary<SheetRowRef, string>();
        _units = new Dictionary<string, string>();
        _unitsByRef = new Dictionary<SheetRowRef, string>();
        _constants = new List<string>();
    }

    /// <summary>
    /// Resets the caches, stores the names, units and first time columns plus the workbook for
    /// later lazy reads, and scans whole rows of the range to build the name-to-sections map it
    /// returns. Row names themselves are not cached here; they are read on first lookup.
    /// </summary>
    public static Dictionary<string, List<string>> ProcessNamesAndUnitsForBlock(RangeEither SpreadsheetRange, Int32 NamesColumn, Int32 UnitsColumn, Int32 FirstTimeColumn)
    {

        Reset();

        if (!SpreadsheetRange.Row.HasValue)
        {
            throw new CalmetoReportException("Excel is not responding");
        }

        _unitsCol = UnitsColumn;
        _firstTimeColumn = FirstTimeColumn;
        _namesColumn = NamesColumn;

        _baseBook = SpreadsheetRange.Worksheet.Workbook;

        object[,] allVals2 = SpreadsheetRange.EntireRow.Value as object[,];

        namesOnSheetAndSection = getNamesOnSheet(allVals2, NamesColumn, SpreadsheetRange.FromExcel);

        return namesOnSheetAndSection;

    }

    /// <summary>
    /// Walks every row, carrying section labels from the columns left of the names column. A label
    /// at header level j replaces level j and blanks all deeper levels. With one-based values and
    /// NamesColumn 3, "Costs" in column 1, then "Staff" in column 2, then "Salaries" in column 3
    /// maps Salaries to ["Costs", "Staff"]. A name seen again keeps its first sections.
    /// </summary>
    private static Dictionary<string, List<string>> getNamesOnSheet(object[,] vals, Int32 NamesColumn, bool isOneBased)
    {
        int baseOffset;
        if (isOneBased) { baseOffset = 1; } else { baseOffset = 0; }

        // Array index of the names column, shifted by one when the values are one-based.
        int lastHeaderColumn = NamesColumn - 1 + baseOffset;
        string[] headers = new string[NamesColumn];
        Dictionary<string, List<string>> results = new Dictionary<string, List<string>>();

        int lastVCol = vals.GetUpperBound(1);
        for (int i = baseOffset; i <= vals.GetUpperBound(0); i += 1)
        {
            for (int j = baseOffset; j < lastHeaderColumn && j < lastVCol; j += 1)
            {
                string val = vals[i, j]?.ToString();
                if (!string.IsNullOrEmpty(val))
                {
                    headers[j - baseOffset] = val;
                    // Clearing deeper levels stops a new parent section from inheriting the
                    // previous child label.
                    for (Int32 blankHeaders = j + 1 - baseOffset; blankHeaders < headers.Length; blankHeaders++)
                    {
                        headers[blankHeaders] = "";         //// overwrite headers that aren't used on this line to clear them of old values
                    }
                }
            }

            string aName = vals[i, lastHeaderColumn]?.ToString();
            if (aName != null)
            {
                if (!results.ContainsKey(aName))
                {
                    results.Add(aName, listOfNonBlank(headers));
                }
            }
        }
        return results;
    }

    private static List<string> listOfNonBlank(string[] headers)
    {
        List<string> results = new List<string>();
        for (int i = 0; i < headers.Length; i++)
        {
            if (!string.IsNullOrEmpty(headers[i]))
            {
                results.Add(headers[i]);
            }
        }
        return results;
    }

    /// <summary>
    /// Returns the named range only when its row is known to the cache; a name with no range, or an
    /// unprocessable row, yields null.
    /// </summary>
    public static RangeEither ProcessSingleNamedRange(NameEither namedRange)
    {
        RangeEither r = namedRange.RefersToRange;

        if (r == null) { return null; } //// prob named something like _series, which uses a function => no range

        if (LineHasName(r))
        {
            return r;
        }
        else
        {
            return null;
        }
    }

    /// <summary>
    /// Reads the whole row from the stored workbook and caches it; throws until
    /// ProcessNamesAndUnitsForBlock has run.
    /// </summary>
    private static bool processSingleLine(SheetRowRef lineRef)
    {
        if (_baseBook == null)
        {
            throw new InvalidOperationException("Need to process initial block before processing further lines");
        }
        else
        {
            RangeEither r = _baseBook.Worksheets[lineRef.WorksheetName].Cells(lineRef.RowNumber, 1).EntireRow;
            return processSingleLine(lineRef.WorksheetName, lineRef.RowNumber, r);

        }
    }

    /// <summary>
    /// Takes the row name from the names column, or from the column to its left when that is blank,
    /// trimmed by BlockIngester, and caches it even when empty. Returns false when the row is
    /// already cached, because Dictionary.Add throws on a duplicate key. It then records units and,
    /// if the first time-column cell holds no value, the row as a constant.
    /// </summary>
    private static bool processSingleLine(string WorksheetName, Int32 rowNumber, RangeEither lineToProcess)
    {
        string rowName = null;
        if (_namesColumn >= 1)
        {
            rowName = BlockIngester.TrimSpacesAndMatchingSquareBrackets(lineToProcess.Cells(1, _namesColumn).Text);
        }

        if (string.IsNullOrEmpty(rowName))
        {
            if (_namesColumn > 1)
            {
                rowName = BlockIngester.TrimSpacesAndMatchingSquareBrackets(lineToProcess.Cells(1, _namesColumn - 1).Text);
            }
        }
        try
        {
            SheetRowRef r = new SheetRowRef(WorksheetName, rowNumber);
            _lineNames.Add(r, rowName);
        }
        catch (Exception)
        {
            return false;
        }

        string unitsString;
        if (_unitsCol < 1)
        {
            unitsString = "";
        }
        else
        {
            unitsString = lineToProcess.Cells(1, _unitsCol).Text.Trim();
        }

        // Unnamed rows keep their units by row reference, since they have no name key.
        if (string.IsNullOrEmpty(rowName))
        {
            _unitsByRef.Add(new SheetRowRef(WorksheetName,rowNumber), unitsString);
        }
        else if (!_units.ContainsKey(rowName))
        {
            try
            {
                _units.Add(rowName, unitsString);
            }
            catch (Exception)
            {
                return false;
            }
        }

        //// doesn't really fit here, but this is still the best way
        //// AND IT ONLY CHECKS THE FIRST COLUMN
        if (_firstTimeColumn >= 1)
        {
            if ((lineToProcess.Cells(1, _firstTimeColumn).Value == null) &&
                !(_constants.Contains(rowName)))
            {
                _constants.Add(rowName);
            }
        }
        return true;
    }

    /// <summary>
    /// Turns a null cell into "" so the trimming helpers always receive a string.
    /// </summary>
    private static string getText(Object val)
    {
        if (val == null)
        {
            return "";
        }
        else
        {
            return val.ToString();
        }
    }

    /// <summary>
    /// Same steps as the range overload but reads a value array indexed directly by sheet row and
    /// column numbers, so the array's indexing must match the sheet's numbering.
    /// </summary>
    private static bool processSingleLine(string WorksheetName, Int32 rowNumber, object[,] valuesToProcess)
    {
        string rowName = null;
        if (_namesColumn >= 1)
        {
            rowName = BlockIngester.TrimSpacesAndMatchingSquareBrackets(getText(valuesToProcess[rowNumber, _namesColumn]));
        }

        if (string.IsNullOrEmpty(rowName))
        {
            if (_namesColumn > 1)
            {
                rowName = BlockIngester.TrimSpacesAndMatchingSquareBrackets(getText(valuesToProcess[rowNumber, _namesColumn - 1]));
            }
        }
        try
        {
            SheetRowRef r = new SheetRowRef(WorksheetName, rowNumber);
            _lineNames.Add(r, rowName);
        }
        catch (Exception)
        {
            return false;
        }

        string unitsString;
        if (_unitsCol < 1)
        {
            unitsString = "";
        }
        else
        {
            unitsString = getText(valuesToProcess[rowNumber, _unitsCol]).Trim();
        }

        if (string.IsNullOrEmpty(rowName))
        {
            _unitsByRef.Add(new SheetRowRef(WorksheetName, rowNumber), unitsString);
        }
        else if (!_units.ContainsKey(rowName))
        {
            try
            {
                _units.Add(rowName, unitsString);
            }
            catch (Exception)
            {
                return false;
            }
        }

        //// doesn't really fit here, but this is still the best way
        //// AND IT ONLY CHECKS THE FIRST COLUMN
        if (_firstTimeColumn >= 1)
        {
            if ((valuesToProcess[rowNumber, _firstTimeColumn] == null) &&
                !(_constants.Contains(rowName)))
            {
                _constants.Add(rowName);
            }
        }
        return true;
    }
    /// <summary>
    /// Keys the range by its sheet name and first row; a null row is reported as Excel not
    /// responding.
    /// </summary>
    internal static bool LineHasName(RangeEither rangeRef)
    {
        if (rangeRef.Row == null)
        {
            throw new CalmetoReportException("Excel is not responding");
        }
        else
        {
            return LineHasName(new SheetRowRef(rangeRef.WorkSheetName(), rangeRef.Row.Value));
        }
    }
    /// <summary>
    /// True for any cached row, even one whose name is empty, so callers test the name separately;
    /// a miss triggers processing, whose success becomes the answer.
    /// </summary>
    internal static bool LineHasName(SheetRowRef rangeRef)
    {
        if (_lineNames.ContainsKey(rangeRef))
        {
            return true;
        }
        else
        {
            //// process and save - speed up reading later
            return processSingleLine(rangeRef);
        }
    }
    #endregion

    #region re-seed

    /// <summary>
    /// Adds or overwrites a row's name; a newly added entry uses the passed object itself as its
    /// key.
    /// </summary>
    internal static void SetLineName(SheetRowRef rngRef, string rowName)
    {
        _lineNames[rngRef] = rowName;
    }
    #endregion

    /// <summary>
    /// Looks only at names found by the block scan, so ProcessNamesAndUnitsForBlock must have run
    /// first.
    /// </summary>
    internal static bool LineOfNameExists(string arg)
    {
       return namesOnSheetAndSection.ContainsKey(arg);
    }
    /// <summary>
    /// Returns the stored section list itself, or null for a name not found by the block scan.
    /// </summary>
    public static List<string> GetSectionFor(string name)
    {
        if (namesOnSheetAndSection.ContainsKey(name))
        {
            return namesOnSheetAndSection[name];
        }
        else
        {
            return null;
        }
    }
}

/// <summary>
/// Identifies a sheet row and serves as the cache key; equality ignores the case of the sheet name.
/// </summary>
public class SheetRowRef
{
    public override string ToString()
    {
        return workbookLevelAddress;
    }
    public string WorksheetName { get; set; }
    public Int32 RowNumber { get; set; }
    /// <summary>
    /// Always points at column A and leaves the sheet name unquoted, e.g. "Costs!A12".
    /// </summary>
    public string workbookLevelAddress
    {
        get { 
            return WorksheetName + "!A" + Convert.ToString(RowNumber);
        }
    }
    public SheetRowRef()
    {
    }
    public SheetRowRef(string SheetName, Int32 RowNo)
    {
        WorksheetName = SheetName;
        RowNumber = RowNo;
    }
    /// <summary>
    /// A range with no row number yields row 0.
    /// </summary>
    public SheetRowRef(RangeEither item)
    {
        WorksheetName = item.WorkSheetName();
        RowNumber = item.Row.GetValueOrDefault();
    }

    /// <summary>
    /// Sheet names are compared after ToUpper, so "costs" row 5 equals "Costs" row 5.
    /// </summary>
    public override bool Equals(object obj)
    {
        SheetRowRef s = null;
        if (obj is SheetRowRef)
        {

            s = (SheetRowRef)obj;
            if (this.WorksheetName.ToUpper() == s.WorksheetName.ToUpper() && (this.RowNumber == s.RowNumber))
            { return true; }
            else
            { return false; }
           
        }
        else
        {
            
            return false;
        }
    }
    /// <summary>
    /// Sheet name length times row keeps equal keys hashing equally because case does not change
    /// length; "Costs" row 12 gives 60, as does "Sales" row 12, and Equals separates such
    /// collisions.
    /// </summary>
    public override int GetHashCode()
    {
        if (string.IsNullOrEmpty(WorksheetName) || (RowNumber == 0))
        {
            return 0;
        }
        else
        {
            return RowNumber * WorksheetName.Length;
        }
    }
}

/// <summary>
/// Basic-style string helpers built on Substring, whose exceptions pass straight through when an
/// index or length is out of range.
/// </summary>
internal class Strings
{
    /// <summary>
    /// Left("Revenue", 3) returns "Rev".
    /// </summary>
    public static string Left(string param, int length)
    {
        //we start at 0 since we want to get the characters starting from the
        //left and with the specified lenght and assign it to a variable
        string result = param.Substring(0, length);
        //return the result of the operation
        return result;
    }

    /// <summary>
    /// Right("Revenue", 3) returns "nue".
    /// </summary>
    public static string Right(string param, int length)
    {
        //start at the index based on the lenght of the sting minus
        //the specified lenght and assign it a variable
        string result = param.Substring(param.Length - length, length);
        //return the result of the operation
        return result;
    }

    /// <summary>
    /// The start index is zero-based, so Mid("Revenue", 2, 3) returns "ven".
    /// </summary>
    public static string Mid(string param, int startIndex, int length)
    {
        //start at the specified index in the string ang get N number of
        //characters depending on the lenght and assign it to a variable
        string result = param.Substring(startIndex, length);
        //return the result of the operation
        return result;
    }

    public static string Mid(string param, int startIndex)
    {
        //start at the specified index and return all characters after it
        //and assign it to a variable
        string result = param.Substring(startIndex);
        //return the result of the operation
        return result;
    }

    public static int Len(string param)
    {
        int result = param.Length;
        //return the result of the operation
        return result;
    }
    /// <summary>
    /// Removes leading spaces only; tabs and other whitespace stay.
    /// </summary>
    public static string LTrim(string param)
    {
        return param.TrimStart(new[] { ' ' });
    }

    /// <summary>
    /// "12.5" gives false because of the point; an empty string gives true, since All is true for
    /// an empty sequence.
    /// </summary>
    public static Boolean IsNumeric(string param)
    {
        //checks each character in the string and if only digits are found it
        //returns true otherwise it returns false
        return param.All(char.IsNumber);
    }
    /// <summary>
    /// Asc("A") returns 65; an empty string throws from Left.
    /// </summary>
    public static int Asc(string param)
    {
        //converts the first character in a string in to its equivalent
        //ascii code value 
        return Convert.ToInt32(Convert.ToChar((Left(param, 1))));
    }
}
/// <summary>
/// Wraps either an Excel workbook or a SpreadsheetGear workbook, chosen by the constructor; _fromXL
/// picks the branch in every member, and Excel calls go through the ExcelTrier helpers.
/// </summary>
public class WorkbookEither
{
    private NetOffice.ExcelApi.Workbook _xlBook;
    private SpreadsheetGear.IWorkbook _ssGearBook;

    private bool _fromXL;

    public WorkbookEither(NetOffice.ExcelApi.Workbook Workbook)
    {
        _fromXL = true;
        _xlBook = Workbook;
    }
    public WorkbookEither(SpreadsheetGear.IWorkbook Workbook)
    {
        _fromXL = false;
        _ssGearBook = Workbook;
    }

    /// <summary>
    /// Defines a workbook name pointing at the range's full address prefixed with "=".
    /// </summary>
    public void AddNamedRange(string nameOfRange, RangeEither location)
    {
        String itemWorkbookLvlAddress = location.FullAddress;
        if (_fromXL)
        {
            Action fn = () =>
            {
                _xlBook.Names.Add(nameOfRange, "=" + itemWorkbookLvlAddress);
            };

            ExcelManager.ExcelTrier.tryExcelAction(fn, false, true);
        } else
        {
           _ssGearBook.Names.Add(nameOfRange, "=" + itemWorkbookLvlAddress);
        }
    }

    public string Name 
    { get {
            if (_fromXL)
            {
                return ExcelManager.ExcelTrier.tryExcelFunction(() => _xlBook.Name, false, true);
                
            }
            else
            {
                return _ssGearBook.Name;
            }
        } 
    }

    /// <summary>
    /// Builds a new name-to-sheet dictionary on every access, so callers that index it repeatedly
    /// rebuild it each time.
    /// </summary>
    public Dictionary<string, WorksheetEither> Worksheets
    {

        get
        {
            if (_fromXL)
            {
                return getXLWorksheets(this._xlBook);
            }
            else
            {
                return getSSGearWorksheets(_ssGearBook);
            }
        } }
    public string FullName { get { if (_fromXL) { return _xlBook.FullName; } else { return _ssGearBook.FullName; } } }

    /// <summary>
    /// Asking for the backend object the wrapper does not hold throws InvalidOperationException.
    /// </summary>
    public NetOffice.ExcelApi.Workbook ExcelBook { get { if (_fromXL) { return _xlBook; } else { throw new InvalidOperationException(); } } }
    public SpreadsheetGear.IWorkbook SSGearBook { get { if (_fromXL) { throw new InvalidOperationException(); } else { return _ssGearBook; } } }
    /// <summary>
    /// Adds a sheet through the active backend and wraps it.
    /// </summary>
    public WorksheetEither NewSheet()
    {
        if (_fromXL)
        {
            return new WorksheetEither(this._xlBook.Worksheets.Add() as NetOffice.ExcelApi.Worksheet);
        }
        else
        {
            return new WorksheetEither(this._ssGearBook.Worksheets.Add());
        }
    }

    private Dictionary<string, WorksheetEither> getSSGearWorksheets(SpreadsheetGear.IWorkbook ssGearBook)
    {
        Dictionary<string, WorksheetEither> results = new Dictionary<string, WorksheetEither>();
        foreach (SpreadsheetGear.IWorksheet wS in ssGearBook.Worksheets)
        {
            results.Add(wS.Name, new WorksheetEither(wS));
        }
        return results;
    }

    /// <summary>
    /// Skips entries that are not worksheets, returns an empty map when the sheets collection
    /// cannot be read, and reports and leaves out any sheet whose name comes back empty.
    /// </summary>
    private static Dictionary<string, WorksheetEither> getXLWorksheets(NetOffice.ExcelApi.Workbook xlBook)
    {
        Dictionary<string, WorksheetEither> results = new Dictionary<string, WorksheetEither>();

        NetOffice.ExcelApi.Sheets xlWorkSheets = ExcelManager.ExcelTrier.tryGetworksheets(xlBook, false);

        if ((xlWorkSheets == null))
        {
            return results;
        }
        else
        {
            foreach (Object o in xlWorkSheets)
            {
                if (o is NetOffice.ExcelApi.Worksheet tWorkSheet)
                {
                   string  name = ExcelManager.ExcelTrier.tryExcelFunction(()=>tWorkSheet.Name, true, true);
                    if (string.IsNullOrEmpty(name))
                    {
                        Telemetry.SubmitIssue("Could not process an Excel sheet - could not get the name",tWorkSheet);
                    }
                    else
                    {
                        results.Add(name, new WorksheetEither(tWorkSheet));
                    }
                }
            }
        }
        return results;
    }
}
