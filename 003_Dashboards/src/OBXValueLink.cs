/*
 * Builds a link from a parsed Excel formula call to a project line item. Child 1 of the call must
 * be an Arguments node: its first argument gives LineItemName, and an optional second argument
 * selects elements. The udfNode constructor reads literal tokens from the tree. The two project
 * constructors instead evaluate the arguments against a worksheet, through Excel interop for Range
 * or SpreadsheetGear for IRange. Evaluated element text goes through tryGetElementsFromString into
 * MMElements, and the project line item's Excel names supply NamedRangeEquiv.
 */
using System;
using Irony.Parsing;
using FenbeRo;
using NetOffice.ExcelApi;
using SpreadsheetGear;
using SpreadsheetGear.Drawing;
using NetOffice.ExcelApi.Tools;
using static Dashboards.DashboardHandler;
using XLParser;
using ExcelManager;

namespace Dashboards
{
    public class OBXValueLink
    {

        /// <summary>
        /// Reads the arguments without evaluating them: the first argument's innermost token, with
        /// quotes trimmed, is the line item name. With arguments "Sales" and "North",
        /// NamedRangeEquiv becomes Sales. followed by North after
        /// ReplaceInvalidNameCharsWithUnderscore; with one argument it is just Sales.
        /// </summary>
        internal OBXValueLink(ParseTreeNode udfNode, Range range)
        {
            if (udfNode == null)
            {
                throw new ArgumentNullException(nameof(udfNode));
            }
            else if (range == null)
            {
                throw new ArgumentNullException(nameof(range));
            }
            // Child 1 of the function node must hold the argument list; any other node type raises
            // InvalidOperationException carrying that type.
            var arguments = udfNode?.ChildNodes[1];
            var udfNodeType = ExcelFormulaParser.Type(arguments);
            if (udfNodeType != "Arguments")
            {
                throw new InvalidOperationException(ExcelFormulaParser.Type(arguments).ToString());
            }
            LineItemName = getUltimateToken(arguments.ChildNodes[0]).Trim('"');
            if (arguments.ChildNodes.Count > 1)
            {
                NamedRangeEquiv = LineItemName + @"." + namedRangeHelper.ReplaceInvalidNameCharsWithUnderscore(getUltimateToken(arguments.ChildNodes[1]).Trim('"'));
            }
            else
            {
                NamedRangeEquiv = LineItemName;
            }

        }
        /// <summary>
        /// The cell is kept in Cell and is also the context in which both arguments are evaluated,
        /// after the function call is located inside pNode.
        /// </summary>
        internal OBXValueLink(IProject proj, ParseTreeNode pNode, Range cell)
        {
            if (proj == null)
            {
                throw new ArgumentNullException(nameof(proj));
            }
            else if (pNode == null)
            {
                throw new ArgumentNullException(nameof(pNode));
            }
            Cell = cell ?? throw new ArgumentNullException(nameof(cell));
            var funcNode = findOBXValuesUDF(pNode);
            var arguments = funcNode?.ChildNodes[1];
            var udfNodeType = ExcelFormulaParser.Type(arguments);
            if (udfNodeType != "Arguments")
            {
                throw new InvalidOperationException(ExcelFormulaParser.Type(arguments).ToString());
            }

            // The name argument may be a reference or expression, so it is evaluated at the cell
            // rather than read as a token.
            LineItemName = evaluateOBXValuesArg(arguments.ChildNodes[0], cell);

            var lineItemNode = proj.FindEqnNodeByName(LineItemName, false);
            // An unknown line item stops here, leaving ArrayElements and NamedRangeEquiv null
            // while LineItemName and Cell stay set.
            if (lineItemNode == null)
            {
                return;
            }
            if (arguments.ChildNodes.Count > 1)
            {
                ArrayElements = tryGetElementsFromString(lineItemNode, arguments.ChildNodes[1], cell);
            }
            // With no usable element selection, the line item's single Excel name is used;
            // otherwise the name for those elements is looked up by MMElements.
            if (ArrayElements == null)
            {
                NamedRangeEquiv = lineItemNode.ExcelNameName;
            }
            else
            {
                NamedRangeEquiv = lineItemNode.ExcelNameNames[ArrayElements];
            }
        }
        private static string evaluateOBXValuesArg(ParseTreeNode args, Range cell)
        {
            // Only the given argument node is printed and evaluated here, as in the IRange overload.
            string name = ExcelFormulaParser.Print(args);
            var sheet = cell.Worksheet;
            var book = sheet.Parent as Workbook;
            // Application.Evaluate resolves unqualified references against the active sheet, so
            // the cell's workbook and sheet are activated first.
            book.Activate();
            sheet.Activate();
            var result = cell.Application.Evaluate(name);
            return result.ToString();
        }
        private static string evaluateOBXValuesArg(ParseTreeNode args, IRange cell)
        {
            if (args == null)
            {
                throw new ArgumentNullException(nameof(args));
            }
            if (cell == null)
            {
                throw new ArgumentNullException(nameof(cell));
            }

            string name = ExcelFormulaParser.Print(args);
            var sheet = cell.Worksheet;
            object result;
            try
            {
                // Any exception is reported to Telemetry and turned into an empty string, as is a
                // null result, so callers test for empty text instead of catching.
                result = sheet.EvaluateValue(name);
            }
            catch (Exception x)
            {
                Telemetry.SubmitException(x, null);
                if (string.IsNullOrEmpty(name))
                {
                    Telemetry.SubmitIssue("Could not parse args", null);
                }
                else
                {
                    Telemetry.SubmitIssue("Could not evaluate " + name, null);
                }

                return "";
            }

            if (result == null)
            {
                return "";
            }
            return result.ToString();
        }

