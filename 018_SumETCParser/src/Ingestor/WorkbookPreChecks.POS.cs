using System.Collections.Generic;

namespace Ingestor
{
    internal partial class WorkbookPreChecks
    {
        private const string posEnding = " POS";

        /// <summary>
        /// Labels "X POS" that the ingester cannot pair: BlockIngester reads "X POS" as the
        /// positive-constrained twin of "X" only when the label "X" stands in the row directly
        /// above (the sign of X's formula is flipped) or directly below (that row is skipped).
        /// Each unpaired label maps to the addresses where it stands.
        /// </summary>
        private static MultiValueDictionary<string, string> posMisMatchList(IEnumerable<WorksheetEither> sheetsToCheck, int labelColumn)
        {
            MultiValueDictionary<string, string> mismatches = new MultiValueDictionary<string, string>();
            foreach (WorksheetEither sheet in sheetsToCheck)
            {
                int? lastRow = sheet.TopLeftToLastCell(false).RowCount;
                for (int row = 1; row <= lastRow; row++)
                {
                    RangeEither cell = sheet.Cells(row, labelColumn);
                    string label = cell.Formula;
                    if (string.IsNullOrEmpty(label) || label.StartsWith("=") || !label.EndsWith(posEnding))
                    {
                        continue;
                    }
                    string baseName = label.Substring(0, label.Length - posEnding.Length);
                    bool above = row > 1 && sheet.Cells(row - 1, labelColumn).Formula == baseName;
                    bool below = row < lastRow && sheet.Cells(row + 1, labelColumn).Formula == baseName;
                    if (!above && !below)
                    {
                        mismatches.Add(label, cell.FullAddress);
                    }
                }
            }
            return mismatches;
        }
    }
}
