/*
 * For a spreadsheet cell that holds an error value, finds the model variable where the error
 * starts, moves the main window's focus to it, and highlights its equation node. Execute acts only
 * on an IRange parameter and passes it to traceError. traceError builds an ErrorSource from the
 * result handler's source variables and the configured input-name column. ErrorSource runs a
 * depth-first search: it reads the variable name from the row's name cell, collects the cells of
 * that variable's precedents, and recurses left to right into those that hold errors. A stack of
 * visited cells breaks cycles, and any exception during the search silently cancels navigation.
 */
#nullable enable

using System.Collections.Generic;
using System.Linq;
using FenbeRo;
using SpreadsheetGear;
using System;
using System.Windows;
using ClipboardLinker;
using UINext.ViewModels;
using ICommand = System.Windows.Input.ICommand;
using Range = SpreadsheetGear.IRange;


namespace Commands
{
    public class TraceError : ICommand
    {
        private readonly IProject proj;
        private readonly MainWindowViewModel mainWindow;

        public event EventHandler? CanExecuteChanged;

        public TraceError(IProject proj, MainWindowViewModel mainWindow)
        {
            this.proj = proj;
            this.mainWindow = mainWindow;
        }

        public void Execute(object parameter)
        {
            if (parameter is IRange range) //AKA ICell, Range
                traceError(range, proj, mainWindow);
        }

        public bool CanExecute(object parameter)
        {
            return parameter is IRange;
        }

        private static void traceError(Range activeCell, IProject? proj, MainWindowViewModel mainWindow)
        {
            // Nothing happens without a cell, a project or a result handler.
            if (activeCell == null || proj == null)
                return;
            var resultsHandler = proj.ResultHandler;
            if (resultsHandler == null)
                return;

            ISourceModelVariable? rootError = null;
            // Any exception from the trace leaves rootError null, so the command ends without
            // focusing or highlighting.
            try
            {
                var errorTracer = new ErrorSource(resultsHandler.SourceVariables,
                    ModelMakerOptions.Instance.InputNameColumn);
                rootError = errorTracer.RootErrorVariable(activeCell);
            }
            catch (Exception)
            {
                // ignored
            }

            if (rootError != null)
            {
                var equationName = rootError.Name;
                // Focus is moved by name first; the bool returned by goToPrecedent is discarded.
                // Highlighting happens only if a node with that name exists in the project.
                if (mainWindow != null)
                    goToPrecedent(equationName, mainWindow);

                var rootEqnNode = proj.FindEqnNodeByName(equationName);
                if (rootEqnNode != null)
                    resultsHandler.HighlightVariable(rootEqnNode, rootEqnNode);
            }
        }

        private static bool goToPrecedent(string? precedentName, MainWindowViewModel mainWindowViewModel)
        {
            if (String.IsNullOrEmpty(precedentName) || mainWindowViewModel == null)
                return false;
            var found = mainWindowViewModel.FocusOn(precedentName);
            return found;
        }

        class ErrorSource
        {
            /// <summary>
            /// Upper bound on the rightward scan along a series row.
            /// </summary>
            private const int MaxColumns = 16350;

            readonly SourceModelVariables model;
            private readonly int inputNameColumn;

            /// <summary>
            /// Each variable is keyed by a VariableNameAndType built from it, while lookups later
            /// go by name.
            /// </summary>
            public ErrorSource(ICollection<ISourceModelVariable> model, int inputNameColumn)
            {
                var dict = new SourceModelVariables();
                foreach (var v in model)
                {
                    dict.Add(new VariableNameAndType(v), v);
                }

                this.model = dict;
                this.inputNameColumn = inputNameColumn;
            }

            public ISourceModelVariable? RootErrorVariable(Range? errorCell)
            {
                // A fresh stack for each trace, so cycle detection never carries over between
                // calls.
                return internalRootErrorVariable(errorCell, (new Stack<Range>()));
            }

            private ISourceModelVariable? getVariableFromRange(Range? activeCell)
            {
                // The offset moves to column index inputNameColumn - 1 on the same row. From
                // column index 5 with inputNameColumn 2, the offset is -4, landing on index 1.
                var name = activeCell.Offset(0, inputNameColumn - 1 - activeCell.Column).Text.Trim();
                if (String.IsNullOrEmpty(name)) return null;

                var svar = model.ItemByName(name, true);
                if (svar == null) return null;
                return svar;
            }

