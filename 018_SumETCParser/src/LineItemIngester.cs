/*
 * Turns one spreadsheet row's formula into a formula written in bracketed row labels, and collects
 * the labels that formula depends on. The constructor records the row, the column layout (label,
 * constant, time and total columns) and the named ranges. Reading ParsedFormula first sorts the
 * row into constant input, series input or formula. It then parses the formula with XLParser and
 * flags whether the row may open or close a balance block. Finally it walks the parse tree through
 * the convert* methods, which map cell references to labels, ranges to lists through the
 * multi-cell parser, and functions to their target forms. Most failures set ErrorFound and yield
 * "" rather than throwing. Unlabelled cells raise UserInputNeeded, either directly or relayed from
 * the multi-cell parser.
 */
#nullable disable
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Irony.Parsing;
using NetOffice.ExcelApi;
using XLParser;


/// <summary>
/// Every field below belongs to the row given to the constructor. ErrorFound, _lastRowSummed and
/// _namedRangesFound keep their values from earlier calls, while _precedentNames is recreated on
/// each read of ParsedFormula.
/// </summary>
public class LineItemIngester
{
  /// <summary>
  /// Sheet column holding the row's label; guessName reads it and checkIfFormulaIsFASTIngredient
  /// compares it with the constant and first time columns.
  /// </summary>
  private int _nameCol;
  private int _firstTimeColumn;
  /// <summary>
  /// Count of time columns, lastTimeColumn - firstTimeColumn + 1; for example, columns 10 to 21
  /// give 12.
  /// </summary>
  private int _noOfColumns;
  /// <summary>
  /// A reference into this column becomes SUM(ALLVALUES([label])) instead of a per-period
  /// reference.
  /// </summary>
  private int _rowTotalColumn;
  /// <summary>
  /// A value of zero or less means the row has no constant column, and the constant formula is then
  /// taken as "".
  /// </summary>
  private int _constColumn;
  private WorksheetEither _baseSheet;
  private WorkbookEither _baseBook;
  /// <summary>
  /// Maps a name's text to its workbook name; when this is null, every named-range reference sets
  /// ErrorFound.
  /// </summary>
  private Dictionary<string, NameEither> _namedRanges;
  private bool _formulaIsFASTIngredient;
  private ParseTreeNode _parseRootNode;
  /// <summary>
  /// Set by checkForPossibleOpeningFormula; the closing check runs only when this is false.
  /// </summary>
  private bool _possibleOpeningFormula;
  private bool _possibleClosingFormula;
  /// <summary>
  /// First row of the candidate block; the closing checks require the summed or added rows to start
  /// here.
  /// </summary>
  private int _possibleOpeningFormulaRow;


  /// <summary>
  /// Labels already known to the model; checkForModifierEnding consults them before stripping a "
  /// POS" or " BEG" suffix.
  /// </summary>
  private readonly List<string> modelItems;

  /// <summary>
  /// Written only when isSUMOfAbove succeeds, so after a failed check it still holds the earlier
  /// value.
  /// </summary>
  private int _lastRowSummed;
  /// <summary>
  /// Null until ParsedFormula runs; the conversion methods add to it, so they rely on ParsedFormula
  /// having created it first.
  /// </summary>
  private List<string> _precedentNames;

  /// <summary>
  /// Many conversion steps write a message here and return "" instead of throwing. Callers must
  /// check it after reading ParsedFormula, because nothing in this class clears it.
  /// </summary>
  public string ErrorFound;
  /// <summary>
  /// Skip special items like CLOSE. They will be handled elsewhere.
  /// </summary>
  public bool SkipFASTIngredients { get; set; }

  private MultiCellRangeParser withEventsField__multiCellParser;
  internal MultiCellRangeParser _multiCellParser
  {
    get => withEventsField__multiCellParser;
    // The setter moves the UserInputNeeded subscription from the old parser to the new one, so
    // only the current parser relays prompts into this instance.
    set
    {
      if (withEventsField__multiCellParser != null)
        withEventsField__multiCellParser.UserInputNeeded -= _multiCellParser_UserInputNeeded;
      withEventsField__multiCellParser = value;
      if (withEventsField__multiCellParser != null)
        withEventsField__multiCellParser.UserInputNeeded += _multiCellParser_UserInputNeeded;
    }
  }
  /// <summary>
  /// Wraps the entire row, so column arguments are sheet column numbers used with row index 1.
  /// </summary>
  private RowFormulaAndValueWrapper _rowWrapper;
  /// <summary>
  /// The cell's formula as it was at construction; it is used only in exception messages.
  /// </summary>
  private string _baseFormulaToParse;
  public List<string> PrecedentNames => _precedentNames;

  public bool FormulaIsFASTIngredient => _formulaIsFASTIngredient;

  /// <summary>
  /// Null until ParsedFormula reaches the parse step.
  /// </summary>
  public ParseTreeNode ParseTree => _parseRootNode;

  public int LastRowSummed => _lastRowSummed;
  public bool CouldBeOpeningFormula => _possibleOpeningFormula;
  private void checkForPossibleOpeningFormula(ParseTreeNode formulaRootNode, int currentRow)
  {
    // A row may open a block in two ways: it is an IF whose else-branch takes the previous-period
    // column, or its leading reference points to that column on a lower row.
    _possibleOpeningFormula = isIFFlagOpeningBalance(formulaRootNode) || isLag1FormulaBelow(formulaRootNode, currentRow);
  }

  /// <summary>
  /// Strips the leading '=' node, then expects Formula → child → child to be a
  /// ReferenceFunctionCall named "IF(" with exactly three arguments. The leftmost leaf of the third
  /// argument must be a cell in the column just before the first time column. Example: with the
  /// first time column 10, =IF(flag,0,I20) gives column 9 and returns true. Any missing node is
  /// caught and gives false.
  /// </summary>
  private bool isIFFlagOpeningBalance(ParseTreeNode formulaRootNode)
  {
    switch (XLParser.ExcelFormulaParser.Type(formulaRootNode))
    {
      case "FormulaWithEq":
        return isIFFlagOpeningBalance(formulaRootNode.ChildNodes[1]);
      case "Formula":
        ParseTreeNode IFfunction;
        try
        {
          IFfunction = formulaRootNode.ChildNodes[0].ChildNodes[0];
          if (XLParser.ExcelFormulaParser.Type(IFfunction) != "ReferenceFunctionCall") return false;
        }
        catch (Exception)
        {
          return false;
        }

        try
        {
          var functionName = IFfunction.ChildNodes[0].ChildNodes[0];
          // A name node that has children is not a plain IF token, so the check fails.
          if (functionName.ChildNodes.Count > 0 || functionName.Token.Text.ToUpper() != "IF(")
            return false;
        }
        catch (Exception)
        {
          return false;
        }

        var arguments = IFfunction.ChildNodes[1];
        if (arguments.ChildNodes.Count != 3)
          return false;

        // Takes the leftmost leaf, so for I20+1 the cell checked is I20.
        var finalArg = findLeaf(arguments.ChildNodes[2]);
        if (XLParser.ExcelFormulaParser.Type(finalArg) != "CellToken")
          return false;
        var priorValueRR = new RowAndColFromCellRef(finalArg.Token.Text.ToUpper());
        int priorVCol = priorValueRR.Column;
        // The prior-period column is the one directly left of the first time column, e.g. 9 when
        // time starts at 10.
        int myCol = _firstTimeColumn - 1;
        return priorVCol == myCol;
    }
    return false;

  }
  /// <summary>
  /// Follows the first child down to a leaf; a node without children is returned as it is.
  /// </summary>
  private ParseTreeNode findLeaf(ParseTreeNode pNode)
  {
    if (pNode.ChildNodes.Count > 0)
      return findLeaf(pNode.ChildNodes[0]);
    return pNode;
  }

