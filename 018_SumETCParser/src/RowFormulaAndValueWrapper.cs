/*
 * Takes a row range's formulas, R1C1 formulas and values into arrays when built, and reads them
 * back as strings, giving an empty string for null cells. Static helpers inspect the sheet around
 * a row: they find the blank row above a table and test whether a neighbouring row's name matches
 * or differs only in bracketed text. Value shifts its indices by _offset, while Formula and
 * FormulaR1C1 index their arrays directly.
 */
using ExcelManager;
using NetOffice.ExcelApi.Enums;
using NetOffice.ExcelApi;
using System;

internal class RowFormulaAndValueWrapper
{
    private readonly object[,] _formulas;
    private readonly object[,] _values;
    private readonly object[,] _formulasR1C1;
    /// <summary>
    /// Set to 0 for Excel ranges and 1 otherwise; Value(1,1) therefore reads element [1,1] for
    /// Excel and [0,0] for any other range.
    /// </summary>
    private int _offset;
    internal RangeEither baseRange;

    internal int? Row { get; private set; }
    internal string WorksheetName { get; private set; }
    public bool IsTableInput(int nameColumn, int firstValueColumn, int rowToCheck)
    {
        // The returned cell lies in the name column; it counts as a table only if the cell
        // firstValueColumn - nameColumn columns to its right is filled, e.g. three columns right
        // for columns 2 and 5.
        RangeEither? pcell = GetFirstBlankRowAbove(baseRange.Worksheet.Cells(rowToCheck, nameColumn));
        if ((pcell == null) || (pcell.Row <= 1))
            return false;
        return !pcell.Offset(0, firstValueColumn - nameColumn).IsEmpty;
    }

    internal static RangeEither? GetFirstBlankRowAbove(RangeEither baseRange, int nameColumn)
    {
        // Row 1 has nothing above it, so no blank row can be found.
        if (baseRange.Row == 1)
        {
            return null;
        }
        return GetFirstBlankRowAbove(baseRange.Cells(1, nameColumn));
    }
    //gives first blank row at or above the top of the table
    internal static RangeEither? GetFirstBlankRowAbove(RangeEither myNameCell)
    {

        // An empty cell directly above is itself the answer.
        if (myNameCell.Offset(-1, 0).IsEmpty)
        {
            return myNameCell.Offset(-1, 0);
        }
        // Otherwise End(xlUp) jumps to the edge of the filled block. An empty result, or one on
        // row 1, is returned as it is; any other result gives the row above it.
        RangeEither? pcell = myNameCell.End(XlDirection.xlUp);
        if (pcell == null)
        {
            return null;
        }
        if (pcell.IsEmpty || (pcell.Row <= 1))
        {
            return pcell;
        }
        return pcell.Offset(-1, 0);
    }

    internal string mightBeCopyOfAboveOrBelow(int nameColumn, bool lookUp)
    {
        return mightBeCopyOfAboveOrBelow(baseRange, nameColumn, lookUp);
    }

    internal static string mightBeCopyOfAboveOrBelow(RangeEither pRange, int nameColumn, bool lookUp)
    {
        int offset;
        if (lookUp)
        {
            if (pRange.Row <= 1)
            {
                return "";
            }
            else
            {
                offset = -1;
            }
        }
        else
        {
            // Rows at or past 1,000,000 are treated as having no row below.
            if (pRange.Row >= 1000000)
            {
                return "";
            }
            else
            {
                offset = 1;
            }
        }
        RangeEither myNameCell = pRange.Cells(1, nameColumn);
        // An empty string means the two names do not match.
        return namesAreSameOrCouldBeFromSameArray(myNameCell.Text, myNameCell.Offset(offset, 0).Text);
    }

    private static string namesAreSameOrCouldBeFromSameArray(string text1, string text2)
    {
        text1 = text1.Trim();
        text2 = text2.Trim();
        if (text1 == text2)
        {
            return text1;
        }
        return sameExceptForTextInBrackets(text1, text2);
    }

    /// <summary>
    /// For "Cost (A)" and "Cost (B)": the first "(" is at 5, both start with "Cost ", both end with
    /// ")", and the result is "Cost", dropping the character before the bracket.
    /// </summary>
    private static string sameExceptForTextInBrackets(string text1, string text2)
    {
        int firstLeftBracket1 = text1.IndexOf("(");
        int lastRightBracket1 = text1.LastIndexOf(")");
        int lastRightBracket2 = text2.LastIndexOf(")");
        // A bracket at index 0, or a missing ")" in either text, rules out a match.
        if ((firstLeftBracket1 < 1) || (lastRightBracket1 == -1) || (lastRightBracket2 == -1))
        {
            return "";
        }
        if ((firstLeftBracket1 >= text2.Length) || (text1.Substring(0, firstLeftBracket1) != text2.Substring(0, firstLeftBracket1)))
        {
            return "";
        }
        if (text1.Substring(lastRightBracket1) != text2.Substring(lastRightBracket2))
        {
            return "";
        }
        return text1.Substring(0, firstLeftBracket1 - 1);
    }

    internal RowFormulaAndValueWrapper(RangeEither rng)
    {
        _formulas = rng.FormulaMultiCell;
        _formulasR1C1 = rng.FormulaR1C1MultiCell;
        _values = (rng.Value as object[,])!;
        Row = rng.Row;
        WorksheetName = rng.WorkSheetName()!;
        baseRange = rng;
        if (rng.FromExcel)
        {
            _offset = 0;
        }
        else
        {
            _offset = 1;
        }


    }
    /// <summary>
    /// Gives the column that End(xlToRight) reaches from baseRange, or null if none is reported.
    /// </summary>
    internal int? lastToRight()
    {
        return baseRange.End(XlDirection.xlToRight).Column;
    }

    internal int? lastToRight(int firstCol)
    {
        return baseRange.Cells(1, firstCol).End(XlDirection.xlToRight).Column;
    }
    internal string Formula(int row, int column)
    {

        object? val = _formulas[row, column];
        if (val == null)
        {
            return "";
        }
        return val.ToString()!;
    }
    internal string FormulaR1C1(int row, int column)
    {

        object? val = _formulasR1C1[row, column];
        if (val == null)
        {
            return "";
        }
        return val.ToString()!;
    }
    internal string Value(int row, int column)
    {
        object? val = _values[
            row - _offset, column - _offset];
        if (val == null)
        {
            return "";
        }
        return val.ToString()!;

    }
}
