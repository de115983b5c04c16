/*
 * Splits a balance formula into the names it references. A SUM(...) formula yields its
 * comma-separated arguments. Any other formula yields its bracketed names, with the trimmed
 * operator text between them.
 */
using System;
using System.Collections.Generic;

public class BalanceFormulaParser
{
    static List<string> parseSUMFormula(string pFormula)
    {
        int openBracket = pFormula.IndexOf("(");
        if (openBracket == -1)
            return null;
        int closeBracket = pFormula.IndexOf(")", openBracket);
        if (closeBracket == -1)
            return null;
        // Only the text up to the first ')' after the first '(' is split, so "SUM([A], [B])" gives
        // "A" and "B" after spaces and brackets are trimmed.
        string[] items = pFormula.Substring(openBracket + 1, (closeBracket - openBracket - 1)).Split(Convert.ToChar(","));
        var ret = new List<string>();
        for (int i = 0, loopTo = items.Length - 1; i <= loopTo; i++)
            ret.Add(items[i].Trim().Trim(Convert.ToChar("["), Convert.ToChar("]")));
        return ret;
    }

    internal static List<string> parsePlusMinusOrSumFormula(string pFormula, bool prependSign)
    {
        SumETCParser.Parser parser = new SumETCParser.Parser(new SumETCParser.Scanner());
        parser.Parse(pFormula);
        // A formula takes the SUM path when its first three characters match case-insensitively;
        // shorter formulas go to the plus/minus path.
        if (pFormula.Length > 2 && pFormula.Substring(0, 3).ToUpper() == "SUM")
            return parseSUMFormula(pFormula);
        return parsePlusMinusFormula(pFormula);
    }

    public static List<string> parsePlusMinusOrSumFormula(string pFormula)
    {
        return parsePlusMinusOrSumFormula(pFormula, false);
    }

    static List<string> parsePlusMinusFormula(string pFormula)
    {
        int endBracket = 0;
        string CurName = null;
        int beginBracket = pFormula.IndexOf("[");
        var ret = new List<string>();
        // A leading "-" or "0-" puts a "-" marker before the names, so "0-[A]" gives "-", "A".
        if (pFormula.StartsWith("0-") || pFormula.StartsWith("-"))
            ret.Add("-");
        if (beginBracket == -1)
            return new List<string>() { pFormula };
        do
        {
            // Each pass takes the name between a '[' and the next ']', then the trimmed text
            // before the next '[' as the operator; "[A] + [B] - [C]" gives A, +, B, -, C.
            endBracket = pFormula.IndexOf("]", beginBracket);
            CurName = pFormula.Substring(beginBracket + 1, endBracket - beginBracket - 1);
            ret.Add(CurName);
            beginBracket = pFormula.IndexOf("[", endBracket);
            if (beginBracket != -1)
            {
                ret.Add(pFormula.Substring(endBracket + 1, beginBracket - endBracket - 1).Trim());
            }
        }
        while (beginBracket != -1);
        return ret;
    }
}