  /// <summary>
  /// True when the formula's leftmost leaf is a cell in the column before the first time column on
  /// a row below the current one. Example: current row 15, time from column 10, =I18 gives column 9
  /// and row 18 &gt; 15, so true. Any exception while reading the leaf gives false.
  /// </summary>
  private bool isLag1FormulaBelow(ParseTreeNode formulaRootNode, int currentRow)
  {
    switch (XLParser.ExcelFormulaParser.Type(formulaRootNode))
    {
      case "FormulaWithEq":
        return isLag1FormulaBelow(formulaRootNode.ChildNodes[1], currentRow);
      case "Formula":
        try
        {
          var priorValueRR = new RowAndColFromCellRef(findLeaf(formulaRootNode).Token.Text.ToUpper());
          var priorVRow = priorValueRR.Row;
          int priorVCol = priorValueRR.Column;
          int myCol = _firstTimeColumn - 1;
          return priorVCol == myCol && priorVRow > currentRow;
        }
        catch (Exception)
        {
          return false;
        }
    }
    return false;

  }
  /// <summary>
  /// Succeeds when the earliest row covered by any SUM range inside the formula equals the opening
  /// row. Example: opening row 10, current row 15, =SUM(J10:J14) gives first row 10 and last row
  /// 14, so the result is true and _lastRowSummed is 14.
  /// </summary>
  private bool isSUMOfAbove(ParseTreeNode formulaRootNode, int possibleOpeningFormulaRow, int myRow)
  {
    switch (XLParser.ExcelFormulaParser.Type(formulaRootNode))
    {
      case "FormulaWithEq":
        return isSUMOfAbove(formulaRootNode.ChildNodes[1], possibleOpeningFormulaRow, myRow);
      case "Formula":
        break;
      default:
        return false;
    }

    int lastRowSummed = findLastRowAllSums(formulaRootNode, possibleOpeningFormulaRow, myRow);
    int firstRowSummed = findFirstRowAllSums(formulaRootNode, possibleOpeningFormulaRow, myRow);
    // The values 1000000 and -1 are the sentinels the two finders return when no SUM range
    // qualified.
    if (lastRowSummed < 0 || firstRowSummed >= 1000000) return false;
    if (firstRowSummed != possibleOpeningFormulaRow) return false;
    _lastRowSummed = lastRowSummed;
    return true;
  }

  /// <summary>
  /// Function tokens include the opening bracket, so the first four characters must be "SUM(".
  /// "SUMPRODUCT(" gives "SUMP" and is rejected. The length check keeps Left from running on a
  /// shorter token.
  /// </summary>
  private static bool tokenIsSum(ParseTreeNode formulaRootNode)
  {
    if (formulaRootNode.ChildNodes == null || formulaRootNode.ChildNodes.Count == 0 || formulaRootNode.ChildNodes[0].Token == null)
      return false;
    string token = formulaRootNode.ChildNodes[0].Token.Text;
    if (string.IsNullOrEmpty(token)) return false;
    if (token.Length < 4) return false;
    return Strings.Left(formulaRootNode.ChildNodes[0].Token.Text.ToUpper(), 4) == "SUM(";
  }
  /// <summary>
  /// At a SUM call, this parses the first reference-function child of its arguments (a range) with
  /// the multi-cell parser. It accepts the range only when the range starts at or after the opening
  /// row and ends above the current row. Elsewhere it returns the minimum over the children, so an
  /// out-of-window SUM yields the sentinel and does not lower the result. A SUM without a range
  /// child falls through to the recursion.
  /// </summary>
  private int findFirstRowAllSums(ParseTreeNode formulaRootNode, int possibleOpeningFormulaRow, int myRow)
  {
    if (XLParser.ExcelFormulaParser.Type(formulaRootNode) == "FunctionCall" && tokenIsSum(formulaRootNode.ChildNodes[0]))
    {
      ParseTreeNode refFunctionNode = getRefFunctionCallChild(formulaRootNode.ChildNodes[1]);
      if (refFunctionNode != null)
      {
        try
        {
          // Parse also sets FirstCell and SecondCell, which the test below reads, so it must run
          // first.
          var allrefs = _multiCellParser.Parse(refFunctionNode, _baseSheet, IsConstantFormula, myRow);
          if (!allrefs.Any())
            return 1000000;
        }
        catch (Exception)
        {
          return 1000000;
        }

        // The window is [possibleOpeningFormulaRow, myRow): for opening row 10 and current row 15,
        // J10:J14 passes and J10:J15 does not.
        if (_multiCellParser.FirstCell.Row >= possibleOpeningFormulaRow
            && _multiCellParser.SecondCell.Row < myRow)
          return _multiCellParser.FirstCell.Row;
        return 1000000;
      }
    }
    int minRownum = 1000000;
    if (formulaRootNode.ChildNodes != null)
    {
      foreach (var childNode in formulaRootNode.ChildNodes)
      {
        var childRow = findFirstRowAllSums(childNode, possibleOpeningFormulaRow, myRow);
        if (childRow < minRownum)
          minRownum = childRow;
      }
    }
    return minRownum;
  }
  /// <summary>
  /// Mirror of findFirstRowAllSums: it returns the range's last row and takes the maximum over
  /// children, with -1 as the sentinel for no match.
  /// </summary>
  private int findLastRowAllSums(ParseTreeNode formulaRootNode, int possibleOpeningFormulaRow, int myRow)
  {
    if (XLParser.ExcelFormulaParser.Type(formulaRootNode) == "FunctionCall" && tokenIsSum(formulaRootNode.ChildNodes[0]))
    {
      ParseTreeNode refFunctionNode = getRefFunctionCallChild(formulaRootNode.ChildNodes[1]);
      if (refFunctionNode != null)
      {
        try
        {
          var allrefs = _multiCellParser.Parse(refFunctionNode, _baseSheet, IsConstantFormula, myRow);
          if (!allrefs.Any())
            return -1;
        }
        catch (Exception)
        {
          return -1;
        }

        if (_multiCellParser.FirstCell.Row >= possibleOpeningFormulaRow
            && _multiCellParser.SecondCell.Row < myRow)
          return _multiCellParser.SecondCell.Row;
        return -1;
      }

    }
    int maxRownum = -1;
    if (formulaRootNode.ChildNodes != null)
    {
      foreach (var childNode in formulaRootNode.ChildNodes)
      {
        var childRow = findLastRowAllSums(childNode, possibleOpeningFormulaRow, myRow);
        if (childRow > maxRownum)
          maxRownum = childRow;
      }
    }
    return maxRownum;
  }
  /// <summary>
  /// Depth-first search in child order; returns the first ReferenceFunctionCall found, or null.
  /// </summary>
  private static ParseTreeNode getRefFunctionCallChild(ParseTreeNode parseTreeNode)
  {
    if (XLParser.ExcelFormulaParser.Type(parseTreeNode) == "ReferenceFunctionCall")
      return parseTreeNode;
    if (parseTreeNode.ChildNodes != null)
      foreach (var childNode in parseTreeNode.ChildNodes)
      {
        ParseTreeNode grandchild = getRefFunctionCallChild(childNode);
        if (grandchild != null)
          return grandchild;
      }
    return null;
  }
  /// <summary>
  /// Accepts formulas whose leaves are only cell tokens and '+'/'-' operators. There must be at
  /// least one operator, and together the cells must cover every row from the opening row to the
  /// row above. Example: opening row 10, current row 13, =J10+J11-J12 gives true. =J10 alone has no
  /// operator and gives false, and any number or function leaf rejects the formula.
  /// </summary>
  private bool isAddedList(ParseTreeNode formulaRootNode, int possibleOpeningFormulaRow, int myRow)
  {
    bool foundPlusOrMinus = false;
    switch (XLParser.ExcelFormulaParser.Type(formulaRootNode))
    {
      case "FormulaWithEq":
        return isAddedList(formulaRootNode.ChildNodes[1], possibleOpeningFormulaRow, myRow);
      case "Formula":
        break;
      default:
        return false;
    }

    List<ParseTreeNode> allChildren = AllUltimateChildren.FindAllChildren(formulaRootNode);
    List<int> rowsProcessed = new List<int>();
    foreach (var childNode in allChildren)
    {
      switch (XLParser.ExcelFormulaParser.Type(childNode))
      {
        case "CellToken":
          var rowcol = new RowAndColFromCellRef(childNode.Token.Text);
          // Only the row is checked; the column of the referenced cell is not compared.
          if (!rowInAllowedRange(rowcol, possibleOpeningFormulaRow, myRow)) return false;
          rowsProcessed.Add(rowcol.Row);
          break;
        case "+":
        case "-":
          foundPlusOrMinus = true;
          break;
        default:
          return false;
      }
    }

    if (foundPlusOrMinus)
      return listContainsAllItemsBetween(rowsProcessed, possibleOpeningFormulaRow, myRow);
    return false;
  }

