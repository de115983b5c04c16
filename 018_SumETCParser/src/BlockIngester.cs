/*
 * Turns the rows of one worksheet block into named model items, with a fresh LineItemIngester
 * reading and classifying each row as a table input, constant input, time-series input or formula.
 * Formulas are batched as an opening row plus flow rows until a closing row, a blank row, a new
 * opening row or the block's end flushes them. When every flow lies above the closing row, the
 * closing item becomes a balance, and the pair is kept for CheckForOpeningBalanceRefs, which
 * relies on Parse having run. Row problems become IngestionError entries, and user questions are
 * passed on through UserInputNeeded and PossibleArrayEvent.
 */
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Linq;

public class BlockIngester
{
    RangeEither _blockToIngest;
    int _nameCol;
    int _constCol;
    int _firstTimeCol;
    int _lastTimeCol;
    int _rowTotalCol;
    int _firstFormulaRow;
    int _unitsCol;
    /// <summary>
    /// Filled by Parse and read through ErrorList and ErrorsFoundDuringIngestion; each entry points
    /// at the row that caused it.
    /// </summary>
    List<IngestionError> _errorsFound = new List<IngestionError>();
    List<ParsedFormulaProperties> _parsedFormulas;
    Dictionary<string, SeriesInputValue> _seriesInputValues;
    Dictionary<string, ConstantInput> _constantInputValuesOrFormulas;
    /// <summary>
    /// Rows whose values feed other items, keyed by line-item name; only the first ingester for a
    /// name is kept, and after Parse those not otherwise parsed get their values read.
    /// </summary>
    Dictionary<string, LineItemIngester> _fastIngredients = new Dictionary<string, LineItemIngester>();
    /// <summary>
    /// Maps each opening item to the closing balance built from it, one entry per corkscrew found;
    /// CheckForOpeningBalanceRefs uses it to redirect references to the opening item.
    /// </summary>
    private Dictionary<ParsedFormulaProperties, ParsedFormulaProperties> _openingClosingPairs;
    private LineItemIngester withEventsField__fIngester;
    private Dictionary<string, NameEither> _namedRanges;
    /// <summary>
    /// Union of the names each row's ingester found; when a name repeats, its first entry is kept.
    /// </summary>
    private Dictionary<string, NameEither> _namedRangesFound = new Dictionary<string, NameEither>();

    public event PossibleArrayEventHandler PossibleArrayEvent;
    public delegate void PossibleArrayEventHandler(object sender, PossibleArrayEventArgs e);
    /// <summary>
    /// Hands the question to subscribers and returns the UserOKToProceed they leave in the args;
    /// Parse skips an array row when this is false.
    /// </summary>
    protected virtual bool RaisePossibleArrayEvent(string requestText)
    {
        PossibleArrayEventArgs e = new PossibleArrayEventArgs(requestText);
        PossibleArrayEvent?.Invoke(this, e);
        return e.UserOKToProceed;
    }

    /// <summary>
    /// Only stores the settings; nothing is read from the sheet until Parse.
    /// </summary>
    public BlockIngester(RangeEither BlockToIngest, int NameColumn, int ConstantsColumn, int FirstTimeColumn, int LastTimeColumn, int RowTotalColumn, int UnitsColumn, int FirstFormulaRow, Dictionary<string, NameEither> namedRanges)
    {
        _blockToIngest = BlockToIngest;
        _nameCol = NameColumn;
        _constCol = ConstantsColumn;
        _firstTimeCol = FirstTimeColumn;
        _unitsCol = UnitsColumn;
        _rowTotalCol = RowTotalColumn;
        _namedRanges = namedRanges;
        _lastTimeCol = LastTimeColumn;
        _firstFormulaRow = FirstFormulaRow;
    }

    public static string TrimSpacesAndMatchingSquareBrackets(string inText)
    {
        // Trims and strips one pair of outer brackets per pass, repeating while they match, so "
        // [[Revenue]] " becomes "Revenue"; text lacking either outer bracket is only trimmed.
        string ret = inText.Trim();
        if (ret.StartsWith("[") && ret.EndsWith("]"))
            return TrimSpacesAndMatchingSquareBrackets(ret.Substring(1, ret.Length - 2));
        return ret;
    }

    public List<ParsedFormulaProperties> ParsedFormulas
    {
        get => _parsedFormulas;
    }
    public Dictionary<string, SeriesInputValue> SeriesInputValues
    {
        get => _seriesInputValues;
    }
    public Dictionary<string, ConstantInput> ConstantInputValues
    {
        get => _constantInputValuesOrFormulas;
    }

