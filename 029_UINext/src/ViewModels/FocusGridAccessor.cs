using System.Collections.Generic;
using FenbeRo;

namespace UINext.ViewModels
{
    /// <summary>
    /// Wraps the three columns (precedents, focus, dependents) as a grid so arrow keys can step
    /// between them by index.
    /// </summary>
    internal class FocusGridAccessor
    {
        private IList<EquationNodeViewModel>[] columns;

        internal EquationNodeViewModel this[int column, int row]
        {
            get
            {
                // Column is clamped to 0..2, so stepping left from precedents or right from
                // dependents stays on the edge column.
                column = System.Math.Max(column, 0);
                column = System.Math.Min(column, columns.Length - 1);

                // Row is in the order that they are rendering, so it's always fine.

                IList<EquationNodeViewModel> child = columns[column];

                // Row is clamped into the target column; moving sideways from row 5 into a column
                // of 2 lands on row 1.
                row = System.Math.Max(row, 0);
                row = System.Math.Min(row, child.Count - 1);

                // An empty column makes the upper clamp give -1, so this brings it back to 0.
                row = System.Math.Max(row, 0);

                // Row 0 of an empty column still throws, which is turned into null so the caller
                // does nothing.
                try
                {
                    return child[row];
                }
                catch (System.ArgumentOutOfRangeException)
                {
                    return null;
                }
            }
        }

        internal FocusGridAccessor(IList<EquationNodeViewModel> left, IList<EquationNodeViewModel> middle, IList<EquationNodeViewModel> right)
        {
            // The lists are held by reference, so the accessor sees every later Clear and Add on
            // them.
            columns = [left, middle, right];
        }

        /// <summary>
        /// Look through our known columns of EquationNodeViewModels.
        /// If we succeed, 'true' is returned and columnIndex and rowIndex are populated.
        /// Otherwise, 'false' is returned and the populated result will always be -1.
        /// </summary>
        internal bool FindEquationNode(IEquationNode node, out int columnIndex, out int rowIndex)
        {
            columnIndex = -1;
            rowIndex = -1;

            // Scans columns left to right and rows top to bottom and stops at the first match.
            for (int ic = 0; ic < this.columns.Length; ic++)
            {
                for (int ir = 0; ir < this.columns[ic].Count; ir++)
                {
                    // Compares by reference on the model, not on the view model wrapping it.
                    if (this.columns[ic][ir].Model == node)
                    {
                        columnIndex = ic;
                        rowIndex = ir;
                        return true;
                    }
                }
            }

            return false;
        }
    }
}
