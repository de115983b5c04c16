/*
 * Finds model inputs whose value the balance sheet depends on, using a side copy of the results
 * workbook so the live results are never edited. checkBalanceSheetDiag reads the imbalance range
 * and goes on only if a numeric cell there exceeds 0.0001 in absolute value. For each eligible
 * input it sets the input to zero, or to the current time for dates, in the copy, then
 * recalculates. It compares the recalculated imbalance with the snapshot taken before any change
 * and restores the input. Ranges are matched between books by sheet name and address, and the copy
 * is closed in a finally block.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using FenbeRo;
using SpreadsheetGear;

using ValueType = SpreadsheetGear.ValueType;

namespace ModelMaker
{
    internal static class BalanceSheetChecker
    {
        /// <summary>
        /// Stops at the first numeric cell beyond the threshold; text, blank and error cells are
        /// ignored, and a null range gives false. With threshold 0.0001, cells 0.00005 and -0.002
        /// give true on the second cell.
        /// </summary>
        private static bool anyNonZeroOrGreaterThan(IRange range, double threshold)
        {
            if (range == null) return false;

            foreach (IRange cell in range.Cells)
            {
                if (cell.ValueType == ValueType.Number && Math.Abs((double)cell.Value) > threshold)
                {
                    return true;
                }
            }
            return false;
        }

        internal static System.Collections.Generic.List<IProblem> checkBalanceSheetDiag(IProject project)
        {
            List<IProblem> retVal = new List<IProblem>();
            var resultHandler = project.ResultHandler;
            if (resultHandler.HasResults)
            {
                var checkRange = resultHandler.BalanceSheetImbalanceRange();
                if (anyNonZeroOrGreaterThan(checkRange, 0.0001))
                {
                    // Declared outside the try so that the finally block can still pass it to
                    // CloseSideCopy, as null if SideCopyOfResultsBook threw.
                    IWorkbook sideCopyWorkbook = null;
                    try
                    {
                        sideCopyWorkbook = resultHandler.SideCopyOfResultsBook();
                        var targetRange = correspondingRangeInSecondBook(checkRange, sideCopyWorkbook);
                        // Snapshot of the imbalance values before any input is changed; every
                        // later recalculation is compared with this, not with the previous input's
                        // result.
                        var intialImbalance = targetRange.Value;
                        
                        // ToList materialises the filtered inputs before the loop starts writing
                        // into the workbook; time nodes and model-constant groups are never
                        // perturbed.
                        foreach (var input in project.EquationNodes().Where(x => x.IsInput && !x.IsBuiltInTimeNode && !(x.Group.IsModelConstantsGroupOrSubGroup)).ToList())
                        {
                            var inputLocation = getInputLocation(input, resultHandler);
                            IRange target = correspondingRangeInSecondBook(inputLocation,sideCopyWorkbook);
                            if (target == null) continue;
                            
                            var oldValue = target.Value;

                            // ['coqpc'] BS: Check for sensitivity to different input values
                            if (input.IsDate)
                                target.Value = DateTime.Now;
                            else
                                target.Value = "0";

                            // Recalculating the whole workbook set lets the change reach the
                            // imbalance range through any sheet.
                            sideCopyWorkbook.WorkbookSet.Calculate();
                            var newImbalance = targetRange.Value;
                            
                            // New errors are tested first, so an input gets at most one problem,
                            // and an error outranks an imbalance warning.
                            if (anyNewErrors(newImbalance, intialImbalance))
                            {
                                retVal.Add(new Problem(Severity.RegularError, input,
                                    "Changing the value of " + input.Name + " causes an error in the model e.g. #DIV/0!"));
                            }
                            else if (!areApproximatelyEqual(newImbalance, intialImbalance, 0.0001))
                            {
                                retVal.Add(new Problem(Severity.Warning, input, 
                                    "Changing the value of "+input.Name +" causes a balance sheet imbalance."));
                            }
                            
                            // Restoring before the next input keeps each test isolated, so changes
                            // never accumulate across inputs.
                            target.Value = oldValue;
                        } 
                    }
                    finally
                    {
                        resultHandler.CloseSideCopy(sideCopyWorkbook);               
                    }
                }
            }
            return retVal;
        }

        private static bool anyNewErrors(object currentImbalance, object previousImbalance)
        {
            // Non-array values, and arrays of different shapes, count as having no new errors.
            if (currentImbalance is not object[,] currentRange) return false;
            if (previousImbalance is not object[,] previousRange) return false;

            int rows = currentRange.GetLength(0);
            int columns = currentRange.GetLength(1);

            if (rows != previousRange.GetLength(0) || columns != previousRange.GetLength(1))
            {
                return false;
            }
            for (int i = 0; i < rows; i++)
            {
                for (int j = 0; j < columns; j++)
                {
                    object current = currentRange[i, j];
                    object previous = previousRange[i, j];

                    bool currentIsError = current is ValueError;
                    bool previousIsError = previous is ValueError;

                    // Only an error appearing where the snapshot had none counts; an error that
                    // persists or disappears does not.
                    if (currentIsError && !previousIsError)
                    {
                        return true; // Error output in current but not in previous
                    }
                }
            }
            return false;
        }

        // ['coqpc']
        private static IRange getInputLocation(IEquationNode input, IMainScreenCalcBlockHandler resultHandler)
        {
            // A constant occupies one cell; other inputs span from their start cell to the cell
            // given by EndRight, forming one rectangular range.
            if (input.IsConstant)
            {
                return resultHandler.GetAddressOfVariableMainBlock(input, false, false);
            }
            else
            {
                var start = resultHandler.GetAddressOfVariableMainBlock(input, false, false);
                var end = start.EndRight;

                return start.Worksheet.Cells[start.Row, start.Column, end.Row, end.Column]; // Our range.
            }
        }

        // ['coqpc'] BS: Comparison of results in approximate terms
        private static bool areApproximatelyEqual(object a, object b, double tolerance)
        {
            if (a is not object[,] arrayA) return false;
            if (b is not object[,] arrayB) return false;

            if (arrayA.GetLength(0) != arrayB.GetLength(0) || arrayA.GetLength(1) != arrayB.GetLength(1))
                return false;

            for (int i = 0; i < arrayA.GetLength(0); i++)
            {
                for (int j = 0; j < arrayA.GetLength(1); j++)
                {
                    // Equals settles identical values, including matching text or errors, first;
                    // only unequal pairs that are both numeric get the tolerance test. For
                    // example, 1.00005 against 1.0 differs by 0.00005 and passes, while 1.0
                    // against text "1" fails.
                    if (!Equals(arrayA[i, j], arrayB[i, j]))
                    {
                        if (isNumber(arrayA[i, j]) && isNumber(arrayB[i, j]))
                        {
                            if (Math.Abs((double)arrayA[i, j] - (double)arrayB[i, j]) > tolerance)
                                return false;
                        }
                        else
                        {
                            return false;
                        }
                    }
                }
            }

            return true;
        }

        private static bool isNumber(object value)
        {
            return value is sbyte || value is byte || value is short || value is ushort ||
                   value is int || value is uint || value is long || value is ulong ||
                   value is float || value is double || value is decimal;
        }

        /// <summary>
        /// Mapping uses only the sheet name and address, so the side copy must keep the same sheet
        /// names and layout; a missing sheet throws ArgumentException rather than returning null.
        /// </summary>
        private static IRange correspondingRangeInSecondBook(IRange sourceRange, IWorkbook targetWorkbook)
        {
            var worksheetName = sourceRange.Worksheet.Name;
            var rangeAddress = sourceRange.Address;

            var targetWorksheet = targetWorkbook.Worksheets[worksheetName];
            if (targetWorksheet == null)
            {
                throw new ArgumentException($"Worksheet '{worksheetName}' does not exist in the target workbook.");
            }

            return targetWorksheet.Cells[rangeAddress];
        }
    }
}