    /// <summary>
    /// Reassigning unhooks UserInputNeeded from the previous ingester before hooking the new one,
    /// so only the current row's ingester forwards questions through _fIngester_UserInputNeeded.
    /// </summary>
    private LineItemIngester _fIngester
    {
        get => withEventsField__fIngester;
        set
        {
            if (withEventsField__fIngester != null)
            {
                withEventsField__fIngester.UserInputNeeded -= _fIngester_UserInputNeeded;
            }
            withEventsField__fIngester = value;
            if (withEventsField__fIngester != null)
            {
                withEventsField__fIngester.UserInputNeeded += _fIngester_UserInputNeeded;
            }
        }
    }

    public Dictionary<string, LineItemIngester> FASTIngredients
    {
        get => _fastIngredients;
    }

    public Dictionary<string, NameEither> NamedRangesFound
    {
        get => _namedRangesFound;
    }

    private string unitsTextOfRow(RangeEither block, int pRow)
    {
        // A units column of -1 means the block has none, so every row gets empty units text.
        if (_unitsCol == -1)
            return "";
        return Convert.ToString(block.Cells(pRow, _unitsCol).Text).Trim();
    }

    private static object[] grabConstantValuesOrFormulas(RangeEither pChangedRow, int firstColumn, bool inTableFormat, int noOfColumns)
    {
        // Reads exactly noOfColumns cells from the column after firstColumn; the negation makes
        // table rows keep narrow columns while other rows skip them.
        return grabConstantValuesOrFormulasTimeBased(pChangedRow, firstColumn, 1, noOfColumns, !inTableFormat);
    }

    private static object[] grabConstantValuesOrFormulas(RangeEither pChangedRow, int firstColumn, bool inTableFormat)
    {
        // The count runs from the first time column to the row's last used column: with
        // firstColumn 3 and last column 10, columns 4 to 10 give 7 values.
        int firstTimeColumn = firstColumn + 1;
        int noOfColumns = pChangedRow.Cells(1, firstTimeColumn).NumberOfLastColumn + 1 - firstTimeColumn;
        return grabConstantValuesOrFormulasTimeBased(pChangedRow, firstColumn, 1, noOfColumns);
    }

    private static object[] grabConstantValuesOrFormulasTimeBased(RangeEither pChangedRow, int firstScenarioColumn0Based, int extraColsAtRight, int noOfColumns, bool skipNarrowColumns = true)
    {
        int firstTimeColumn = firstScenarioColumn0Based + 1;
        if (noOfColumns < 1)
            return null;
        // Counts below one or above 16350 give null, the larger case also being sent to telemetry;
        // Parse then falls back to the row's formula text when there is one.
        if (noOfColumns > 16350)
        {
            Telemetry.SubmitIssue("Tried to grab " + noOfColumns.ToString() + " columns from a sheet in the ingestor", pChangedRow);
            return null;
        }

        var ret = new object[noOfColumns];
        int itemIndex = 0;
        int loopTo = noOfColumns - 1;
        for (int i = 0; i <= loopTo; i++)
        {
            var cell = pChangedRow.Cells(1, firstTimeColumn + i);
            // Outside a table, columns narrower than one width unit are skipped, so the trailing
            // slots of the array stay null and later items shift left.
            if (!skipNarrowColumns || getAsDouble(cell.ColumnWidth) >= 1.0d)
            {
                // itemIndex advances only on kept columns, so with three columns where the middle
                // one is narrow the result is [first, third, null].
                ret[itemIndex] = getValueOrFormulaLink(cell);
                itemIndex += 1;
            }
        }
        return ret;
    }

    private static double? getAsDouble(object o)
    {
        // Any conversion failure yields null, and since null >= 1.0 is false the width test treats
        // an unreadable width as narrow.
        try
        {
            return Convert.ToDouble(o);
        }
        catch (Exception)
        {
        }
        return default;
    }

    private static object getValueOrFormulaLink(RangeEither formulaCell)
    {
        // A null HasFormula counts as no formula; a formula is passed through
        // FormulaInserter.WrapInNFunction rather than evaluated, while other cells give their
        // value.
        if (formulaCell.HasFormula.GetValueOrDefault())
        {
            return FormulaInserter.WrapInNFunction(formulaCell.Formula);
        }
        else
        {
            return formulaCell.Value;
        }
    }

    public void ParseRow()
    {
    }

