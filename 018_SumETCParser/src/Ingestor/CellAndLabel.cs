/*
 * Derives a readable row and column label for a spreadsheet cell from text above it and to its
 * left. Each search first tries the edge of the nearest filled block, found with EndUp or EndLeft.
 * Failing that, it takes the first non-empty cell scanning in from the sheet edge, and yields "??"
 * if nothing is found.
 */
using SpreadsheetGear;

namespace Ingestor
{
    public class CellAndLabel
    {
        public IRange Cell { get; }

        private string RowLabel { get; }

        private string ColumnLabel { get; }

        private string FullLabel
        {
            get
            {
                return RowLabel + "." + ColumnLabel;
            }
        }

        /// <summary>
        /// Both labels are computed once here from the sheet as it stands, so later edits to the
        /// sheet do not change them.
        /// </summary>
        public CellAndLabel(IRange cell)
        {
            Cell = cell;
            RowLabel = FindRowLabel(cell);
            ColumnLabel = FindColumnLabel(cell);
        }

        private static string FindColumnLabel(IRange cell)
        {
            IWorksheet sheet = cell.Worksheet;
            IRange candidate = cell;
            if (candidate.Column > 0)
            {
                candidate = candidate.Offset(0, -1).EndLeft;
            }
            // The jump result is accepted only when it starts a block (column 0 or an empty cell
            // to its left) and has text. In column 0 no jump is made, so the cell's own text can
            // become the label.
            if (candidate.Column == 0 || sheet.Cells[candidate.Row, candidate.Column - 1].Text == "")
            {
                if (!string.IsNullOrEmpty(candidate.Text))
                {
                    return candidate.Text;
                }
            }
            for (int column = 0; column < cell.Column; column++)
            {
                candidate = sheet.Cells[cell.Row, column];
                if (!string.IsNullOrEmpty(candidate.Text))
                {
                    return candidate.Text;
                }
            }
            return "??";
        }

        private static string FindRowLabel(IRange cell)
        {
            IWorksheet sheet = cell.Worksheet;
            IRange candidate = cell;
            if (candidate.Row > 0)
            {
                candidate = candidate.Offset(-1, 0).EndUp;
            }
            // Same rule as the column search, applied upward: the block start must be in row 0 or
            // have an empty cell above it.
            if (candidate.Row == 0 || sheet.Cells[candidate.Row - 1, candidate.Column].Text == "")
            {
                if (!string.IsNullOrEmpty(candidate.Text))
                {
                    return candidate.Text;
                }
            }
            for (int row = 0; row < cell.Row; row++)
            {
                candidate = sheet.Cells[row, cell.Column];
                if (!string.IsNullOrEmpty(candidate.Text))
                {
                    return candidate.Text;
                }
            }
            return "??";
        }
    }
}
