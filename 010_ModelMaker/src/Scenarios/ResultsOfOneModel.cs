/*
 * Collects one scenario's calculated results from a recalculated workbook, keyed by variable name
 * and, inside each variable, by element combination. The constructor builds one result per mapped
 * sheet range. The export then writes each variable's block in turn from a start cell that moves
 * forward.
 */
using FenbeRo;
using SpreadsheetGear;
using System;
using System.Collections.Generic;

namespace ModelMaker.Scenarios
{
    [Serializable()]
    public class ResultsOfOneModel : Dictionary<string, IModelResultsOneVariable>, IResultsOfOneModel
    {
        internal ResultsOfOneModel(IWorkbook newBook, Dictionary<NameAndElements, SheetNameAndAddress> variableToRangeMapping, int numberOfPeriods)
        {
            foreach (var item in variableToRangeMapping)
            {
                IModelResultsOneVariable elementCombinationResult;
                // Keys with the same name but different element combinations share one
                // per-variable entry, and that entry's constant flag comes from the first key met
                // for the name.
                if (ContainsKey(item.Key.Name))
                {
                    elementCombinationResult = this[item.Key.Name];
                }
                else
                {
                    elementCombinationResult = new ModelResultsOneVariable(item.Key.IsConstant);
                    this.Add(item.Key.Name, elementCombinationResult);
                }
                // A key with no elements is stored under an empty MMElements.
                if (item.Key.Elems == null)
                    elementCombinationResult.Add(new MMElements(), new ModelResultOneElementCombination(item.Value, item.Key.IsConstant, newBook, numberOfPeriods));
                else
                    elementCombinationResult.Add(item.Key.Elems, new ModelResultOneElementCombination(item.Value, item.Key.IsConstant, newBook, numberOfPeriods));
            }


        }

        public SpreadsheetGear.IRange ExportToPowerBITable(SpreadsheetGear.IRange startCell, string scenarioName)
        {
            foreach (var item in this)
            {
                // Each export returns the cell to continue from, so the next variable starts where
                // the previous one left off; with no variables the start cell comes back
                // unchanged.
                startCell = item.Value.ExportToPowerBITable(startCell, new List<string>() { scenarioName, item.Key});
            }
            return startCell;
        }
    }
}
