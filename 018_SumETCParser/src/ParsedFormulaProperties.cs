/*
 * Captures one formula line item: its name, formula text, units and one-based row, plus analysis
 * results copied from a LineItemIngester when the object is built. Later steps can rewrite the
 * formula by substituting a precedent or by flipping its sign.
 */
using Irony.Parsing;
using NetOffice.ExcelApi;
using System;
using System.Collections.Generic;
using System.Linq;

public class ParsedFormulaProperties
{
    public override string ToString()
    {
        return base.ToString() + Name;
    }
    public ParsedFormulaProperties(string pName, string pFormula, string pUnits, int pRow, LineItemIngester lineItemReader)
    {
        Name = pName;
        Formula = pFormula;
        Units = pUnits;
        RowOneBased = pRow;
        ParseTree = lineItemReader.ParseTree;
        PrecedentNames = lineItemReader.PrecedentNames;
        IsFASTIngredient = lineItemReader.FormulaIsFASTIngredient;
        // IsConstant covers both a constant formula and a constant input, while IsConstantInput
        // below keeps only the second case.
        IsConstant = (lineItemReader.IsConstantFormula || lineItemReader.IsConstantInput);
        IsConstantInput = lineItemReader.IsConstantInput;
        PivotTopLeft = lineItemReader.PivotTopLeft;
        ExcelSource = lineItemReader.ExcelSource;
    }
    public string Name { get; set; }
    public string Formula { get; set; }
    public string Units { get; private set; }
    public int RowOneBased { get; private set; }
    public bool IsBalance { get; set; }
    public bool IsFASTIngredient { get; private set; }
    public bool IsConstant { get; private set; }
    public Irony.Parsing.ParseTreeNode ParseTree { get; set; }
    public Range? PivotTopLeft;
    public List<string> PrecedentNames { get; set; } = null!;
    public FenbeRo.IExcelSource ExcelSource { get; private set; }

    public List<object>? SeriesInputValues { get; private set; }
    public bool IsSeriesInput
    {
        get
        {
            return SeriesInputValues != null;
        }
    }
    public bool IsConstantInput { get; private set; }

    /// <summary>
    /// Removes the precedent and replaces each bracketed use of it; for example, Rate with
    /// substitute X turns "[Rate]*2" into "X*2". An unlisted name throws ArgumentException, and
    /// ParseTree is not rebuilt here.
    /// </summary>
    internal void ReplacePrecedent(string originalPrecName, string nameToSubstitute)
    {
        if (PrecedentNames.Contains(originalPrecName))
        {
            PrecedentNames.Remove(originalPrecName);
            Formula = Formula.Replace("[" + originalPrecName + "]", nameToSubstitute);
        }
        else
        {
            throw new ArgumentException();
        }
    }

    /// <summary>
    /// Wraps the text, so "A+B" becomes "-1 * (A+B)", then reparses it so that ParseTree matches
    /// the new formula.
    /// </summary>
    internal void FlipFormulaSign()
    {
        Formula = "-1 * (" + Formula + ")";
        ParseTree = XLParser.ExcelFormulaParser.Parse(Formula);
    }

    public String PossibleGroupName { get; set; }
}
