/*
 * Turns one model variable's parsed formula, plus an optional initial-value formula for balances,
 * into spreadsheet formula text and the set of dimensions the result varies by. The constructor
 * classifies the formula up front: pivot lookups, delay-style functions, and inputs that contain
 * no variable or function reference. Translate then runs a ParseTreeConverter over the trees,
 * fills the inherited formula arrays, records parse errors in SourceIssues, and moves subscripts
 * between the collapsed and expanded sets. Dimensions and the embedded-constant flag both change
 * when Translate runs. The remaining helpers walk the parse tree to tell a bare constant input
 * from an input expression.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using FenbeRo;
using Newtonsoft.Json;
using NetOffice.OfficeApi;
using Parser;
using SpreadsheetGear;
using SpreadsheetGear.Collections;

namespace ModelMaker;

internal class NativeTranslator : SourceTranslator
{
    /// <summary>
    /// Upper-cased copy of the formula text; HasElementNames uses it for a quick substring check
    /// before walking the tree.
    /// </summary>
    private readonly string sourceFormula;

    private List<string> _sourceIssues = new List<string>();
    private ParseTree _parsedSource;

    private ParseTree _parsedInitialValueFormula;
    /// <summary>
    /// True when an initial-value formula was supplied; Translate then also evaluates that formula
    /// into the opening-value array.
    /// </summary>
    private bool _isBalance;
    private bool _isDelayFunction;
    /// <summary>
    /// Set only when the delay/input check found a non-null tree to inspect, so IsDelayFunction
    /// retries lazily when it did not.
    /// </summary>
    private bool _setDelayFunction;
    private bool _isInput;
    private bool _embeddedStockConstantFound;
    /// <summary>
    /// Dimensions this variable varies by; Translate removes collapsed ones and adds expanded ones,
    /// and stores an empty set as null.
    /// </summary>
    private MMDimensions _subscripts;
    private bool _mPointToClosingBalance;
    private bool _containsConstant;
    private bool _setPivotFunction;
    private bool _hasPivotDataFunction;
    private MMDimensions _projectDimensions;
    private bool _allDimensionsCollapsed;


    public override string PeriodNumberName { get; set; } 
   
    internal NativeTranslator(string name, string sourceFormulaInternal, ParseTree sourceFunctionTree, bool isData, ParseTree initialValueFormula, string PeriodNumberVariableName, MMDimensions projectDimensions)
        : base(name, isData)
    {
        if (string.IsNullOrEmpty(PeriodNumberVariableName))
        {
            throw new ArgumentException("'PeriodNumberVariableName' cannot be null or empty.", nameof(PeriodNumberVariableName));
        }

        // Upper-cased once so the later substring checks are case-insensitive.
        sourceFormula = sourceFormulaInternal.ToUpperInvariant();
        _parsedSource = sourceFunctionTree;
        _parsedInitialValueFormula = initialValueFormula;
        setHasPivotFunction(_parsedSource, initialValueFormula);
        setIsDelayFunctionOrInput(_parsedSource, _parsedInitialValueFormula);
        // A variable counts as a balance exactly when it has an initial-value formula.
        _isBalance = initialValueFormula != null;
        _projectDimensions = projectDimensions;
        PeriodNumberName = PeriodNumberVariableName;
    }

    /// <summary>
    /// Sets _isInput from the main formula only: a tree with no FN or VARIABLE token anywhere, such
    /// as a literal 5 or a quoted string, is an input. The delay check falls back to the
    /// initial-value formula when the main one has no delay function.
    /// </summary>
    private void 
        setIsDelayFunctionOrInput(ParseTree mainFormula, ParseTree initValueFormula)
    {
        if (mainFormula != null)
        {
            _isDelayFunction = containsDelayFunction(mainFormula);
            _isInput = !containsVariableOrFunction(mainFormula);
            _setDelayFunction = true;
        }

        if (!_isDelayFunction && initValueFormula != null)
        {
            _isDelayFunction = containsDelayFunction(initValueFormula);
            _setDelayFunction = true;
        }
    }

    private void setHasPivotFunction(ParseTree mainFormula, ParseTree initValueFormula)
    {
        if (mainFormula != null)
        {
            _hasPivotDataFunction = containsGetPivotData(mainFormula);
            _setPivotFunction = true;
        }

        if (!_hasPivotDataFunction && initValueFormula != null)
        {
            _hasPivotDataFunction = containsGetPivotData(initValueFormula);
            _setPivotFunction = true;
        }
    }

    /// <summary>
    /// Reports a pivot lookup either directly, as a GETPIVOTDATA call anywhere, or indirectly: the
    /// first N function found is accepted if any ancestor is a function-with-arguments node whose
    /// first child is IFERROR, compared case-insensitively.
    /// </summary>
    private static bool containsGetPivotData(ParseTree mainFormulaParsed)
    {
        ParseNode pivotNode = ParseTree.findChildNodeWithFunctionOfName(mainFormulaParsed, "GETPIVOTDATA");
        if(pivotNode != null)
        {
            return true;
        }

        // Look for backup IFERROR NA GETPIVOTDATA.
        ParseNode naNode = ParseTree.findChildNodeWithFunctionOfName(mainFormulaParsed, "N");
        if (naNode == null)
        {
            return false;
        }

        // Walks up from the N node to the root, so IFERROR may wrap it at any depth.
        var parentNode = naNode.Parent;
        while (parentNode != null)
        {
            if (parentNode.Token.Type == TokenType.FnWithArgs
                && string.Equals(parentNode.Nodes[0].Token.Text, "IFERROR", StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }
            parentNode = parentNode.Parent;
        }

        return false;
    }

    public override List<string> SourceIssues
    {
        get
        {
            return _sourceIssues;
        }
    }

    public override bool IsInput
    {
        get
        {
            return _isInput;
        }
    }

    /// <summary>
    /// Names beginning with an underscore are internal; an empty name gives an empty prefix and so
    /// is not internal.
    /// </summary>
    public override bool IsInternal
    {
        get
        {
            return Strings.Left(_name, 1) == "_";
        }
    }

    public override bool IsTimeBase
    {
        get
        {
            return false;
        }
    }


    internal ParseTree ParsedSource
    {
        get
        {
            return _parsedSource;
        }
    }

    internal ParseTree ParsedInitialValue
    {
        get
        {
            return _parsedInitialValueFormula;
        }
    }

    /// <summary>
    /// Inputs never report an embedded constant; otherwise either the stock-constant flag or the
    /// constant result of the last Translate counts.
    /// </summary>
    public override bool HasEmbeddedConstant
    {
        get
        {
            if (IsInput)
            {
                return false;
            }
            if (_embeddedStockConstantFound)
            {
                return true;
            }

            return _containsConstant;
        }
    }

    public override bool AllDimensionsCollapsed
    {
        get
        {
            return _allDimensionsCollapsed;
        }
    }

    /// <summary>
    /// Recomputed on read only when the constructor found no tree to inspect; with both trees null
    /// it stays false.
    /// </summary>
    public override bool IsDelayFunction
    {
        get
        {
            if (!_setDelayFunction)
            {
                setIsDelayFunctionOrInput(_parsedSource, _parsedInitialValueFormula);
            }
            return _isDelayFunction;
        }
    }

    public override bool HasPivotDataFunction
    {
        get
        {
            if (!_setPivotFunction)
            {
                setHasPivotFunction(_parsedSource, _parsedInitialValueFormula);
            }
            return _hasPivotDataFunction;
        }
    }
    

    /// <summary>
    /// Returns false and adds to SourceIssues when evaluation throws, when the converter reports
    /// errors, or when a summed-over dimension is not one of this variable's subscripts. On success
    /// it fills _xlFunction, optionally led by a [CLOSING] marker, and reshapes the subscripts.
    /// FlagNameToApply is not read here.
    /// </summary>
    public override bool Translate(bool PointToClosingBalance, string FlagNameToApply)
    {
        _mPointToClosingBalance = PointToClosingBalance;
        ParseTreeConverter excelTranslator = new ParseTreeConverter(_usedFunctions, _name, PeriodNumberName);
       
        if (_isBalance)
        {
            // Evaluated outside the try block below, so an exception from the opening formula
            // propagates to the caller. A balance is a corkscrew when its main formula uses BEG
            // with no arguments.
            _xlFunctionOpening = excelTranslator.Eval(_parsedInitialValueFormula).ToArray();
            _isCorkscrew = ParseTree.ParsedFormulaContainsBEGFunctionNoArgs(_parsedSource);
        }
        else
        {
            _isCorkscrew = false;
        }

        List<string> tparts = new List<string>();
        List<string> xlFormulaStrings;
        try
        {
            xlFormulaStrings = excelTranslator.Eval(_parsedSource);
        }
        catch (Exception ex)
        {
            _sourceIssues.Add($"Could not parse the formula for {_name}");
            if (excelTranslator.ErrorsFound.Any())
            {
                foreach (ParseError err in excelTranslator.ErrorsFound)
                {
                    _sourceIssues.Add(err.Message);
                }
                return false;
            }

            // Unlikely to ever get this last error.
            return false;
        }


        // Errors can also be collected without an exception; they are reported the same way.
        if (excelTranslator.ErrorsFound.Any())
        {
            foreach (ParseError err in excelTranslator.ErrorsFound)
            {
                _sourceIssues.Add(err.Message);
            }
            return false;
        }

        // Added first so the marker precedes the translated formula parts in _xlFunction.
        if (PointToClosingBalance)
        {
            tparts.Add("[CLOSING]");
        }

        // Needs a constant tree that still references used functions and translates into more than
        // one formula string; only then is the variable marked terminal, and the flag is not
        // cleared here.
        bool isStockValue = (_parsedSource.IsConstant && _usedFunctions != null && _usedFunctions.Any()
                            && xlFormulaStrings != null && xlFormulaStrings.Count > 1);
        if (isStockValue)
        {
            IsTerminalValue = true;
        }

        NonConstantTerminalChildren = _parsedSource.NonConstantVariableChildren;



        if (xlFormulaStrings != null)
        {
            tparts.AddRange(xlFormulaStrings);
            _xlFunction = tparts.ToArray();
        }
        else
            return false;

        _containsConstant = excelTranslator.ContainsConstant;

        // When everything is summed away, the whole subscript set becomes the collapsed set and
        // the null subscripts skip the per-name loop below.
        if (excelTranslator.DimensionsCollapsedAll)
        {
            CollapsedDimensions = _subscripts;
            _subscripts = null;
            _allDimensionsCollapsed = true;
        }

        // Moves each collapsed name out of the subscripts; for example subscripts {Region,
        // Product} summed over Region leave {Product} and collapse {Region}. A name the variable
        // does not vary by aborts the translation.
        if (_subscripts != null)
        {
            CollapsedDimensions = new MMDimensions();
            foreach (string collapsedDimName in excelTranslator.DimensionsCollapsed)
            {
                if (_subscripts.Contains(collapsedDimName))
                {
                    MMDimension removeMe = _subscripts[collapsedDimName];
                    CollapsedDimensions.Add(removeMe);
                    _subscripts.Remove(removeMe);
                }
                else
                {
                    _sourceIssues.Add($"Cannot sum over {collapsedDimName} because the variable does not vary by this.");
                    return false;
                }
            }
        }

        if (_subscripts == null)
        {
            _subscripts = new MMDimensions();    // Needed for this next part
        }

        ExpandedDimensions = new MMDimensions();
        // Expanded dimensions are looked up by name in the project dimensions passed to the
        // constructor, which must therefore be non-null whenever the formula expands a dimension;
        // each is added to the subscripts unless already present.
        foreach (string expandedDimName in excelTranslator.DimensionsExpanded)
        {
            MMDimension expandedDim = _projectDimensions[expandedDimName];
            ExpandedDimensions.Add(expandedDim);
            if (!_subscripts.Contains(expandedDimName))
            {
                _subscripts.Add(expandedDim);
            }
        }

        // Normalises an empty set back to null, matching what the Dimensions getter returns.
        if (_subscripts.Count == 0)
        {
            _subscripts = null;
        }

        return true;
    }

    private MMDimensions _collapsed = new();
    public override MMDimensions CollapsedDimensions
    {
        get
        {
            return _collapsed;
        }
        set
        {
            _collapsed = value;
        }
    }

    private MMDimensions _expanded = new();
    public override MMDimensions ExpandedDimensions
    {
        get
        {
            return _expanded;
        }
        set
        {
            _expanded = value;
        }
    }

  
    private List<string> _nonConstantTerminalChildren;

    public override List<string> NonConstantTerminalChildren
    {
        get
        {
            return _nonConstantTerminalChildren;
        }
        set
        {
            _nonConstantTerminalChildren = value;
        }
    }
    /// <summary>
    /// Unlike HasEmbeddedConstant, this does not exclude inputs.
    /// </summary>
    public bool ContainsConstant
    {
        get
        {
            return _containsConstant || _embeddedStockConstantFound;
        }
    }

    public override MMDimensions Dimensions
    {
        get
        {
            if (_subscripts == null)
            {
                return null;
            }

            if (_subscripts.Count == 0)
            {
                return null;
            }

            return _subscripts;
        }
        set
        {
            _subscripts = value;
        }
    }

    /// <summary>
    /// A match at any depth counts, and the checks stop at the first function found.
    /// </summary>
    private static bool containsDelayFunction(ParseNode rootNode)
    {
        if (containsFunctionOfName(rootNode, "DELAY"))
        {
            return true;
        }

        if (containsFunctionOfName(rootNode, "PREVIOUSVALUE"))
        {
            return true;
        }

        if (containsFunctionOfName(rootNode, "BEG"))
        {
            return true;
        }

        if (containsFunctionOfName(rootNode, "PASTVALUES"))
        {
            return true;
        }
       
        return false;
    }

    private static bool containsFunctionOfName(ParseNode rootNode, string fnName)
    {
        return ParseTree.findChildNodeWithFunctionOfName(rootNode, fnName) != null;
    }

    /// <summary>
    /// Depth-first search for any FN or VARIABLE token; the constructor negates the result to
    /// decide IsInput.
    /// </summary>
    private bool containsVariableOrFunction(ParseNode rootnode)
    {
        TokenType myType = rootnode.Token.Type;
        if (myType == TokenType.FN || myType == TokenType.VARIABLE)
        {
            return true;
        }

        foreach (ParseNode Node in rootnode.Nodes)
        {
            if (containsVariableOrFunction(Node))
            {
                return true;
            }
        }

        return false;
    }


    /// <summary>
    /// Stored upper-cased because startsWithFn upper-cases the token text before comparing.
    /// </summary>
    private static string _excelLink = "ExcelLink".ToUpperInvariant();
    private static string _dateFN = "DATE";
    public override bool Translate()
    {
        return Translate(false, "");
    }

    /// <summary>
    /// Rebuilds an input's literal text from the leaf tokens of its tree. A negative number parsed
    /// as 0-n is reduced to -n, so 0-12.5% becomes -12.5%, and the surrounding double quotes of a
    /// string are removed. Throws for data variables and for anything that is not an input.
    /// </summary>
    public string ConstantValue()
    {
        if (!IsInput || IsData)
        {
            throw new InvalidOperationException();
        }

        string fullFormula = tokenTextBelowMe(ParsedSource);
        if (isZeroMinusNumber(fullFormula))
        {
            fullFormula = fullFormula.Substring(1);
        }

        return fullFormula.TrimEnd('\"').TrimStart('\"');
    }

    /// <summary>
    /// Accepts only 0- followed by an unsigned decimal or exponent number, optionally ending in %;
    /// a second sign, as in 0--5, or a thousands separator fails the parse.
    /// </summary>
    private static bool isZeroMinusNumber(string text)
    {
        if (!text.StartsWith("0-", StringComparison.Ordinal))
        {
            return false;
        }

        return double.TryParse(
            text.Substring(2).TrimEnd('%'),
            NumberStyles.AllowDecimalPoint | NumberStyles.AllowExponent,
            CultureInfo.InvariantCulture,
            out _);
    }

    /// <summary>
    /// Leaf tokens are joined in child order with no separators, giving the formula text as the
    /// parser split it.
    /// </summary>
    private string tokenTextBelowMe(ParseNode rootNode)
    {

        // Find the constant or variable possibility below me.
        if (rootNode.Nodes.Count == 0)
        {
            return rootNode.Token.Text;
        }

        string combiningText = "";
        foreach (ParseNode Node in rootNode.Nodes)
        {
            combiningText += tokenTextBelowMe(Node);
        }

        return combiningText;


    }
    /// <summary>
    /// Pre-order depth-first search that returns the first node of the given token type, or null.
    /// </summary>
    private ParseNode findChildRecursively(ParseNode rootNode, TokenType typeToFind)
    {
        // This implementation is not super fast, but fine for doing it once for each model object type in a recalc.
        if (rootNode.Token.Type == typeToFind)
        {
            return rootNode;
        }
        foreach (ParseNode Node in rootNode.Nodes)
        {
            ParseNode findInner = findChildRecursively(Node, typeToFind);
            if (findInner != null)
            {
                return findInner;
            }
        }

        return null;
    }

    /// <summary>
    /// Uses the base class IsInput rather than this class's override, then requires an arithmetic
    /// operator or NA in the tree, or a leading ExcelLink or DATE call.
    /// </summary>
    public override bool IsInputExpression
    {
        get
        {
            bool result = base.IsInput && (treeContainsArithmeticOperator(_parsedSource, true) || startsWithFn(ParsedSource, _excelLink) || startsWithFn(ParsedSource, _dateFN));
            return result;
        }
    }

    /// <summary>
    /// Follows only the first child at each level until a function token is reached, so a function
    /// nested in a later argument is not seen.
    /// </summary>
    private bool startsWithFn(ParseNode parsedSource, string fn)
    {
        if (parsedSource.Token.Type == TokenType.FN)
        {
            return parsedSource.Token.Text.ToUpperInvariant() == fn;
        }

        if (parsedSource.Nodes.Count == 0)
        {
            return false;
        }

        return startsWithFn(parsedSource.Nodes[0], fn);
    }

    /// <summary>
    /// Multiplication, percent and division count at any depth. A plus or minus at the root is
    /// skipped so a signed literal such as -5 is not an expression, but its children are still
    /// searched; a plus or minus below the root returns false for that subtree without looking
    /// inside it.
    /// </summary>
    private bool treeContainsArithmeticOperator(ParseNode baseNode, bool ignoreLeadingPlusOrMinus)
    {
        switch (baseNode.Token.Type)
        {
            case TokenType.ASTERISK:
            case TokenType.PERCENT:
            case TokenType.SLASH:
                return true;
            case TokenType.MINUS:
            case TokenType.PLUS:
                if (ignoreLeadingPlusOrMinus)
                {
                    break;
                }
                return false;
        }

        // An NA function, compared case-sensitively, also marks the formula as an expression.
        if (isNA(baseNode))
        {
            return true;
        }

        foreach (ParseNode node in baseNode.Nodes)
        {
            if (treeContainsArithmeticOperator(node, false))
            {
                return true;
            }
        }

        return false;
    }

    private static bool isNA(ParseNode pNode)
    {
        return pNode.Token.Type == TokenType.FN && pNode.Token.Text == "NA";
    }

    /// <summary>
    /// The substring test on the upper-cased source spares the tree walk for most formulas; the
    /// walk then requires an actual ELEMENTNAME function token.
    /// </summary>
    public override bool HasElementNames()
    {
        return sourceFormula.Contains("ELEMENTNAME") && privHasElementNames(ParsedSource);

    }

    /// <summary>
    /// Checks children before the node itself. The null guard tests the ParsedSource property
    /// rather than the node passed in, and the name comparison is case-sensitive.
    /// </summary>
    private bool privHasElementNames(ParseNode parseNode)
    {
        if (ParsedSource == null)
        {
            return false;
        }
        foreach (ParseNode node in parseNode.Nodes)
        {
            if (privHasElementNames(node))
            {
                return true;
            }
        }

        if (parseNode.Token.Type == TokenType.FN)
        {
            return parseNode.Token.Text == "ELEMENTNAME";
        }

        return false;
    }
}