            ISourceModelVariable? internalRootErrorVariable(Range? errorCell, Stack<Range> pathSoFar)
            {
                // A non-error cell returns null, which makes the caller move on to its next
                // precedent.
                if (!cellIsError(errorCell))
                    return null;

                var errorVar = getVariableFromRange(errorCell);
                if (errorVar == null)
                    return null;

                // Only sum-of-above variables or variables with used functions are searched
                // further; any other erroring variable is its own root.
                if (errorVar.IsSumOfAbove || errorVar.UsedFunctions != null)
                {
                    var errorCellsToTry = getAllCells(getRealUsedFunctions(errorVar))
                        .Where(cellIsError);
                    // No erroring precedent means the error starts in this variable.
                    if (!errorCellsToTry.Any()) return errorVar;

                    // Precedents are tried left to right, and the first one that leads to a root
                    // wins. A cell already on the current path is skipped, so cycles end.
                    foreach (var cell in errorCellsToTry.OrderBy(x => x.Column)) //left to right as user expects
                    {
                        // Cells are matched by sheet name and address.
                        if (pathSoFar.Any(p => p.Worksheet.Name == cell.Worksheet.Name && p.Address == cell.Address))
                            continue;
                        pathSoFar.Push(cell);
                        var deeper = internalRootErrorVariable(cell, pathSoFar);
                        // pathSoFar gets a push and a pop around each step, so it always mirrors
                        // the current recursion depth; the search reads it to skip cycles.
                        pathSoFar.Pop();
                        if (deeper != null) return deeper;
                    }
                }

                // Also reached when every precedent was skipped as a cycle or led to no root.
                return errorVar;
            }

            IEnumerable<ISourceModelVariable>? getRealUsedFunctions(ISourceModelVariable? node)
            {
                // Sum-of-above variables take their precedents from a separate list.
                if (node.IsSumOfAbove)
                    return node.UsedFunctionsForSumOfAbove;
                return node.UsedFunctions?.Values;
            }

            private static IEnumerable<Range> getAllCells(IEnumerable<ISourceModelVariable> errorVars)
            {
                List<Range> cells = new List<Range>();
                foreach (var errorVar in errorVars)
                {
                    cells.AddRange(getAllCells(errorVar));
                }

                // Repeated entries are removed, so a cell shared by two precedents is tested and
                // tried once.
                return cells.Distinct();
            }

            private static IEnumerable<Range> getAllCells(ISourceModelVariable errorVar)
            {
                // Constants are looked up as one cell per element combination, while series are
                // scanned along the row.
                if (errorVar.IsConstant)
                {
                    return getAllCells(errorVar, getAllCellsConstantOneElem);
                }

                return getAllCells(errorVar, getAllCellsSeriesOneElem);
            }

            private static IEnumerable<Range> getAllCellsSeriesOneElem(ISourceModelVariable node,
                MMElements? elements)
            {
                Range closing;
                // Corkscrew variables are located by their closing position instead of their usual
                // one.
                if (node.IsCorkscrew)
                {
                    closing = node.GetWhereClosingInExcel(elements);
                }
                else
                {
                    closing = node.GetWhereInExcel(elements);
                }

                if (closing == null)
                    return new List<Range>();

                List<Range> cells = new List<Range>
                {
                    closing
                };
                // Walks right while cells have a value, stopping at the first empty cell or at
                // MaxColumns. Example: a start at column 3 with values in 4 and 5 and an empty 6
                // yields columns 3, 4 and 5.
                for (var nextCell = closing.Offset(0, 1);
                     nextCell.Value != null && nextCell.Column < MaxColumns;
                     nextCell = nextCell.Offset(0, 1))
                {
                    cells.Add(nextCell);
                }

                return cells;
            }

            private static IEnumerable<Range> getAllCellsConstantOneElem(ISourceModelVariable node,
                MMElements? elements)
            {
                return new List<Range>() { node.GetWhereInExcel(elements) };
            }

            private static IEnumerable<Range> getAllCells(ISourceModelVariable errorNode,
                Func<ISourceModelVariable, MMElements?, IEnumerable<Range>> getCells)
            {
                // Dimensioned variables gather cells for every element combination and drop null
                // results; undimensioned ones pass null elements.
                if (errorNode.HasDimensions)
                {
                    List<Range> cells = new List<Range>();
                    foreach (var combo in errorNode.Dimensions.AllCombinations())
                    {
                        cells.AddRange(getCells(errorNode, combo));
                    }

                    return cells.Where(x => x != null).Distinct();
                }

                return getCells(errorNode, null);
            }

            private static bool cellIsError(IRange? range)
            {
                // A null range or a null value counts as no error.
                if (range?.Value == null)
                    return false;
                try
                {
                    // Unboxing succeeds only when the value is a ValueError; any other type throws
                    // InvalidCastException and is treated as a non-error.
                    _ = (ValueError)range.Value;
                    return true;
                }
                catch (InvalidCastException)
                {
                    return false;
                }
            }
        }
    }
}