    private void mergeDictionary(Dictionary<string, NameEither> orig, Dictionary<string, NameEither> newDictionary)
    {
        // Adds only keys the original lacks, so a name found on an earlier row keeps its first
        // value.
        foreach (KeyValuePair<string, NameEither> newVar in newDictionary)
        {
            if (!orig.ContainsKey(newVar.Key))
                orig.Add(newVar.Key, newVar.Value);
        }
    }

    /// <summary>
    /// Clears and refills ParsedFormulas, SeriesInputValues, ConstantInputValues and
    /// DuplicateNamesAndWhere on each call. Rows are read top to bottom. Batching state (the open
    /// opening item, its flows, hideRow and previousLineItem) carries from row to row, so the order
    /// of rows decides what becomes a balance.
    /// </summary>
    public void Parse(List<string> modelItems)
    {
        string formula = null;
        string previousLineItem = "";
        ParsedFormulaProperties batchedOpeningFormula = null;
        var batchedFlows = new List<ParsedFormulaProperties>();
        var cellsSeenSoFar = new Dictionary<string, List<RangeEither>>();
        int hideRow = 0;
        string currName = "";
        _openingClosingPairs = new Dictionary<ParsedFormulaProperties, ParsedFormulaProperties>();
        _parsedFormulas = new List<ParsedFormulaProperties>();
        batchedFlows = new List<ParsedFormulaProperties>();
        _seriesInputValues = new Dictionary<string, SeriesInputValue>();
        _constantInputValuesOrFormulas = new Dictionary<string, ConstantInput>();
        var timeAxis = _blockToIngest.Worksheet.TimeAxis;
        // topRow is where the item region starts; table headings are read from the row above it.
        int topRow = getTopRow(_blockToIngest, _nameCol, _firstFormulaRow, _firstTimeCol);
        string prevName;
        List<string> columnInputNames;
        object[] columnInputValues;
        for (int row = 1; row <= _blockToIngest.RowCount; row++)
        {
            bool namedRangeFound = false;
            prevName = currName;
            currName = Convert.ToString(nameInRow(row));
            // there's a convention in some financial models for '<name> POS' to mean
            // 'the same as <name>, redefined to be constrained to be positive'.
            // we should do something better in the long term
            if (currName == prevName + " POS" && _parsedFormulas.Count > 0 && _parsedFormulas.Last().Name == prevName)
            {
                // For example, a row "Cash POS" directly after a parsed "Cash" flips the sign of
                // that formula and adds no item of its own.
                _parsedFormulas.Last().FlipFormulaSign();
                continue;
            }
            _blockToIngest.RowNumber(row);
            // A new ingester is made for each row; hideRow carries the row of the last opening
            // item, and the setter rewires the UserInputNeeded forwarding.
            _fIngester = new LineItemIngester(_blockToIngest.RowNumber(row), _nameCol, _constCol, _firstTimeCol, _lastTimeCol, _rowTotalCol, _namedRanges, hideRow, modelItems);
            // Set true exactly when no opening item is batched.
            _fIngester.SkipFASTIngredients = batchedOpeningFormula is null;
            formula = _fIngester.ParsedFormula;
            _fIngester.UnitsText = unitsTextOfRow(_blockToIngest, row);
            mergeDictionary(NamedRangesFound, _fIngester.NamedRangesFound);
            // The row right after a standalone "X POS" item is skipped when it is named "X";
            // previousLineItem is cleared on every row, so the skip reaches only one row.
            if ((!string.IsNullOrEmpty(currName)) && previousLineItem == currName)
            {
                previousLineItem = "";
                continue;
            }
            previousLineItem = "";
            if (_fIngester.IsTableInput(topRow))
            {
                // A table name already recorded in cellsSeenSoFar makes the row contribute
                // nothing.
                if (cellsSeenSoFar.ContainsKey(currName))
                    continue;
                // Builds one element name per non-blank heading, reading rightwards from the first
                // time column in the row above topRow.
                var columnInputHeadings = appendColumnElementHeadings(currName, topRow - 1, _firstTimeCol);
                if (columnInputHeadings is null)
                {
                    var err = new IngestionError(_blockToIngest.WorkSheetName(), _blockToIngest.Cells(row, 1), currName + " seems to be a table but not all the columns for it have headings");
                    err.Name = currName;
                    if (_fIngester.IsConstantFormula)
                    {
                        err.CellReference = _blockToIngest.Cells(row, _constCol).FullAddress;
                        err.Formula = _blockToIngest.Cells(row, _constCol).Formula;
                    }
                    else
                    {
                        err.CellReference = _blockToIngest.Cells(row, _firstTimeCol).FullAddress;
                        err.Formula = _blockToIngest.Cells(row, _firstTimeCol).Formula;
                    }
                    _errorsFound.Add(err);
                }
                else
                {
                    columnInputNames = columnInputHeadings.ToList();
                    // Repeated headings would produce repeated element names, which Dictionary.Add
                    // rejects as keys, so the row is reported and skipped.
                    if (columnInputNames.Distinct().Count() < columnInputNames.Count)
                    {
                        _errorsFound.Add(new IngestionError(_blockToIngest.WorkSheetName(), _blockToIngest.Cells(row, 1), currName + " seems to be a table but some of the column headings are duplicated"));
                        continue;
                    }
                    // Table rows read one cell per heading without skipping narrow columns, so
                    // value i lines up with heading i.
                    columnInputValues = grabConstantValuesOrFormulas(_blockToIngest.RowNumber(row), _firstTimeCol - 1, true, columnInputNames.Count);
                    if (columnInputValues is null && !string.IsNullOrEmpty(formula))
                    {
                        _constantInputValuesOrFormulas.Add(currName, new ConstantInput(formula, _fIngester.ExcelSource));
                        addFoundName(cellsSeenSoFar, currName, _blockToIngest.RowNumber(row));
                    }
                    // Each element name, such as "Rate(A)", becomes its own constant input holding
                    // the cell under its heading.
                    for (int columnIndex = 0, loopTo = columnInputNames.Count - 1; columnIndex <= loopTo; columnIndex++)
                        _constantInputValuesOrFormulas.Add(columnInputNames[columnIndex], new ConstantInput(columnInputValues[columnIndex], _fIngester.ExcelSource));
                    addFoundName(cellsSeenSoFar, currName, _blockToIngest.RowNumber(row));
                    continue;
                }
            }
            // A row that may be one slot of an array formula is applied to the whole array only if
            // a subscriber agrees; the name is then recomputed from the row by GetNameIfArray.
            if (_fIngester.CouldBeArrayFormula && !_fIngester.IsConstantInput && !_fIngester.IsSeriesInput)
            {
                if (!userWantsToUseForAllArrayElements(currName))
                    continue;
                currName = LineItemIngester.GetNameIfArray(_blockToIngest.RowNumber(row), _nameCol);
            }

            if (_fIngester.IsConstantInput)
            {
                // A name already recorded in cellsSeenSoFar skips the row, so the first constant
                // for a name wins.
                if (cellsSeenSoFar.ContainsKey(currName))
                    continue;
                // Values run from the first time column to the row's last used column, skipping
                // narrow columns; if none can be read, the formula text is stored instead when
                // there is one.
                var constantInputValues = grabConstantValuesOrFormulas(_blockToIngest.RowNumber(row), _firstTimeCol - 1, false);
                if (constantInputValues is null)
                {
                    if (!string.IsNullOrEmpty(formula))
                    {
                        _constantInputValuesOrFormulas.Add(currName, new ConstantInput(formula, _fIngester.ExcelSource));
                        addFoundName(cellsSeenSoFar, currName, _blockToIngest.RowNumber(row));
                    }
                }
                else
                {
                    _constantInputValuesOrFormulas.Add(currName, new ConstantInput(constantInputValues, _fIngester.ExcelSource));
                    addFoundName(cellsSeenSoFar, currName, _blockToIngest.RowNumber(row));
                }
            }
            else if (!string.IsNullOrEmpty(currName) && _fIngester.IsSeriesInput)
            {
                // The first series row for a name wins; it is also recorded as a FAST ingredient
                // unless one already exists under that name.
                if (!_seriesInputValues.ContainsKey(currName))
                {
                    _seriesInputValues.Add(currName, new SeriesInputValue(timeAxis, _fIngester.SeriesInputValues, _fIngester.ExcelSource, _fIngester.UnitsText));
                    addFoundName(cellsSeenSoFar, currName, _blockToIngest.RowNumber(row));
                    if (!_fastIngredients.ContainsKey(currName))
                        _fastIngredients.Add(currName, _fIngester);
                }
            }
            else
            {
                if (_fIngester.FormulaIsFASTIngredient)
                {
                    // The raw name from the row is used here, not currName, so a name rewritten
                    // for an array above does not change the ingredient key.
                    string nameInRowResult = nameInRow(row);
                    if ((!string.IsNullOrEmpty(nameInRowResult)) && !_fastIngredients.ContainsKey(nameInRowResult))
                        _fastIngredients.Add(nameInRow(row), _fIngester);
                }

                if (!string.IsNullOrEmpty(_fIngester.ErrorFound))
                {
                    var errorFound = new IngestionError(_blockToIngest.WorkSheetName(), _blockToIngest.Cells(row, 1), _fIngester.ErrorFound);
                    errorFound.Name = currName;
                    // The reported cell and formula come from the constant column for a constant
                    // formula and from the first time column otherwise.
                    if (_fIngester.IsConstantFormula)
                    {
                        errorFound.CellReference = _blockToIngest.Cells(row, _constCol).FullAddress;
                        errorFound.Formula = _blockToIngest.Cells(row, _constCol).Formula;
                    }
                    else
                    {
                        errorFound.CellReference = _blockToIngest.Cells(row, _firstTimeCol).FullAddress;
                        errorFound.Formula = _blockToIngest.Cells(row, _firstTimeCol).Formula;
                    }
                    _errorsFound.Add(errorFound);
                }

                // handle blank row
                if (formula == "")
                {
                    // An empty formula marks a blank row, which ends any open batch: the opening
                    // item goes in first, then its flows that are not FAST ingredients, and the
                    // row itself adds nothing.
                    if (batchedOpeningFormula is object)
                    {
                        _parsedFormulas.Add(batchedOpeningFormula);
                        _parsedFormulas.AddRange(batchedFlows.Where((x) => !x.IsFASTIngredient));
                        batchedFlows = new List<ParsedFormulaProperties>();
                        batchedOpeningFormula = null;
                        namedRangeFound = true;
                    }
                }
                else
                {
                    // duplicate name, find unused name
                    if (!_fIngester.FormulaIsFASTIngredient && cellsSeenSoFar.ContainsKey(currName))
                    {
                        // The earlier name gets this row appended too, so it shows up in
                        // DuplicateNamesAndWhere, and the row continues under a fresh name such as
                        // "Revenue (1)".
                        addFoundName(cellsSeenSoFar, currName, _blockToIngest.RowNumber(row));
                        currName = findUnusedName(cellsSeenSoFar.Keys.ToList(), currName);
                        addFoundName(cellsSeenSoFar, currName, _blockToIngest.RowNumber(row));
                    }
                    // The formula is not empty here, so this flush covers a null formula.
                    if (string.IsNullOrEmpty(formula) && batchedOpeningFormula is object)
                    {
                        _parsedFormulas.Add(batchedOpeningFormula);
                        _parsedFormulas.AddRange(batchedFlows.Where((x) => !x.IsFASTIngredient));
                        batchedFlows = new List<ParsedFormulaProperties>();
                        batchedOpeningFormula = null;
                        namedRangeFound = true;
                    }
                    // handle closing formula
                    if (batchedOpeningFormula is object)
                    {
                        // With a batch open, a row that may close it completes the group; any
                        // other row joins the batch as a flow.
                        if (_fIngester.PossibleClosingFormula)
                        {
                            // The closing row number comes from the name column cell, while
                            // openings and flows take theirs from column 1; a null row aborts
                            // Parse with an exception.
                            int? rowCols = _blockToIngest.Cells(row, _nameCol).Row;
                            if (rowCols is null)
                                throw new CalmetoReportException("Excel not responding");
                            var closingFormula = new ParsedFormulaProperties(currName, formula, unitsTextOfRow(_blockToIngest, row), (int)rowCols, _fIngester);
                            if (isCorkscrew(batchedOpeningFormula, batchedFlows, closingFormula))
                            {
                                closingFormula.IsBalance = true;
                                // Inside a balance the opening is implicit: with opening "Cash
                                // b/f", "[Cash b/f]+[Receipts]" becomes "BEG()+[Receipts]", and
                                // the opening item itself is not added.
                                closingFormula.Formula = closingFormula.Formula.Replace("[" + batchedOpeningFormula.Name + "]", "BEG()");
                                _parsedFormulas.Add(closingFormula);
                                namedRangeFound = true;
                                _openingClosingPairs.Add(batchedOpeningFormula, closingFormula);
                            }
                            else
                            {
                                // Without a corkscrew, the opening and closing items are added as
                                // ordinary items in row order.
                                _parsedFormulas.Add(batchedOpeningFormula);
                                _parsedFormulas.Add(closingFormula);
                                namedRangeFound = true;
                            }
                            // In both cases the flows are added after the closing item, leaving
                            // FAST ingredients out.
                            _parsedFormulas.AddRange(batchedFlows.Where((x) => !x.IsFASTIngredient));
                            namedRangeFound = true;
                            batchedOpeningFormula = null;
                            closingFormula = null;
                            batchedFlows = new List<ParsedFormulaProperties>();
                        }
                        else
                        {
                            int? oRows = _blockToIngest.Cells(row, 1).Row;
                            if (oRows is null)
                                throw new CalmetoReportException("Excel not responding");
                            var flowItem = new ParsedFormulaProperties(currName, formula, unitsTextOfRow(_blockToIngest, row), (int)oRows, _fIngester);
                            batchedFlows.Add(flowItem);
                        }
                    }

                    // handle opening formula
                    if (_fIngester.CouldBeOpeningFormula)
                    {
                        // A new opening row first flushes any open batch, then starts a fresh one
                        // with no flows.
                        if (batchedOpeningFormula is object)
                        {
                            _parsedFormulas.Add(batchedOpeningFormula);
                            namedRangeFound = true;
                            _parsedFormulas.AddRange(batchedFlows.Where((x) => !x.IsFASTIngredient));
                            batchedFlows = new List<ParsedFormulaProperties>();
                            batchedOpeningFormula = null;
                        }
                        int? arows = _blockToIngest.Cells(row, 1).Row;
                        if (arows is null)
                            throw new CalmetoReportException("Excel not responding");
                        batchedOpeningFormula = new ParsedFormulaProperties(currName, formula, unitsTextOfRow(_blockToIngest, row), (int)arows, _fIngester);
                        // hideRow passes this row number to every later row's ingester until
                        // another opening replaces it.
                        hideRow = batchedOpeningFormula.RowOneBased;
                        batchedFlows = new List<ParsedFormulaProperties>();
                    }
                    if (string.IsNullOrEmpty(formula))
                    {
                        if (!string.IsNullOrEmpty(_fIngester.ErrorFound))
                        {
                            _errorsFound.Add(new IngestionError(_blockToIngest.WorkSheetName(), _blockToIngest.Cells(row, 1), _fIngester.ErrorFound));
                        }
                    }
                    else if (!namedRangeFound && batchedOpeningFormula is null)
                    {
                        // Only a row that neither flushed a batch nor belongs to an open one
                        // becomes a standalone item. A constant-column formula adds a second item
                        // named with the " const" suffix. A name like "Debt POS" stores "Debt", so
                        // a following "Debt" row is skipped.
                        int? orows = _blockToIngest.Cells(row, 1).Row;
                        if (orows is null)
                            throw new CalmetoReportException("Excel not responding");
                        string unitsOfRow = unitsTextOfRow(_blockToIngest, row);
                        var item = new ParsedFormulaProperties(currName, formula, unitsOfRow, (int)orows, _fIngester);
                        _parsedFormulas.Add(item);
                        if (!string.IsNullOrEmpty(_fIngester.ParsedConstantFormula))
                            _parsedFormulas.Add(new ParsedFormulaProperties(nameWithConstSuffix(currName), _fIngester.ParsedConstantFormula, unitsOfRow, (int)orows, _fIngester));
                        // this is a little bit hacky. We should rethink our handling of POS more systematically 
                        if (currName.EndsWith(" POS"))
                            previousLineItem = currName.Substring(0, currName.Length - "POS".Length - 1);
                    }
                }
                // Walks back from the newest item, giving the worksheet name to each item with no
                // group name, and stops at the first that has one, so only items added since the
                // last pass are labelled.
                for (int groupIndex = _parsedFormulas.Count - 1; groupIndex >= 0 && string.IsNullOrEmpty(_parsedFormulas[groupIndex].PossibleGroupName); groupIndex -= 1)
                {
                    _parsedFormulas[groupIndex].PossibleGroupName = _blockToIngest.WorkSheetName();
                }
            }
        }

        // post loop batched items
        if (batchedOpeningFormula is object && !string.IsNullOrEmpty(currName))
        {
            // A batch still open at the end is added opening first, then its non-FAST flows, each
            // grouped under the worksheet; this needs the last row's name to be non-empty.
            foreach (var item in batchedFlows.Where((x) => !x.IsFASTIngredient).Prepend(batchedOpeningFormula))
            {
                _parsedFormulas.Add(item);
                item.PossibleGroupName = _blockToIngest.WorkSheetName();
            }
        }

        var parsedFormulaNames = ParsedFormulas.Select(x => x.Name).ToList();
        var seriesInputNames = SeriesInputValues.Keys.ToList();
        var constNames = ConstantInputValues.Keys.ToList();
        // This runs after all rows and the final flush, because it checks names against the
        // finished result lists.
        setValuesForFASTIngredients(parsedFormulaNames, seriesInputNames, constNames, FASTIngredients);

        // Only names recorded at more than one cell are kept, with every cell where they were
        // seen.
        DuplicateNamesAndWhere = new Dictionary<string, List<RangeEither>>();
        foreach (var kvp in cellsSeenSoFar)
        {
            if (kvp.Value.Count > 1)
                DuplicateNamesAndWhere.Add(kvp.Key, kvp.Value);
        }
    }

