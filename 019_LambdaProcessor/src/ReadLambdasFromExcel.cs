/*
 * Scans an Excel workbook through NetOffice for LAMBDA definitions. It looks at workbook-level
 * names whose definition is a formula rather than a range, and at every formula cell on each
 * worksheet. Each candidate formula is parsed with XLParser. Candidates that fail to parse or
 * contain no LAMBDA call are skipped, and the rest become FunctionXL objects with their parameter
 * names. Names keep their own name as the function name, while cells are all given the name
 * "LAMBDA".
 */
using NetOffice.ExcelApi;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using Irony.Parsing;
using XLParser;

namespace LambdaProcessor
{
    public static class ReadLambdasFromExcel
    {
        public static bool HasLambdaFunctions(Workbook workbook)
        {
            if (workbook == null)
                return false;

            // Reads every function just to test whether the list is empty.
            var fns = ReadLambdaFunctions(workbook);
            return fns != null && fns.Any();
        }

        public static List<FunctionXL> ReadLambdaFunctions(Workbook workbook)
        {
            var foundFns = new List<FunctionXL>();
            // A null workbook throws here, whereas HasLambdaFunctions returns false for it.
            if (workbook == null)
                throw new ArgumentNullException("workbook");

            // Workbook-level names are read first, then formula cells sheet by sheet.
            foundFns.AddRange(ReadLambdaFunctions(workbook.Names));

            foreach (var worksheet in workbook.Worksheets)
            {
                foundFns.AddRange(ReadLambdaFunctions(worksheet as Worksheet));
            }

            return foundFns;
        }

        private static List<FunctionXL> ReadLambdaFunctions(Worksheet worksheet)
        {
            try
            {
                // Excel raises an error, which arrives as a COMException, when a sheet has no
                // formula cells. This probe turns that case into an empty list before the real
                // call.
                worksheet.Cells.SpecialCells(NetOffice.ExcelApi.Enums.XlCellType.xlCellTypeFormulas);
            }
            catch (COMException)
            {
                return new List<FunctionXL>();
            }

            return ReadLambdaFunctions(worksheet.Cells.SpecialCells(NetOffice.ExcelApi.Enums.XlCellType.xlCellTypeFormulas));
        }

        private static List<FunctionXL> ReadLambdaFunctions(Range range)
        {
            var foundFns = new List<FunctionXL>();

            // A range made of several non-contiguous blocks has more than one area, and each area
            // is read on its own.
            if (range.Areas.Count == 1)
                return ReadLambdaFunctionsOneArea(range);

            foreach (Range areaCell in range.Areas)
                foundFns.AddRange(ReadLambdaFunctionsOneArea(areaCell));

            return foundFns;
        }

        private static List<FunctionXL> ReadLambdaFunctionsOneArea(Range range)
        {
            var lambdaFns = new List<FunctionXL>();
            foreach (Range cell in range.Cells)
            {
                var fn = ReadLambdaFunctionFromCell(cell);
                if (fn != null)
                    lambdaFns.Add(fn);
            }

            return lambdaFns;
        }

        #region Read from Excel

        private static FunctionXL ReadLambdaFunctionFromCell(Range range)
        {
            var formula = range.Formula as string;
            // Cells have no name of their own, so they go through the overload that names them
            // "LAMBDA".
            return parseNameFunction(formula);
        }

        private static List<FunctionXL> ReadLambdaFunctions(Names names)
        {
            var lambdaFns = new List<FunctionXL>();
            if (names != null)
            {
                foreach (Name name in names)
                {
                    var fn = ReadLambdaFunctionFromName(name);
                    if (fn != null)
                        lambdaFns.Add(fn);
                }
            }

            return lambdaFns;
        }

        public static FunctionXL ReadLambdaFunctionFromName(Name xlName)
        {
            if ((xlName == null))
                return null;

            // Names that point at cells define a range rather than a formula, so they are skipped.
            if (refersToRange(xlName))
                return null;

            // RefersTo holds the name's definition as formula text, such as "=LAMBDA(x,x+1)",
            // which is parsed below.
            var formula = (string)xlName.RefersTo;
            return parseNameFunction(xlName.Name, formula);
        }

        private static bool refersToRange(Name xlName)
        {
            try
            {
                return (xlName.RefersToRange != null);
            }
            catch (System.Runtime.InteropServices.COMException)
            {
                // RefersToRange raises a COM error for a name that doesn't refer to a range, so
                // the error is read as "not a range".
                return false;
            }
        }

        #region Parsing Functions

        private static FunctionXL parseNameFunction(string xlNameText) => parseNameFunction("LAMBDA", xlNameText);

        private static FunctionXL parseNameFunction(string name, string possibleFormula)
        {
            ParseTreeNode parsed;
            try
            {
                parsed = ExcelFormulaParser.Parse(possibleFormula);
            }
            catch (System.Exception)
            {
                // Any parser exception makes the candidate count as not a LAMBDA, so formulas that
                // don't parse are skipped without a message.
                return null;
            }

            var lambdaNode = findLambdaNode(parsed);
            if (lambdaNode != null)
            {
                // FunctionXL parses the same text again to build its own tree.
                return new FunctionXL(name, paramNames(lambdaNode), possibleFormula);
            }

            return null;
        }

        internal static List<string> paramNames(ParseTreeNode parsed)
        {
            // Child 1 of the LAMBDA call is its argument list; its final argument is the body,
            // not a parameter.
            var paramNodes = parsed.ChildNodes[1];

            var paramsFound = new List<string>();
            // The loop stops one short of the end so the body is left out; LAMBDA(x,y,x+y) gives
            // "x" and "y".
            for (int i = 0; i < paramNodes.ChildNodes.Count - 1; i++)
            {
                var paramStr = getTextFromSubTree(paramNodes.ChildNodes[i]);
                paramsFound.Add(paramStr);
            }

            return paramsFound;
        }

        /// <summary>
        /// Concatenates leaf token text in child order, so a parameter made of several tokens comes
        /// back whole.
        /// </summary>
        private static string getTextFromSubTree(ParseTreeNode pNode)
        {
            if (pNode.ChildNodes.Any())
            {
                var sb = new StringBuilder();
                for (int i = 0; i < pNode.ChildNodes.Count; i++)
                    sb.Append(getTextFromSubTree(pNode.ChildNodes[i]));

                return sb.ToString();
            }

            return pNode.Token.Text;

        }

        internal static ParseTreeNode findLambdaNode(ParseTreeNode root)
        {
            switch (ExcelFormulaParser.Type(root))
            {
                case "FormulaWithEq":
                    // For a formula starting with "=", child 1 is the expression after the equals
                    // sign.
                    return findLambdaNode(root.ChildNodes[1]);
                case "UDFunctionCall":
                    // The function's name token carries its opening parenthesis, so a LAMBDA call
                    // is matched on "LAMBDA(".
                    if (root.ChildNodes[0].ChildNodes[0].Token.Text == "LAMBDA(")
                    {
                        return root;
                    }
                    break;
            }

            // Recursive search if there are child nodes.
            if (root.ChildNodes.Any())
            {
                // Children are searched in order and the first match wins, so the leftmost,
                // outermost LAMBDA is returned.
                for (int i = 0; i < root.ChildNodes.Count; i++)
                {
                    var lambdaNode = findLambdaNode(root.ChildNodes[i]);
                    if (lambdaNode != null)
                        return lambdaNode;
                }
            }

            return null;
        }

        #endregion
        #endregion

      
    }
}