  /// <summary>
  /// Repeated rows do no harm. If the opening row is not above myRow the loop is empty and the
  /// result is true.
  /// </summary>
  private bool listContainsAllItemsBetween(List<int> rowsProcessed, int possibleOpeningFormulaRow, int myRow)
  {
    for (int nextRowNum = possibleOpeningFormulaRow; nextRowNum < myRow; nextRowNum++)
    {
      if (!rowsProcessed.Contains(nextRowNum)) return false;
    }

    return true;
  }

  private bool rowInAllowedRange(RowAndColFromCellRef cellRef, int topRow, int lastRow)
  {
    return cellRef.Row >= topRow && cellRef.Row < lastRow;
  }
  private void checkForPossibleClosingFormula(ParseTreeNode formulaRootNode, int possibleOpeningFormulaRow, int myRow)
  {
    _possibleClosingFormula = formulaMayBeClosing(formulaRootNode, possibleOpeningFormulaRow, myRow);
  }

  private bool formulaMayBeClosing(ParseTreeNode formulaRootNode, int possibleOpeningFormulaRow, int myRow)
  {
    // The || short-circuits in this order, so _lastRowSummed changes only when the SUM test
    // matches.
    return isSUMOfAbove(formulaRootNode, possibleOpeningFormulaRow, myRow) ||
           isAddedList(formulaRootNode, possibleOpeningFormulaRow, myRow) ||
           isIFPlusSum(formulaRootNode, possibleOpeningFormulaRow, myRow);
  }

  /// <summary>
  /// Takes the node at the fixed path Formula → child → child → arguments → third argument → child
  /// and runs the closing tests on it again. This recognises an IF whose third branch is itself a
  /// closing formula. The recursion with formulaMayBeClosing goes deeper on each call, and any
  /// missing node gives false.
  /// </summary>
  private bool isIFPlusSum(ParseTreeNode formulaRootNode, int possibleOpeningFormulaRow, int myRow)
  {
    switch (XLParser.ExcelFormulaParser.Type(formulaRootNode))
    {
      case "FormulaWithEq":
        return isIFPlusSum(formulaRootNode.ChildNodes[1], possibleOpeningFormulaRow, myRow);
      case "Formula":
        try
        {
          return formulaMayBeClosing(formulaRootNode.ChildNodes[0].ChildNodes[0].ChildNodes[1].ChildNodes[2].ChildNodes[0], possibleOpeningFormulaRow, myRow);
        }
        catch (Exception)
        {
          return false;
        }
    }

    return false;
  }

  public bool PossibleClosingFormula => _possibleClosingFormula;
  public IExcelSource ExcelSource { get; private set; }

  /// <summary>
  /// Keyed by row label; only the first workbook name seen for each label is kept.
  /// </summary>
  private readonly Dictionary<string, NameEither> _namedRangesFound = new Dictionary<string, NameEither>();

  /// <summary>
  /// cellToParse may be any cell of the row, because its EntireRow is wrapped. Assigning
  /// _multiCellParser through the property also subscribes its UserInputNeeded relay.
  /// </summary>
  public LineItemIngester(RangeEither cellToParse, int nameColumn, int constColumn, int firstTimeColumn, int lastTimeColumn, int rowTotalColumn, Dictionary<string, NameEither> namedRanges, int possibleOpeningFormulaRow, List<string> modelItems)
  {
    RangeEither baseRow = cellToParse.EntireRow;
    _rowWrapper = new RowFormulaAndValueWrapper(baseRow);
    ExcelSource = new Ingestor.ExcelSource(cellToParse);
    _baseSheet = cellToParse.Worksheet;
    _baseBook = _baseSheet.Workbook;
    _nameCol = nameColumn;
    _firstTimeColumn = firstTimeColumn;
    _constColumn = constColumn;
    _rowTotalColumn = rowTotalColumn;
    _namedRanges = namedRanges;
    _possibleOpeningFormulaRow = possibleOpeningFormulaRow;
    this.modelItems = modelItems;
    _noOfColumns = lastTimeColumn - firstTimeColumn + 1;
    _multiCellParser = new MultiCellRangeParser(firstTimeColumn, lastTimeColumn);
    _baseFormulaToParse = cellToParse.Formula;
  }
  /// <summary>
  /// Passed to the multi-cell parser; ParsedFormula sets it true when the time cell is empty and
  /// the constant column's formula is used instead.
  /// </summary>
  public bool IsConstantFormula { get; private set; }

  public bool IsConstantInput { get; private set; }
  /// <summary>
  /// Suffixes removed from a referenced label when the bare label is already known; " BEG" also
  /// wraps the reference in BEG(...).
  /// </summary>
  private string endingPOS = " POS";
  private string endingBEG = " BEG";

  public string ParsedFormula
  {
    get
    {
      // Runs first so the SkipFASTIngredients check further down sees the current row.
      checkIfFormulaIsFASTIngredient();
      // Recreated on every read, so reading the property twice parses again and rebuilds the list.
      _precedentNames = new List<string>();
      string constFormula = "";
      if (_constColumn > 0)
        constFormula = _rowWrapper.Formula(1, _constColumn);

      var formulaToParse = _rowWrapper.Formula(1, _firstTimeColumn);

      // An INDEX in the constant column, with no formula in the first time cell, makes the row a
      // constant input whose displayed constant value is returned.
      if (constFormula.ToUpperInvariant().Contains("INDEX") && !formulaToParse.StartsWith("="))
      {
        IsConstantInput = true;
        IsSeriesInput = false;
        return _rowWrapper.Value(1, _constColumn);
      }

      // With an empty first time cell the constant column takes over. If both are empty, the row's
      // raw time values become series input and "". A non-formula constant is returned as a
      // constant input, and a constant formula goes on to parsing with IsConstantFormula true.
      if (string.IsNullOrEmpty(formulaToParse))
      {
        formulaToParse = constFormula;
        if (string.IsNullOrEmpty(formulaToParse))
        {
          setSeriesInputs(_rowWrapper, _firstTimeColumn, _noOfColumns, false);
          return formulaToParse;
        }
        IsConstantFormula = true;
        if (!formulaToParse.StartsWith("="))
        {
          IsConstantInput = true;
          return formulaToParse;
        }

      }
      else if (formulaToParse.StartsWith("="))
      {
        //Will be series formula
        if (_rowWrapper.WorksheetName.StartsWith("Inp") && !hasPrecs(formulaToParse))
        {
          setSeriesInputs(_rowWrapper, _firstTimeColumn, _noOfColumns, true);
          return formulaToParse;
        }
        // Any other time-column formula must be identical in R1C1 form across the period columns,
        // or the lastToRight special case must apply.
        if (!formulaOnlyColJOrCopiedRight(_rowWrapper, _firstTimeColumn))
        {
          ErrorFound = "The formula on sheet " + _baseSheet.Name + " row " + _rowWrapper.Row + " is not copied across";
          return "";
        }
      }
      else
      {
        // Literal values in the first time cell make the whole row series input from its raw cell
        // values.
        setSeriesInputs(_rowWrapper, _firstTimeColumn, _noOfColumns, false);
        return formulaToParse;
      }

      if (SkipFASTIngredients && _formulaIsFASTIngredient) return "";

      // The formula is checked for rejected functions before conversion, so no partial output is
      // built for it.
      _parseRootNode = XLParser.ExcelFormulaParser.Parse(formulaToParse);
      string problemFunction = containsBadFunction(_parseRootNode);
      if (!string.IsNullOrEmpty(problemFunction))
      {
        ErrorFound = "Sorry, CalmeTo cannot yet create a component with the " + problemFunction + " function.";
        return "";
      }

      // A missing row number becomes 0 for the opening check, while the closing check throws
      // instead.
      checkForPossibleOpeningFormula(_parseRootNode, _rowWrapper.Row.GetValueOrDefault());
      if (!_possibleOpeningFormula)
        checkForPossibleClosingFormula(_parseRootNode, _possibleOpeningFormulaRow, _rowWrapper.Row ?? throw new CalmetoReportException("Excel not responding"));
      string result;
      try
      {
        result = defaultNodeConverterToOBXFormula(_parseRootNode);
      }
      catch (Exception ex)
      {
        // Conversion errors are reported to telemetry and then rethrown to the caller.
        Telemetry.SubmitIssue("Could not parse this formula: " + formulaToParse);
        Telemetry.SubmitException(ex);
        throw;
      }

      if (!string.IsNullOrEmpty(constFormula) && constFormula.StartsWith("="))
        ParsedConstantFormula = setConstantFormula(constFormula);
      if (result != "" && Strings.Left(result, 1) == "=")
        return Strings.LTrim(Strings.Mid(result, 1));
      return result;
    }
  }

