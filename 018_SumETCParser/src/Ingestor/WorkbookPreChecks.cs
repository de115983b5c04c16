/*
 * Checks a workbook before parsing and reports problems on a newly added sheet. Labels are the
 * constant, non-formula text in one fixed column of every sheet. Repeated labels, as kept by
 * ValuesWithDuplicates, are listed with their cell addresses. Each check returns null when there
 * is nothing to report, and otherwise returns the new sheet, added to the workbook that owns the
 * first checked sheet.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Ingestor
{
    internal partial class WorkbookPreChecks
    {
        private readonly WorkbookEither workbook;
        private readonly int labelColumn;

        /// <summary>
        /// labelColumn is a 1-based column number, as passed to Cells; values outside 1 to 16350
        /// are rejected.
        /// </summary>
        public WorkbookPreChecks(WorkbookEither workbook, int labelColumn)
        {
            this.workbook = workbook ?? throw new ArgumentNullException(nameof(workbook));
            if (labelColumn < 1 || labelColumn > 16350)
            {
                throw new ArgumentOutOfRangeException(nameof(labelColumn));
            }
            this.labelColumn = labelColumn;
        }

        public WorksheetEither ListOfDuplicateLabels()
        {
            return ListOfDuplicateLabels(workbook.Worksheets.Values, labelColumn);
        }

        public static WorksheetEither ListOfDuplicateLabels(IEnumerable<WorksheetEither> sheetsToCheck, int labelColumn)
        {
            MultiValueDictionary<string, string> duplicates = duplicateLabelList(sheetsToCheck, labelColumn);
            // Returning null here also covers an empty sheet list, where First would throw. The
            // sheet sequence is enumerated twice, once for the labels and once for First.
            if (!duplicates.Any())
            {
                return null;
            }
            return makeSheetFromList(duplicates, sheetsToCheck.First().Workbook);
        }

        private static WorksheetEither makeSheetFromList(MultiValueDictionary<string, string> dupLabels, WorkbookEither bookToInsertInto)
        {
            // Row 1 holds headers, and each label gets its own row from row 2 with its locations
            // across column B onward. Example: a label found at two addresses fills A2 with the
            // label and B2 and C2 with the addresses.
            WorksheetEither sheet = bookToInsertInto.NewSheet();
            sheet.Cells(1, 1).Formula = "Label";
            sheet.Cells(1, 2).Formula = "Locations";
            int row = 2;
            foreach (KeyValuePair<string, List<string>> entry in dupLabels)
            {
                sheet.Cells(row, 1).Formula = entry.Key;
                for (int i = 0; i < entry.Value.Count; i++)
                {
                    sheet.Cells(row, i + 2).Formula = entry.Value[i];
                }
                row++;
            }
            return sheet;
        }

        /// <summary>
        /// Writes one row per entry under a two-cell header, with the key in column A and the value
        /// in column B.
        /// </summary>
        private static WorksheetEither makeSheetFromList(Dictionary<string, string> posMismatches, WorkbookEither bookToInsertInto)
        {
            WorksheetEither sheet = bookToInsertInto.NewSheet();
            sheet.Cells(1, 1).Formula = "POS Line";
            sheet.Cells(1, 2).Formula = "Location";
            int row = 2;
            foreach (KeyValuePair<string, string> entry in posMismatches)
            {
                sheet.Cells(row, 1).Formula = entry.Key;
                sheet.Cells(row, 2).Formula = entry.Value;
                row++;
            }
            return sheet;
        }

        private static MultiValueDictionary<string, string> duplicateLabelList(IEnumerable<WorksheetEither> sheetsToCheck, int labelColumn)
        {
            MultiValueDictionary<string, string> labels = new MultiValueDictionary<string, string>();
            foreach (WorksheetEither sheet in sheetsToCheck)
            {
                foreach (KeyValuePair<string, string> entry in getSheetLabelsAndAddresses(sheet, labelColumn))
                {
                    labels.Add(entry.Key, entry.Value);
                }
            }
            return labels.ValuesWithDuplicates();
        }

        private static List<KeyValuePair<string, string>> getSheetLabelsAndAddresses(WorksheetEither sheet, int labelColumn)
        {
            // The range runs from the top-left cell, so its row count is the last used row number.
            // If that count is null, the loop comparison is false and no rows are read.
            int? lastRow = sheet.TopLeftToLastCell(false).RowCount;
            List<KeyValuePair<string, string>> labels = new List<KeyValuePair<string, string>>();
            for (int row = 1; row <= lastRow; row++)
            {
                RangeEither cell = sheet.Cells(row, labelColumn);
                string label = cell.Formula;
                // Empty cells and formulas (text starting with "=") are not labels, so computed
                // cells never count as duplicates.
                if (!string.IsNullOrEmpty(label) && !label.StartsWith("="))
                {
                    labels.Add(new KeyValuePair<string, string>(label, cell.FullAddress));
                }
            }
            return labels;
        }

        public WorksheetEither ListOfPOSMisMatches()
        {
            return ListOfPOSMisMatches(workbook.Worksheets.Values, labelColumn);
        }

        public static WorksheetEither ListOfPOSMisMatches(IEnumerable<WorksheetEither> sheetsToCheck, int labelColumn)
        {
            // Same null-or-new-sheet contract as the duplicate check, using the multi-value form
            // of the report sheet.
            MultiValueDictionary<string, string> mismatches = posMisMatchList(sheetsToCheck, labelColumn);
            if (!mismatches.Any())
            {
                return null;
            }
            return makeSheetFromList(mismatches, sheetsToCheck.First().Workbook);
        }
    }
}