    internal static string nameWithConstSuffix(string nme)
    {
        // For example, "Tax rate" becomes "Tax rate const".
        return nme + " const";
    }

    /// <summary>
    /// Finds the top of the name column's CurrentRegion around the block's row, provided the cell
    /// just above it in the first time column has a value. If that cell is empty, the search
    /// restarts two rows higher: a region starting at row 10 with row 9 empty there is retried from
    /// row 8. A missing block position, or a region starting in row 1 or 2, returns defaultTopRow.
    /// </summary>
    private static int getTopRow(RangeEither blockToIngest, int nameCol, int defaultTopRow, int firstTimeCol)
    {
        var column = blockToIngest.Column;
        var row = blockToIngest.Row;
        if (row is null || column is null)
        {
            return defaultTopRow;
        }

        var sheet = blockToIngest.Worksheet;
        var topRow = sheet.Cells(row.Value, nameCol).CurrentRegion.Row.GetValueOrDefault();
        if (topRow <= 2)
        {
            return defaultTopRow;
        }

        if (sheet.Cells(topRow - 1, firstTimeCol).Value is null)
        {
            return getTopRow(sheet.Cells(topRow - 2, 1), nameCol, defaultTopRow, firstTimeCol);
        }

        return topRow;
    }

    /// <summary>
    /// Skips any ingredient already produced as a parsed formula, series input or constant input;
    /// the rest read the constant column when the formula is a constant one and series inputs
    /// otherwise.
    /// </summary>
    private static void setValuesForFASTIngredients(List<string> parsedFormulaNames, List<string> seriesInputNames, List<string> constNames, Dictionary<string, LineItemIngester> ingredients)
    {
        foreach (KeyValuePair<string, LineItemIngester> kvp in ingredients)
        {
            string key = kvp.Key;
            if (!parsedFormulaNames.Contains(key) && !seriesInputNames.Contains(key) && !constNames.Contains(key))
            {
                if (kvp.Value.IsConstantFormula)
                    kvp.Value.ReadValueInConstantColumn();
                else
                    kvp.Value.setSeriesInputs();
            }
        }
    }
    /// <summary>
    /// Creates the list on a name's first sighting and appends every later cell, so a list longer
    /// than one marks a duplicate.
    /// </summary>
    private static void addFoundName(Dictionary<string, List<RangeEither>> namesAlreadyFound, string itemName, RangeEither rngFound)
    {
        if (namesAlreadyFound.ContainsKey(itemName) == false)
        {
            namesAlreadyFound.Add(itemName, new List<RangeEither>());
        }
        namesAlreadyFound[itemName].Add(rngFound);
    }