  /// <summary>
  /// Uses the same conversion as ParsedFormula, but conversion exceptions are only reported and ""
  /// is returned. Exceptions from the parse call itself are not caught here.
  /// </summary>
  private string setConstantFormula(string constFormula)
  {
    // Need to do all the same processing as ParsedFormula, but on constFormula
    // But then put it into a member variable instead of returning it
    string result = "";
    ParseTreeNode parseTreeNode = XLParser.ExcelFormulaParser.Parse(constFormula);
    try
    {
      result = defaultNodeConverterToOBXFormula(parseTreeNode);
      if (result != "" && Strings.Left(result, 1) == "=")
        result = Strings.LTrim(Strings.Mid(result, 1));
    }
    catch (Exception ex)
    {
      Telemetry.SubmitIssue("Could not parse this formula: " + constFormula);
      Telemetry.SubmitException(ex);
    }
    return result;
  }

  public string ParsedConstantFormula { get; private set; }

  /// <summary>
  /// A formula that fails to parse is counted as having references, so it is not treated as series
  /// input.
  /// </summary>
  private bool hasPrecs(string formulaToParse)
  {
    var formulaRootNode = XLParser.ExcelFormulaParser.Parse(formulaToParse);
    if (formulaRootNode == null)
    {
      Telemetry.SubmitIssue("Could not parse the Excel formula " + formulaToParse);
      return true;
    }
    var fa = new FormulaAnalyzer(formulaRootNode);
    return fa.ParserReferences().Any();
  }

  public bool IsSeriesInput { get; private set; }

  public List<object> SeriesInputValues { get; private set; }

  /// <summary>
  /// Fills SeriesInputValues with the raw values of the row's time columns, with no N wrapping.
  /// </summary>
  public void setSeriesInputs()
  {
    setSeriesInputs(_rowWrapper, _firstTimeColumn, _noOfColumns, false);
  }
  /// <summary>
  /// Reads columns firstTimeColumn through firstTimeColumn + noOfTimeColumns - 1; for example, 10
  /// and 12 give columns 10 to 21. Each call replaces the list. When wrapping, an empty formula is
  /// stored as "" and any other formula is passed through WrapInNFunction; otherwise cell values
  /// are stored.
  /// </summary>
  internal void setSeriesInputs(RowFormulaAndValueWrapper row, int firstTimeColumn, int noOfTimeColumns, bool wrapInNFunction)
  {
    int lastCol = firstTimeColumn + noOfTimeColumns - 1;
    SeriesInputValues = new List<object>();
    for (int col = firstTimeColumn; col <= lastCol; col++)
    {
      object value;
      if (wrapInNFunction)
      {
        var formula = row.baseRange.Cells(1, col).Formula;
        if (string.IsNullOrEmpty(formula))
          value = "";
        else
          value = FormulaInserter.WrapInNFunction(formula);
      }
      else
        value = row.baseRange.Cells(1, col).Value;
      SeriesInputValues.Add(value);
    }
    IsSeriesInput = true;
  }

  /// <summary>
  /// Pre-order search of the tree; the first rejected built-in function name found is returned, or
  /// "" when there is none.
  /// </summary>
  private static string containsBadFunction(ParseTreeNode parseRootNode)
  {
    if (XLParser.ExcelFormulaParser.IsBuiltinFunction(parseRootNode))
    {
      string badFn = badFunction(parseRootNode.FindTokenAndGetText());
      if (badFn != "")
        return badFn;
    }

    foreach (var childNode in parseRootNode.ChildNodes)
    {
      string badChild = containsBadFunction(childNode);
      if (!string.IsNullOrEmpty(badChild))
        return badChild;
    }

    return "";
  }
  private static string xlLinkLower = "ExcelLink".ToLowerInvariant();

  private static string badFunction(string possibleFn)
  {
    // Upper-cases the token and trims '(' from both ends, so "indirect(" becomes "INDIRECT"; that
    // is the only name rejected.
    string fn = possibleFn.ToUpper().Trim(new char[] { '(' });
    if (fn == "INDIRECT") return fn;
    return "";
  }
  public string UnitsText { get; internal set; }

  private static bool onlyColJ(RowFormulaAndValueWrapper pRange, int colJ)
  {
    // A null from lastToRight becomes 0; only a column number above 16350 makes this true.
    var lastTimeCol = pRange.lastToRight(colJ) ?? 0;
    return lastTimeCol > 16350;
  }

  private static bool formulaOnlyColJOrCopiedRight(RowFormulaAndValueWrapper pRange, int firstCol)
  {
    return onlyColJ(pRange, firstCol) || formulaCopiedRight(pRange, firstCol);
  }

  /// <summary>
  /// Relative references copied right keep the same R1C1 text, so equal R1C1 formulas mean the
  /// formula was copied. Example: J5 =I5+J4 and K5 =J5+K4 are both =RC[-1]+R[-1]C. An empty cell or
  /// a different R1C1 formula before the last column fails. When lastToRight gives null, the column
  /// is 0, the loop does not run and the row passes.
  /// </summary>
  private static bool formulaCopiedRight(RowFormulaAndValueWrapper pRange, int firstCol)
  {
    // Must only have Range("J:J"), or the formula in current row must be
    // copied right all the way across the homogenous periods.
    int lastTimeCol = pRange.lastToRight(firstCol) ?? 0;
    string baseFormula = pRange.FormulaR1C1(1, firstCol);
    if (lastTimeCol == firstCol) return true;
    for (int nextCol = firstCol + 1; nextCol <= lastTimeCol; nextCol++)
    {
      if (string.IsNullOrEmpty(pRange.Formula(1, nextCol)))
        return false;
      if (pRange.FormulaR1C1(1, nextCol) != baseFormula)
        return false;
    }

    return true;
  }