        /// <summary>
        /// SpreadsheetGear counterpart of the Range constructor; it sets Cell, LineItemName and
        /// ArrayElements from the evaluated arguments.
        /// </summary>
        internal OBXValueLink(IProject proj, ParseTreeNode pNode, IRange cell)
        {
            if (proj == null)
            {
                throw new ArgumentNullException(nameof(proj));
            }
            else if (pNode == null)
            {
                throw new ArgumentNullException(nameof(pNode));
            }
            Cell = cell ?? throw new ArgumentNullException(nameof(cell));
            var funcNode = findOBXValuesUDF(pNode);
            var arguments = funcNode?.ChildNodes[1];
            var udfNodeType = ExcelFormulaParser.Type(arguments);
            if (udfNodeType != "Arguments")
            {
                throw new InvalidOperationException(ExcelFormulaParser.Type(arguments).ToString());
            }

            LineItemName = evaluateOBXValuesArg(arguments.ChildNodes[0], cell);

            var lineItemNode = proj.FindEqnNodeByName(LineItemName, false);
            if (arguments.ChildNodes.Count > 1)
            {
                ArrayElements = tryGetElementsFromString(lineItemNode, arguments.ChildNodes[1], cell);
            }
        }

        /// <summary>
        /// These three exception types from MMElements.FromString yield null, so in the Range
        /// constructor a bad selection falls back to the line item's plain Excel name.
        /// </summary>
        private static MMElements tryGetElementsFromString(IEquationNode projNode, string elem)
        {
            try
            {
                return MMElements.FromString(projNode, elem);
            }
            catch (InvalidOperationException)
            {
                return null;
            }
            catch (ArgumentOutOfRangeException)
            {
                return null;
            }
            catch (NullReferenceException)
            {
                return null;
            }
        }

        private static MMElements tryGetElementsFromString(IEquationNode projNode, ParseTreeNode elemArg, IRange cell)
        {
            var result = evaluateOBXValuesArg(elemArg, cell);
            // Empty text, which includes an evaluation failure, skips parsing and yields null.
            if (string.IsNullOrEmpty(result))
            {
                return null;
            }
            return tryGetElementsFromString(projNode, result);
        }

        private static MMElements tryGetElementsFromString(IEquationNode projNode, ParseTreeNode elemArg, Range cell)
        {
            var result = evaluateOBXValuesArg(elemArg, cell);
            // Empty text, including a failed Evaluate call, yields null without parsing.
            if (string.IsNullOrEmpty(result))
            {
                return null;
            }
            return tryGetElementsFromString(projNode, result);
        }

        /// <summary>
        /// Descends through first children until a node has non-empty token text. For example, a
        /// node with no token whose first child holds "Sales" returns Sales. A leaf without text
        /// returns an empty string.
        /// </summary>
        private static string getUltimateToken(ParseTreeNode parseTreeNode)
        {
            if (!string.IsNullOrEmpty(parseTreeNode.Token?.Text))
            {
                return parseTreeNode.Token.Text.Trim('"');
            }
            if (parseTreeNode.ChildNodes.Count == 0)
            {
                return "";
            }
            return getUltimateToken(parseTreeNode.ChildNodes[0]);
        }
        /// <summary>
        /// Typed object so it can hold either the interop Range or the SpreadsheetGear IRange
        /// passed to the project constructors.
        /// </summary>
        public object Cell { get; private set; }
        public string LineItemName { get; private set; }
        public MMElements ArrayElements { get; private set; }
        public string NamedRangeEquiv { get; private set; }
    }
}