    /// <summary>
    /// Set by Parse, and null until Parse has run.
    /// </summary>
    public Dictionary<string, List<RangeEither>> DuplicateNamesAndWhere { get; private set; }

    /// <summary>
    /// Reads headings rightwards from firstCol until the first empty cell: with base "Rate",
    /// headings A and B give "Rate(A)" and "Rate(B)", and an empty base gives no names.
    /// </summary>
    private IEnumerable<string> appendColumnElementHeadings(string itemName, int colHeadingsRow, int firstCol)
    {
        var selRng = _blockToIngest.Worksheet.Cells(colHeadingsRow, firstCol);
        var elementNames = new List<string>();
        string baseName = itemName.Trim();
        if (string.IsNullOrEmpty(baseName))
            return Enumerable.Empty<string>();
        int i = 0;
        bool blankFoundInRow = false;
        do
        {
            var testCell = selRng.Offset(0, i);
            if (testCell.Value is null)
            {
                blankFoundInRow = true;
            }
            else if (baseName.EndsWith(")"))
            {
                // A base already ending in ")" gains another index, so "Rate(X)" with heading A
                // gives "Rate(X,A)".
                elementNames.Add(baseName.Trim(')') + "," + testCell.Value.ToString() + ")");
            }
            else
            {
                elementNames.Add(baseName + "(" + testCell.Value.ToString() + ")");
            }
            i += 1;
        }
        while (!blankFoundInRow);

        return elementNames;
    }