  /// <summary>
  /// The row counts as a FAST ingredient when the label, constant and first time columns hold the
  /// same R1C1 formula. If the first time cell is empty, only the label and constant formulas are
  /// compared. SkipFASTIngredients uses this flag to make ParsedFormula return "".
  /// </summary>
  private void checkIfFormulaIsFASTIngredient()
  {
    var formula = _rowWrapper.FormulaR1C1(1, _nameCol);
    string constFormula = "";
    if (_constColumn > 0)
      constFormula = _rowWrapper.FormulaR1C1(1, _constColumn);
    var firstTimeFormula = _rowWrapper.FormulaR1C1(1, _firstTimeColumn);
    if (string.IsNullOrEmpty(firstTimeFormula))
    {
      _formulaIsFASTIngredient = (formula == constFormula);
      return;
    }
    _formulaIsFASTIngredient = (formula == constFormula && constFormula == firstTimeFormula);
  }




  /// <summary>
  /// A Formula or Reference node whose single child has the same type is treated as a bracketed
  /// expression, and the converters re-emit the brackets.
  /// </summary>
  private bool isParentheses(ParseTreeNode input)
  {
    switch (XLParser.ExcelFormulaParser.Type(input))
    {
      case "Formula":
        return input.ChildNodes.Count == 1 & XLParser.ExcelFormulaParser.Type(input.ChildNodes[0]) == "Formula";
      case "Reference":
        return input.ChildNodes.Count == 1 & XLParser.ExcelFormulaParser.Type(input.ChildNodes[0]) == "Reference";
    }

    return false;
  }
  /// <summary>
  /// Leaves return their token text, and bracket nodes come back wrapped in "(" and ")". Other
  /// nodes concatenate their converted children, sending user functions, argument lists, references
  /// and function calls to their own converters. Function name tokens carry their "(", so
  /// SUM(J5:J8) becomes "SUM(" + converted arguments, and the caller appends ")".
  /// </summary>
  private string defaultNodeConverterToOBXFormula(ParseTreeNode parseTree)
  {
    StringBuilder returnFormula = new StringBuilder();
    if (parseTree == null) throw new ArgumentNullException();
    if (parseTree.ChildNodes == null || parseTree.ChildNodes.Count == 0)
      return parseTree.Token.Text;
    if (isParentheses(parseTree))
    {
      returnFormula.Append("(");
      returnFormula.Append(defaultNodeConverterToOBXFormula(parseTree.ChildNodes[0]));
      returnFormula.Append(")");
      return returnFormula.ToString();
    }
    foreach (var parseNode in parseTree.ChildNodes)
    {

      switch (XLParser.ExcelFormulaParser.Type(parseNode))
      {
        case "UDFunctionCall":
          returnFormula.Append(convertUserDefinedFunctionCall(parseNode, _rowWrapper.Row ?? throw new CalmetoReportException("Excel not responding")));
          break;
        case "Arguments":
          returnFormula.Append(convertArgumentsToOBXFormula(parseNode));
          break;
        case "Reference":
          returnFormula.Append(convertReferenceToOBXFormula(parseNode, _rowWrapper.Row ?? throw new CalmetoReportException("Excel not responding")));
          break;
        case "FunctionCall":
          returnFormula.Append(convertFunctionCallToOBXFormula(parseNode));
          break;
        default:
          returnFormula.Append(defaultNodeConverterToOBXFormula(parseNode));
          break;
      }
    }
    return returnFormula.ToString();
  }

  /// <summary>
  /// For a name-plus-arguments call, the default conversion of the whole node emits "NAME(" and the
  /// arguments, and this method appends the closing bracket. A failing INDEX or MATCH conversion,
  /// or any INDIRECT, sets ErrorFound and returns "". Nodes of any other shape are converted
  /// without the extra bracket.
  /// </summary>
  private string convertFunctionCallToOBXFormula(ParseTreeNode parseNode)
  {
    StringBuilder unparsedFormula = new StringBuilder();

    if (XLParser.ExcelFormulaParser.Type(parseNode) != "FunctionCall") throw new ArgumentOutOfRangeException();
    var childNodes = parseNode.ChildNodes;


    if (childNodes.Count == 2 && XLParser.ExcelFormulaParser.Type(childNodes[0]) == "FunctionName" &&
        XLParser.ExcelFormulaParser.Type(childNodes[1]) == "Arguments")
    {
      // Only ExcelFunction names are valid here; any other name node throws with the original
      // formula in the message.
      ParseTreeNode parseFunctionNode = childNodes[0].ChildNodes[0];
      if (XLParser.ExcelFormulaParser.Type(parseFunctionNode) != "ExcelFunction")
        throw new InvalidOperationException("can't parse " + parseNode.ToString() + " : " + _baseFormulaToParse);
      string function = parseFunctionNode.Token.Text;
      if (Strings.Right(function, 1) == "(")
        function = Strings.Left(function, Strings.Len(function) - 1);
      switch (function.ToUpper())
      {
        case "INDEX":
        case "MATCH":
          try
          {
            unparsedFormula.Append(defaultNodeConverterToOBXFormula(parseNode));
            unparsedFormula.Append(")");
          }
          catch (Exception)
          {
            ErrorFound = "Cannot yet ingest all " + function.ToUpper() + " formulas";
            return "";
          }

          break;
        case "INDIRECT":
          ErrorFound = "Cannot ingest formulas including INDIRECT";
          return "";
        case "GETPIVOTDATA":
          unparsedFormula.Append(processPivotDataNode(parseNode));
          unparsedFormula.Append(")");
          break;
        default:
          unparsedFormula.Append(defaultNodeConverterToOBXFormula(parseNode));
          unparsedFormula.Append(")");
          break;
      }
    }
    else
      unparsedFormula.Append(defaultNodeConverterToOBXFormula(parseNode));

    return unparsedFormula.ToString();
  }

  /// <summary>
  /// Produces everything except the final bracket, which the caller appends. Example:
  /// GETPIVOTDATA("Sales",Data!A3) becomes GETPIVOTDATA("Sales","PIVOTTABLEAT('Data'!A3)"). The
  /// first argument is converted normally and the second becomes the quoted pivot reference.
  /// </summary>
  private string processPivotDataNode(ParseTreeNode parseNode)
  {
    StringBuilder returnString = new StringBuilder();
    returnString.Append("GETPIVOTDATA(");
    if (parseNode.ChildNodes.Count != 2) throw new ArgumentException("Cannot parse the Pivot Table reference");

    ParseTreeNode refArgs = parseNode.ChildNodes[1];
    if (XLParser.ExcelFormulaParser.Type(refArgs) != "Arguments")
      throw new ArgumentOutOfRangeException("Could not find the arguments to the GETPIVOTDATA function");
    returnString.Append(defaultNodeConverterToOBXFormula(refArgs.ChildNodes[0]));
    returnString.Append(",");
    returnString.Append(pivotTableNameFromNode(refArgs.ChildNodes[1]));
    if (refArgs.ChildNodes.Count > 2)
      returnString.Append(additionalPivotArgs(refArgs));
    return returnString.ToString();
  }

  /// <summary>
  /// Emits a leading comma, then arguments from index 2 onward joined by commas. Five arguments
  /// give indices 2 and 3 in the loop and index 4 after it.
  /// </summary>
  private string additionalPivotArgs(ParseTreeNode argsNode)
  {
    StringBuilder returnString = new StringBuilder();
    returnString.Append(",");
    for (int argsIndex = 2; argsIndex <= argsNode.ChildNodes.Count - 2; argsIndex++)
    {
      var thisArg = argsNode.ChildNodes[argsIndex];
      returnString.Append(defaultNodeConverterToOBXFormula(thisArg));
      returnString.Append(",");
    }

    returnString.Append(defaultNodeConverterToOBXFormula(argsNode.ChildNodes[argsNode.ChildNodes.Count - 1]));

    return returnString.ToString();
  }

