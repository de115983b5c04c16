using System;
using System.Collections.Generic;
using System.Linq;
using Irony.Parsing;
using FenbeRo;
using SpreadsheetGear;
using XLParser;

namespace Dashboards
{
    /// <summary>
    /// Finds the cells of a dashboard workbook (the template's own sheets included) that call
    /// OBXVALUES(item[,element]) and, once the model is built, replaces each call with a link to
    /// the model's named range for that line item.
    /// </summary>
    public class DashboardHandler
    {
        private const string OBXValuesFunctionName = "OBXVALUES";
        private const string NamedRangeTableSheetName = "Named Ranges";

        private readonly Action<string> _alertLineItemNotFound;
        private readonly List<OBXValueLink> _links = new List<OBXValueLink>();
        // Sheet name and address of each cell rewritten, so the Excel pass can find them again.
        private readonly List<KeyValuePair<string, string>> _rewrittenCells = new List<KeyValuePair<string, string>>();

        /// <summary>
        /// alertLineItemNotFound is told the name of each line item that an OBXVALUES cell asks for
        /// and the model does not hold.
        /// </summary>
        public DashboardHandler(Action<string> alertLineItemNotFound)
        {
            _alertLineItemNotFound = alertLineItemNotFound ?? throw new ArgumentNullException(nameof(alertLineItemNotFound));
        }

        public void FindCellsWithOBXValues(IProject project, IWorkbook workbook)
        {
            if (project == null) throw new ArgumentNullException(nameof(project));
            if (workbook == null) throw new ArgumentNullException(nameof(workbook));
            foreach (IWorksheet sheet in workbook.Worksheets)
            {
                foreach (IRange cell in sheet.UsedRange)
                {
                    var tree = parseOBXValuesFormula(cell);
                    if (tree == null) continue;
                    var link = new OBXValueLink(project, tree, cell);
                    if (project.FindEqnNodeByName(link.LineItemName, false) == null)
                    {
                        _alertLineItemNotFound(link.LineItemName);
                        continue;
                    }
                    _links.Add(link);
                }
            }
        }

        /// <summary>
        /// Replaces the OBXVALUES call of each cell found with the line item's named range (or,
        /// with the OBXValuesToNamedRange option off or a hidden name, the address it refers to).
        /// </summary>
        public void ProcessDBCells(SourceModelVariables functionTree)
        {
            foreach (var link in _links)
            {
                var name = functionTree.ItemByName(link.LineItemName)?.GetAssociatedNamedRange(link.ArrayElements);
                if (name == null)
                {
                    _alertLineItemNotFound(link.LineItemName);
                    continue;
                }
                var cell = (IRange)link.Cell;
                var tree = parseOBXValuesFormula(cell);
                if (tree == null) continue;
                var reference = ModelMakerOptions.OBXValuesToNamedRange && name.Visible
                    ? name.Name
                    : ExcelLocationHelper.WorkbookLevelAddress(name.RefersToRange, cell, true, true);
                cell.Formula = replaceCall(cell.Formula, findOBXValuesUDF(tree), reference);
                _rewrittenCells.Add(new KeyValuePair<string, string>(cell.Worksheet.Name, cell.GetAddress(false, false)));
            }
            _links.Clear();
        }

        /// <summary>
        /// Makes every visible named range of the model span all the periods of its time axis.
        /// </summary>
        public void ExtendVisibleNamedRanges(SourceModelVariables functionTree, Dictionary<TimeAxis, TimePeriod> timePeriods)
        {
            foreach (var variable in functionTree.Values)
            {
                variable.ExtendVisibleNamedRanges(timePeriods);
            }
        }

        /// <summary>
        /// Excel shows a link to a multi-cell range entered by an older engine as an implicit
        /// intersection ("=@Revenue"); the rewritten cells drop the "@" so the whole range is shown.
        /// </summary>
        public void RemoveAtFromFormulas(NetOffice.ExcelApi.Workbook workbook)
        {
            foreach (var sheetAndAddress in _rewrittenCells)
            {
                var sheet = (NetOffice.ExcelApi.Worksheet)workbook.Worksheets[sheetAndAddress.Key];
                var cell = sheet.Range(sheetAndAddress.Value);
                var formula = cell.Formula as string;
                if (formula == null || !formula.Contains("@")) continue;
                cell.Formula = removeAtOutsideQuotes(formula);
            }
        }

        /// <summary>
        /// Adds a sheet listing each visible named range of the model: line item, elements, name and
        /// the cells it refers to.
        /// </summary>
        public static IWorksheet InsertNamedRangeTable(SourceModelVariables functionTree, IWorkbookExtended workbook)
        {
            var book = workbook.UnderlyingBook;
            var sheet = book.Worksheets.Add();
            var sheetName = NamedRangeTableSheetName;
            for (var i = 2; book.Worksheets[sheetName] != null; i++) sheetName = NamedRangeTableSheetName + " " + i;
            sheet.Name = sheetName;
            var cells = sheet.Cells;
            var headers = new[] { "Line item", "Elements", "Named range", "Refers to" };
            for (var col = 0; col < headers.Length; col++) cells[0, col].Value = headers[col];
            var row = 1;
            foreach (var variable in functionTree.Values)
            {
                var combinations = variable.ElementCombinations(null);
                // An unsubscripted line item has no combinations and one name.
                foreach (var elements in combinations.Any() ? combinations : new List<MMElements> { null })
                {
                    var name = variable.GetAssociatedNamedRange(elements);
                    if (name == null || !name.Visible) continue;
                    cells[row, 0].Value = variable.Name;
                    cells[row, 1].Value = elements?.ToString() ?? "";
                    cells[row, 2].Value = name.Name;
                    cells[row, 3].Value = ExcelLocationHelper.WorkbookLevelAddress(name.RefersToRange, null, true, true);
                    row++;
                }
            }
            return sheet;
        }

        /// <summary>
        /// The first OBXVALUES call in the tree (any case), or null when the formula makes none.
        /// </summary>
        public static ParseTreeNode findOBXValuesUDF(ParseTreeNode node)
        {
            return node?.AllNodes().FirstOrDefault(n => n.Is(GrammarNames.UDFunctionCall)
                && string.Equals(n.GetFunction(), OBXValuesFunctionName, StringComparison.OrdinalIgnoreCase));
        }

        private static ParseTreeNode parseOBXValuesFormula(IRange cell)
        {
            if (!cell.HasFormula) return null;
            var formula = cell.Formula;
            if (formula.IndexOf(OBXValuesFunctionName, StringComparison.OrdinalIgnoreCase) < 0) return null;
            ParseTreeNode tree;
            try
            {
                tree = ExcelFormulaParser.Parse(formula);
            }
            catch (ArgumentException)
            {
                Telemetry.SubmitIssue("Could not parse " + formula, null);
                return null;
            }
            return findOBXValuesUDF(tree) == null ? null : tree;
        }

        /// <summary>
        /// The parser's span of a call takes in its closing bracket.
        /// </summary>
        private static string replaceCall(string formula, ParseTreeNode call, string replacement)
        {
            var start = call.Span.Location.Position;
            var end = call.Span.EndPosition;
            return formula.Substring(0, start) + replacement + formula.Substring(end);
        }

        private static string removeAtOutsideQuotes(string formula)
        {
            var result = new System.Text.StringBuilder();
            char quote = '\0';
            foreach (var c in formula)
            {
                if (quote == '\0' && (c == '"' || c == '\'')) quote = c;
                else if (c == quote) quote = '\0';
                if (c == '@' && quote == '\0') continue;
                result.Append(c);
            }
            return result.ToString();
        }
    }
}