    private bool userWantsToUseForAllArrayElements(string varName)
    {
        return RaisePossibleArrayEvent("You modified the formula for " + varName + " but it appears to be part of an array. Do you want to modify the formula for all parts of the array? If you say no, Openbox will not apply your changes.");
    }

    /// <summary>
    /// Tries "name (1)", "name (2)" and so on, returning the first that is not in the list; with
    /// "Revenue" and "Revenue (1)" taken it returns "Revenue (2)".
    /// </summary>
    private static string findUnusedName(List<string> namesAlreadyFound, string tName)
    {
        int x = 1;
        string ret;
        do
        {
            ret = tName + " (" + x.ToString() + ")";
            x += 1;
        }
        while (namesAlreadyFound.Contains(ret));

        return ret;
    }

    /// <summary>
    /// A batch is a corkscrew only if it has at least one flow and every flow sits above the
    /// closing row; the opening row itself is not checked.
    /// </summary>
    private bool isCorkscrew(ParsedFormulaProperties possibleOpening, List<ParsedFormulaProperties> possibleFlows, ParsedFormulaProperties possibleClosing)
    {
        int closingRow = possibleClosing.RowOneBased;
        if (possibleFlows is null || possibleFlows.Any() == false)
        {
            return false;
        }

        foreach (ParsedFormulaProperties r in possibleFlows)
        {
            if (r.RowOneBased >= closingRow)
            {
                return false;
            }
        }
        return true;
    }