  private string pivotTableNameFromNode(ParseTreeNode parseTreeNode)
  {
    // Digs two levels into the second argument to reach the reference. One child means a cell on
    // this row's sheet; two mean a sheet prefix followed by the cell.
    ParseTreeNode refNode = parseTreeNode.ChildNodes[0].ChildNodes[0];
    string cellRef;
    WorksheetEither refSheet;
    switch (refNode.ChildNodes.Count)
    {
      case 1:
        refSheet = _baseSheet;
        cellRef = refNode.ChildNodes[0].Token.Text;
        break;
      case 2:
        refSheet = getSheetFromPrefixNode(refNode.ChildNodes[0]);
        cellRef = refNode.ChildNodes[1].ChildNodes[0].Token.Text;
        break;
      default:
        throw new InvalidOperationException("Cannot find the cell reference in the pivot table");
    }
    return "\"PIVOTTABLEAT('" + refSheet.Name + "'!" + cellRef + ")\"";
  }

  public Range PivotTopLeft { get; private set; }

  public object[] ConstantScenarioValues { get; internal set; }


  public bool CouldBeArrayFormula
  {
    // Tries mightBeCopyOfAboveOrBelow with true, then with false; any non-empty name makes the
    // result true.
    get
    {
      var arrayFormulaName = _rowWrapper.mightBeCopyOfAboveOrBelow(_nameCol, true);
      if (!string.IsNullOrEmpty(arrayFormulaName))
        return true;
      else
      {
        arrayFormulaName = _rowWrapper.mightBeCopyOfAboveOrBelow(_nameCol, false);
        return !string.IsNullOrEmpty(arrayFormulaName);
      }
    }
  }

  public string ValueInConstantColumn { get; private set; }

  public void ReadValueInConstantColumn()
  {
    // Stores the displayed value of the constant column for this row.
    ValueInConstantColumn = _rowWrapper.Value(1, _constColumn);
  }
  public bool IsTableInput(int topRowToCheck)
  {
    return _rowWrapper.IsTableInput(_nameCol, _firstTimeColumn, topRowToCheck);
  }

  /// <summary>
  /// Same lookup order as CouldBeArrayFormula, but static and returning the name found, or the
  /// second call's result when the first is empty.
  /// </summary>
  public static string GetNameIfArray(RangeEither baseRow, int nameColumn)
  {
    string arrayFormulaName = RowFormulaAndValueWrapper.mightBeCopyOfAboveOrBelow(baseRow, nameColumn, true);
    if (string.IsNullOrEmpty(arrayFormulaName))
      return RowFormulaAndValueWrapper.mightBeCopyOfAboveOrBelow(baseRow, nameColumn, false);
    return arrayFormulaName;
  }

  /// <summary>
  /// INDEX( ranges are expanded by the multi-cell parser into one entry per row. With only a row
  /// index, the result is CHOOSE(index, p0, p1, ...); for example, INDEX(J5:J7,2) gives CHOOSE(2,
  /// p0, p1, p2). With only a column index, it is INDEX(first entry,,col). With both, it throws. An
  /// empty expansion or missing range gives "". Other reference functions are rebuilt as name +
  /// converted arguments + ")".
  /// </summary>
  private string parseReferenceFunction(ParseTreeNode parseNode)
  {
    if (XLParser.ExcelFormulaParser.Type(parseNode) != "ReferenceFunctionCall") throw new ArgumentOutOfRangeException();
    string refFunctionName = parseNode.ChildNodes[0].ChildNodes[0].Token.Text;
    StringBuilder unparsedFormula = new StringBuilder();
    if (refFunctionName.ToUpper() == "INDEX(")
    {
      ParseTreeNode refFunctionNode = getRefFunctionCallChild(parseNode.ChildNodes[1]);
      if (refFunctionNode == null) return "";
      List<string> parsedIndexFormula = _multiCellParser.Parse(refFunctionNode, _baseSheet, IsConstantFormula, _rowWrapper.Row.GetValueOrDefault());
      if (!parsedIndexFormula.Any()) return "";

      string matchRow = defaultNodeConverterToOBXFormula(parseNode.ChildNodes[1].ChildNodes[1]);
      string matchCol = "";
      if (parseNode.ChildNodes[1].ChildNodes.Count > 2)
        matchCol = defaultNodeConverterToOBXFormula(parseNode.ChildNodes[1].ChildNodes[2]);
      if (string.IsNullOrEmpty(matchRow))
      {
        //Must be 2-D INDEX function
        if (string.IsNullOrEmpty(matchCol)) return "";
        //Only 2D INDEX for Consts at the moment.
        unparsedFormula.Append("INDEX(");
        unparsedFormula.Append(parsedIndexFormula.First());
        unparsedFormula.Append(",,");
        unparsedFormula.Append(matchCol);
        unparsedFormula.Append(')');
        return unparsedFormula.ToString();
      }
      else if (string.IsNullOrEmpty(matchCol))
      {
        unparsedFormula.Append("CHOOSE(");
        unparsedFormula.Append(matchRow);
        for (int index = 0; index < parsedIndexFormula.Count; index++)
        {
          unparsedFormula.Append(", ");
          unparsedFormula.Append(parsedIndexFormula[index]);
        }

        unparsedFormula.Append(")");
      }
      else
        throw new InvalidOperationException("Cannot parse a 2D index lookup");
    }
    else
    {
      unparsedFormula.Append(refFunctionName);
      unparsedFormula.Append(convertArgumentsToOBXFormula(parseNode.ChildNodes[1]));
      unparsedFormula.Append(")");
    }

    return unparsedFormula.ToString();
  }
  private string convertRefFunctionCallToOBXFormula(ParseTreeNode parseNode)
  {
    if (XLParser.ExcelFormulaParser.Type(parseNode) != "ReferenceFunctionCall") throw new ArgumentOutOfRangeException();


    // A three-child node with ':' in the middle is a range such as J5:J7. It is expanded into one
    // entry per row and joined with commas, and the parser's precedent names are added to this
    // row's list.
    if (parseNode.ChildNodes.Count == 3 && parseNode.ChildNodes[1].Token.Text == ":")
    {
      List<string> parsedFormula = _multiCellParser.Parse(parseNode, _baseSheet, IsConstantFormula, _rowWrapper.Row.GetValueOrDefault());
      if (!parsedFormula.Any())
      {
        // An empty expansion carries the multi-cell parser's error message over to this instance.
        ErrorFound = _multiCellParser.ErrorFound;
        return "";
      }

      _precedentNames.AddRange(_multiCellParser.PrecedentNames);

      return consolidateListOfString(parsedFormula, true);
    }

    if (parseNode.ChildNodes.Count == 2 && XLParser.ExcelFormulaParser.Type(parseNode.ChildNodes[0]) == "RefFunctionName")
    {
      return parseReferenceFunction(parseNode);
    }


    StringBuilder unparsedFormula = new StringBuilder();
    for (int index = 0; index <= parseNode.ChildNodes.Count - 1; index++)
    {
      if (XLParser.ExcelFormulaParser.Type(parseNode.ChildNodes[index]) == "Arguments")
      {
        unparsedFormula.Append(convertArgumentsToOBXFormula(parseNode.ChildNodes[index]));
      }
      else
      {
        unparsedFormula.Append(defaultNodeConverterToOBXFormula(parseNode.ChildNodes[index]));
      }
    }

    return unparsedFormula.ToString();
  }

