/*
 * Finds formula cells in a worksheet's used range whose formula differs from one in the run of
 * filled cells to their right or below, and wraps each in a CellAndLabel. Formulas are compared in
 * R1C1 form, so a formula copied across or down compares equal to its source.
 */
using SpreadsheetGear;
using System.Collections.Generic;
using System.Linq;

namespace Ingestor
{
    public static class SpreadsheetQAndD
    {
        public static IEnumerable<CellAndLabel> Unique(IWorksheet worksheet)
        {
            IRange used = worksheet.UsedRange;
            List<IRange> uniqueCells = new List<IRange>();
            for (int row = 0; row < used.RowCount; row++)
            {
                for (int column = 0; column < used.ColumnCount; column++)
                {
                    IRange cell = used[row, column];
                    if (!cell.HasFormula)
                    {
                        continue;
                    }

                    string formula = cell.FormulaR1C1;
                    bool isUnique = true;
                    // Each scan stops at the first cell whose value is null; cells holding
                    // constants are passed over without ending the run.
                    for (int right = column + 1; right < used.ColumnCount && isUnique; right++)
                    {
                        IRange neighbour = used[row, right];
                        if (neighbour.Value == null)
                        {
                            break;
                        }
                        if (neighbour.HasFormula && neighbour.FormulaR1C1 != formula)
                        {
                            isUnique = false;
                            break;
                        }
                    }
                    if (isUnique)
                    {
                        for (int below = row + 1; below < used.RowCount && isUnique; below++)
                        {
                            IRange neighbour = used[below, column];
                            if (neighbour.Value == null)
                            {
                                break;
                            }
                            if (neighbour.HasFormula && neighbour.FormulaR1C1 != formula)
                            {
                                isUnique = false;
                                break;
                            }
                        }
                    }
                    // Only cells with a differing neighbour are kept. Example: =RC[-1]*2 in B1 and
                    // =RC[-1]+1 in a filled C1 put B1 in the list.
                    if (!isUnique)
                    {
                        uniqueCells.Add(cell);
                    }
                }
            }
            // The projection is lazy, so CellAndLabel objects and their label searches are built
            // again on each enumeration.
            return uniqueCells.Select(x => new CellAndLabel(x));
        }
    }
}