    private void _fIngester_UserInputNeeded(string UserMessage, string WorksheetWithIssue, RowAndColFromCellRef CellWithIssue, ref string UserResponse, ref bool UserCancel)
    {
        // Passes the question on unchanged; the ref arguments let a subscriber's answer and cancel
        // flag flow back to the ingester.
        UserInputNeeded?.Invoke(UserMessage, WorksheetWithIssue, CellWithIssue, ref UserResponse, ref UserCancel);
    }

    ///---Expose some functionality to outside world
    public bool ErrorsFoundDuringIngestion => _errorsFound.Count > 0;

    public List<IngestionError> ErrorList => _errorsFound;

    // Tidy up line items that replace opening balance refs with BEG()
    public void CheckForOpeningBalanceRefs()
    {
        string openingBalanceRef = null;
        // Before Parse, or when no corkscrew was found, there is nothing to do.
        if (_openingClosingPairs is null || _openingClosingPairs.Count == 0 || _parsedFormulas is null)
        {
            return;
        }

        // For each corkscrew, non-balance items that refer to the opening item are pointed at the
        // closing balance instead, so [Cash b/f] becomes BEG([Cash c/f]). Balances are skipped
        // because Parse already replaced their opening reference with BEG().
        foreach (var kvp in _openingClosingPairs)
        {
            openingBalanceRef = kvp.Key.Name;
            foreach (ParsedFormulaProperties pfp in _parsedFormulas)
            {
                if (!pfp.IsBalance && pfp.PrecedentNames is object && pfp.PrecedentNames.Contains(openingBalanceRef))
                {
                    pfp.ReplacePrecedent(openingBalanceRef, "BEG([" + kvp.Value.Name + "])");
                }
            }
        }
    }
    /// <summary>
    /// Uses the cell's text, trimmed and stripped of outer brackets; if that text is null, it falls
    /// back to the raw value of the cell to the left, or to an empty string in the first column.
    /// </summary>
    private string nameInRow(int pRow)
    {
        var nameC = _blockToIngest.Cells(pRow, _nameCol);
        string nme = Convert.ToString(nameC.Text);
        if (nme is null && _nameCol > 1)
            return (string)_blockToIngest.Cells(pRow, _nameCol - 1).Value;
        if (nme is null)
            return "";
        return TrimSpacesAndMatchingSquareBrackets(nme);
    }

    public event UserInputNeededEventHandler UserInputNeeded;
    public delegate void UserInputNeededEventHandler(string UserMessage, string WorksheetWithIssue, RowAndColFromCellRef CellWithIssue, ref string UserResponse, ref bool UserCancel);



    /// <summary>
    /// A series input as stored by Parse: the worksheet's time axis together with the row's values,
    /// their source and the units text.
    /// </summary>
    public class SeriesInputValue
    {
        internal SeriesInputValue(TimeAxis pAxis, List<object> pValues, IExcelSource excelSource, string unit)
        {
            axis = pAxis;
            values = pValues;
            ExcelSource = excelSource;
            Unit = unit;
        }

        public List<object> values { get; }

        public IExcelSource ExcelSource { get; }

        public TimeAxis axis { get; }

        public string Unit { get; }
    }
}