  /// <summary>
  /// Joins the parts, with commas only between entries: ["a","b","c"] gives "a,b,c" with commas and
  /// "abc" without.
  /// </summary>
  private static string consolidateListOfString(List<string> parsedFormula, bool addCommas)
  {
    StringBuilder formula = new StringBuilder();
    for (int index = 0; index < parsedFormula.Count; index++)
    {
      formula.Append(parsedFormula[index]);
      if (addCommas && index < parsedFormula.Count - 1)
      {
        formula.Append(",");
      }
    }

    return formula.ToString();
  }
  private WorksheetEither getSheetFromPrefixNode(ParseTreeNode prefixNode)
  {
    WorksheetEither referredToWorksheet;
    string workSheetName;
    // One child is an unquoted prefix such as Costs! (the '!' is trimmed). Two children is the
    // quoted form, whose second token ends in "'!", and those end characters are trimmed. The name
    // is then looked up in this row's workbook.
    switch (prefixNode.ChildNodes.Count)
    {
      case 1:
        workSheetName = prefixNode.ChildNodes[0].Token.Text.Trim(Convert.ToChar("!"));
        break;
      case 2:
        workSheetName = prefixNode.ChildNodes[1].Token.Text.TrimEnd(Convert.ToChar("'"), Convert.ToChar("!"));
        break;
      default:
        throw new InvalidOperationException("can't parse " + _baseFormulaToParse);
    }

    referredToWorksheet = _baseBook.Worksheets[workSheetName];
    return referredToWorksheet;
  }
  /// <summary>
  /// Dispatches on the reference's first child. Ranges and reference functions go to
  /// convertRefFunctionCallToOBXFormula, and sheet-prefixed cells resolve against the named sheet.
  /// Plain cells use this row's sheet, named ranges go to their label, and nested references keep
  /// their brackets. An unknown kind is reported and throws.
  /// </summary>
  private string convertReferenceToOBXFormula(ParseTreeNode parseNode, int rowBeingParsed)
  {
    if (XLParser.ExcelFormulaParser.Type(parseNode) != "Reference") throw new ArgumentOutOfRangeException();
    ParseTreeNode parseTreeNode;
    try
    {
      parseTreeNode = parseNode.ChildNodes[0];
    }
    catch (KeyNotFoundException)
    {
      Telemetry.SubmitIssue("Could not find a child node of this " + parseNode.Token.Text);
      throw;
    }

    ParseTreeNode singleRefNode;

    switch (XLParser.ExcelFormulaParser.Type(parseTreeNode))
    {
      case "ReferenceFunctionCall":
        return convertRefFunctionCallToOBXFormula(parseTreeNode);
      case "Prefix":
        WorksheetEither referredToWorksheet = getSheetFromPrefixNode(parseTreeNode);
        try { singleRefNode = parseNode.ChildNodes[1].ChildNodes[0]; }
        catch (KeyNotFoundException)
        {
          Telemetry.SubmitIssue("Could not find a grandchild node of this " + parseNode.Token.Text);
          throw;
        }

        return convertSingleCellRefToVarReference(referredToWorksheet, singleRefNode.Token.Text, rowBeingParsed);
      case "Cell":
        try { singleRefNode = parseTreeNode.ChildNodes[0]; }
        catch (KeyNotFoundException)
        {
          Telemetry.SubmitIssue("Could not find a grandchild node of this " + parseNode.Token.Text);
          throw;
        }

        return convertSingleCellRefToVarReference(singleRefNode.Token.Text, rowBeingParsed);
      case "NamedRange":
        return convertNamedRangeToVarRef(parseTreeNode);
      case "Reference":
        if (isParentheses(parseNode))
          return "(" + convertReferenceToOBXFormula(parseTreeNode, rowBeingParsed) + ")";
        return convertReferenceToOBXFormula(parseTreeNode, rowBeingParsed);
      case "UDFunctionCall":
        return convertUserDefinedFunctionCall(parseTreeNode, rowBeingParsed);
      default:
        Telemetry.SubmitIssue("Could not process an item of type " + XLParser.ExcelFormulaParser.Type(parseTreeNode).ToString());
        throw new InvalidOperationException("can't parse " + _baseFormulaToParse);
    }
  }

  /// <summary>
  /// Rebuilds source text: a node without its own token text is the concatenation of its leaves'
  /// text, in order.
  /// </summary>
  public static string TokenText(ParseTreeNode node)
  {
    if (string.IsNullOrEmpty(node.Token?.Text))
    {
      StringBuilder result = new StringBuilder();
      for (int index = 0; index < node.ChildNodes.Count; index++)
      {
        result.Append(TokenText(node.ChildNodes[index]));
      }

      return result.ToString();
    }

    return node.Token.Text;
  }

  /// <summary>
  /// ExcelLink (any letter case) keeps its raw argument text inside quotes. Other user functions
  /// become UDF("name", converted args); for example, MYFN(J5) becomes UDF("MYFN", [label of row
  /// 5]).
  /// </summary>
  private string convertUserDefinedFunctionCall(ParseTreeNode parseNode, int rowBeingParsed)
  {
    string udfName = parseNode.ChildNodes[0].ChildNodes[0].Token.Text.Trim(new char[] { '(' });
    ParseTreeNode args = parseNode.ChildNodes[1];
    if (udfName.ToLowerInvariant() == xlLinkLower)
      return "ExcelLink(\"" + TokenText(args) + "\")";
    return "UDF(\"" + udfName + "\", " + convertArgumentsToOBXFormula(args) + ")";
  }

  /// <summary>
  /// A missing name sets ErrorFound and returns "". Any exception is reported with the node and
  /// also yields "".
  /// </summary>
  private string convertNamedRangeToVarRef(ParseTreeNode parseNode)
  {
    try
    {
      if (XLParser.ExcelFormulaParser.Type(parseNode) != "NamedRange") throw new ArgumentOutOfRangeException();
      string nameOfName = parseNode.ChildNodes[0].Token.Text;
      if (_namedRanges != null)
        if (_namedRanges.ContainsKey(nameOfName))
        {
          return convertNamedRangeToVarRefValid(nameOfName);
        }

      ErrorFound = "The named range " + nameOfName + " is used, but does not exist.";

      return "";
    }
    catch (Exception ex)
    {
      Telemetry.SubmitException(ex, parseNode);
      return "";
    }
  }

  internal Dictionary<string, NameEither> NamedRangesFound => _namedRangesFound;

  private string convertNamedRangeToVarRefValid(string nameOfName)
  {
    // The name is resolved to a range, and that range's sheet and row give the label returned as
    // [label]. The label is also recorded as a precedent, and the name is stored under the label
    // unless one is already there.
    var excelName = _namedRanges[nameOfName];
    RangeEither rangeInNameReference = RowNameReader.ProcessSingleNamedRange(excelName);
    if (rangeInNameReference == null)
    {
      ErrorFound = "Could not determine the label for the cell referred to by the named range " + nameOfName;
      return "";
    }
    var r = new SheetRowRef();
    r.WorksheetName = rangeInNameReference.WorkSheetName();
    r.RowNumber = rangeInNameReference.Row ?? throw new CalmetoReportException("Excel not responding");
    string cellLabel = RowNameReader.LineNames(r);
    if (!_precedentNames.Contains(cellLabel))
      _precedentNames.Add(cellLabel);

    if (!_namedRangesFound.ContainsKey(cellLabel))
      _namedRangesFound.Add(cellLabel, excelName);
    return "[" + RowNameReader.LineNames(r) + "]";
  }

  /// <summary>
  /// Every argument except the last is followed by a comma, so three arguments give "a,b,c".
  /// </summary>
  private string convertArgumentsToOBXFormula(ParseTreeNode parseNode)
  {
    if (XLParser.ExcelFormulaParser.Type(parseNode) != "Arguments") throw new ArgumentException("Expected a list of arguments but got " + XLParser.ExcelFormulaParser.Type(parseNode).ToString());
    StringBuilder unParsedArgs = new StringBuilder();

    for (int index = 0; index <= parseNode.ChildNodes.Count - 2; index++)
    {
      ParseTreeNode singleArgNode = parseNode.ChildNodes[index];
      unParsedArgs.Append(defaultNodeConverterToOBXFormula(singleArgNode));
      unParsedArgs.Append(",");
    }
    unParsedArgs.Append(defaultNodeConverterToOBXFormula(parseNode.ChildNodes[parseNode.ChildNodes.Count - 1]));

    return unParsedArgs.ToString();
  }

  /// <summary>
  /// True when rowName ends with the suffix and the part before it is a model item or an existing
  /// label. Example: "Revenue POS" with "Revenue" known gives true.
  /// </summary>
  private static bool checkForModifierEnding(Func<string, bool> lineOfNameExists, List<string> modelItems, string rowName, string ending)
  {
    if (rowName.EndsWith(ending))
    {
      string pOrigName = Strings.Left(rowName, rowName.Length - ending.Length);
      return modelItems.Contains(pOrigName) || lineOfNameExists(pOrigName);
    }
    return false;
  }

  /// <summary>
  /// Maps one cell to a label-based term. The label comes from the row's name, with " POS" dropped
  /// and " BEG" dropped and flagged when the base label is known. The column then picks the form:
  /// constant column, total column, same period, previous or next period, or an absolute column. A
  /// relative reference to any other column sets ErrorFound and returns "".
  /// </summary>
  private string convertSingleCellRefToVarReference(WorksheetEither sheet, string cellReference, int rowBeingParsed)
  {
    RowAndColFromCellRef r = null;
    string rowName = "";
    bool wrapInBEG = false;

    r = new RowAndColFromCellRef(cellReference);
    var rr = new SheetRowRef();
    rr.WorksheetName = sheet.Name;
    rr.RowNumber = r.Row;
    if (RowNameReader.LineHasName(rr))
    {
      rowName = RowNameReader.LineNames(rr);
      if (checkForModifierEnding(RowNameReader.LineOfNameExists, modelItems, rowName, endingPOS))
      {
        rowName = rowName.Substring(0, rowName.Length - endingPOS.Length);
      }

      if (checkForModifierEnding(RowNameReader.LineOfNameExists, modelItems, rowName, endingBEG))
      {
        rowName = rowName.Substring(0, rowName.Length - endingBEG.Length);
        wrapInBEG = true;
      }
    }
    if (string.IsNullOrEmpty(rowName))
    {
      var hadErrors = false;
      var guessedName = "";
      // Asks subscribers for a label. If the handler sets the cancel flag, the workbook-level
      // address is returned together with an error.
      UserInputNeeded?.Invoke(
        "The cell " + sheet.Name + "!" + cellReference + " is used, but has no label. What should it be called?",
        sheet.Name, r,
        ref guessedName,
        ref hadErrors);
      if (hadErrors)
      {
        ErrorFound = "The cell " + rr.workbookLevelAddress + " is used, but has no label.";
        return rr.workbookLevelAddress;
      }
      rowName = guessedName;
      // The supplied label is written back when the row reports having a name; otherwise
      // conversion throws.
      if (RowNameReader.LineHasName(rr))
        RowNameReader.SetLineName(rr, rowName);
      else
        throw new InvalidOperationException("can't parse " + _baseFormulaToParse);

    }

    // Tested before the time offsets, so with constant column 9 and first time column 10, a
    // reference to column 9 gives [label], not PREVIOUSVALUE. A reference to this row's own
    // constant cell uses the constant-suffix name.
    if (r.Column == _constColumn)
    {
      if (r.Row == rowBeingParsed)
        rowName = BlockIngester.nameWithConstSuffix(rowName);
      if (!_precedentNames.Contains(rowName))
        _precedentNames.Add(rowName);
      return wrapInBrackets(rowName, wrapInBEG);
    }

    if (r.Column == _rowTotalColumn)
    {
      if (!_precedentNames.Contains(rowName))
        _precedentNames.Add(rowName);
      return "SUM(ALLVALUES(" + wrapInBrackets(rowName, wrapInBEG) + "))";
    }

    // Offset from the first time column. With time from column 10 and row 20 being parsed: I20
    // gives PREVIOUSVALUE(), I21 gives PREVIOUSVALUE([label]), K21 gives NEXTVALUE([label]) and
    // J21 gives [label].
    switch (r.Column - _firstTimeColumn)
    {
      case 0:
        if (!_precedentNames.Contains(rowName))
          _precedentNames.Add(rowName);
        return wrapInBrackets(rowName, wrapInBEG);
      case -1:
        if (!_precedentNames.Contains(rowName))
          _precedentNames.Add(rowName);
        if (r.Row == rowBeingParsed)
          return "PREVIOUSVALUE()";
        return "PREVIOUSVALUE(" + wrapInBrackets(rowName, wrapInBEG) + ")";
      case 1:
        if (!_precedentNames.Contains(rowName))
          _precedentNames.Add(rowName);
        if (r.Row == rowBeingParsed)
          return "NEXTVALUE()";
        return "NEXTVALUE(" + wrapInBrackets(rowName, wrapInBEG) + ")";
    }

    //Look ahead or back. Only accept an absolute ref.
    if (r.AbsoluteColumn)
    {
      if (!_precedentNames.Contains(rowName))
        _precedentNames.Add(rowName);
      return wrapInBrackets(rowName, wrapInBEG);
    }

    ErrorFound = "The formula on sheet " + _rowWrapper.WorksheetName + " row " + Convert.ToString(_rowWrapper.Row) + " has a hardcoded lag or lookahead in the formula.";

    return "";
  }

  /// <summary>
  /// For example, ("Cash", true) gives BEG([Cash]) and ("Cash", false) gives [Cash].
  /// </summary>
  private static string wrapInBrackets(string rowName, bool wrapInBEG)
  {
    if (wrapInBEG)
      return "BEG([" + rowName + "])";
    return "[" + rowName + "]";
  }

  /// <summary>
  /// Resolves the reference against the sheet of the row being ingested.
  /// </summary>
  public string convertSingleCellRefToVarReference(string cellReference, int rowBeingParsed)
  {
    return convertSingleCellRefToVarReference(_baseSheet, cellReference, rowBeingParsed);
  }


  /// <summary>
  /// UserResponse carries the chosen label back to the raiser, and setting UserCancel makes the
  /// raiser record an error instead.
  /// </summary>
  public delegate void UserInputNeededEventHandler(string UserMessage, string WorksheetWithIssue, RowAndColFromCellRef CellWithIssue, ref string UserResponse, ref bool UserCancel);
  public event UserInputNeededEventHandler UserInputNeeded;
  /// <summary>
  /// Tries the label in the name column of the referenced row first, and relays the prompt to this
  /// instance's subscribers only when that guess is empty.
  /// </summary>
  private void _multiCellParser_UserInputNeeded(string UserMessage, string WorksheetWithIssue, RowAndColFromCellRef CellWithIssue, ref string UserResponse, ref bool UserCancel)
  {
    // We don't need to ask the user to decide what needs to come first. We do need to 
    // give a default response, in case the label row does not exist.
    UserResponse = guessName(WorksheetWithIssue, CellWithIssue);
    if (string.IsNullOrEmpty(UserResponse))
      UserInputNeeded?.Invoke(UserMessage, WorksheetWithIssue, CellWithIssue, ref UserResponse, ref UserCancel);
  }

  private string guessName(string worksheetWithIssue, RowAndColFromCellRef cellWithIssue)
  {
    // Reads the label cell in _nameCol on the row of the cell in question, on the named sheet.
    var rangeToParse = _baseBook.Worksheets[worksheetWithIssue].Cells(cellWithIssue.Row, _nameCol);
    if (rangeToParse.Value == null)
    {
      return "";
    }
    // Uses the cell's displayed text, with outer spaces and a matching pair of square brackets
    // removed.
    return BlockIngester.TrimSpacesAndMatchingSquareBrackets(rangeToParse.Text);
  }
}
