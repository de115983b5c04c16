using System;
using System.Collections.Generic;
using NetOffice.ExcelApi;
using System.Windows.Forms;

namespace DataImportExport
{
    /// <summary>
    /// Builds GETPIVOTDATA formulas from a selected pivot cell so the reference keeps working when
    /// the formula is placed in another sheet or workbook.
    /// </summary>
    public static class PivotTableImport
    {
        /// <summary>
        /// A Pivot Table has been selected as a bank
        /// </summary>
        /// <param name="sourceCell">THe cell where a pivot table is</param>
        /// <param name="destCell">The Cell in the active model where this pivot should continue to reference</param>
        public static void ProcessSelectedPivotCell(Range sourceCell, Range destCell)
        {
            //create a GETPIVOTDATAformula that we can move about
            string pivotFormula = GeneratePivotDataFormula(sourceCell, destCell);
            // On any failure the generator returns an empty string after showing a message, and
            // the destination cell is then left as it was.
            if (!string.IsNullOrEmpty(pivotFormula))
                destCell.Formula = pivotFormula;
        }

        /// <summary>
        /// Returns "=GETPIVOTDATA(\"field\",ref, \"Region\",\"North\",...)" with one field/item
        /// pair per row and column item, or an empty string if anything fails.
        /// </summary>
        private static string GeneratePivotDataFormula(Range sourceCell, Range destCell)
        {
            string formula = string.Empty;

            try
            {
                PivotCell pCell = sourceCell.PivotCell;

                //get part of the formula:
                string fieldName = pCell.DataField.Name;

                // Holds alternating field name and item name, already quoted, in row-then-column
                // order.
                List<string> parameters = new List<string>();

                // loop through row items
                PivotItemList rowItems = pCell.RowItems;
                // PivotItemList is one-based, so the loop runs from 1 to Count inclusive.
                for (int c = 1; c <= rowItems.Count; c++)
                {
                    PivotItem rowItem = rowItems[c];
                    PivotField itemParentField = rowItem.Parent as PivotField;
                    parameters.Add(string.Format("\"{0}\"", itemParentField.Name));   //needs to be in quotes as a string
                    parameters.Add(string.Format("\"{0}\"", rowItem.Name));
                }
                // loop through column items
                PivotItemList columnItems = pCell.ColumnItems;
                for (int c = 1; c <= columnItems.Count; c++)
                {
                    PivotItem columnItem = columnItems[c];
                    PivotField itemParentField = columnItem.Parent as PivotField;
                    parameters.Add(string.Format("\"{0}\"", itemParentField.Name));   //needs to be in quotes as a string
                    parameters.Add(string.Format("\"{0}\"", columnItem.Name));
                }
                //create the parameteres part of the formula
                string paramText = string.Join(",", parameters);

                // Workbook and sheet names decide how much qualification the pivot reference
                // needs: none, sheet only, or workbook and sheet.
                Workbook sourceBook = sourceCell.Worksheet.Parent as Workbook;
                Workbook destBook = destCell.Worksheet.Parent as Workbook;

                string sourceBookName = sourceBook.Name;
                string destBookName = destBook.Name;
                string sourceSheetName = sourceCell.Worksheet.Name;
                string destSheetName = destCell.Worksheet.Name;
                string sourceRange;

                if (sourceBookName == destBookName && sourceSheetName == destSheetName)
                {
                    //source and dest on same book and same sheet
                    sourceRange = sourceCell.Address;
                    destCell.Select();
                }
                else if (sourceBookName == destBookName && sourceSheetName != destSheetName)
                {
                    //source and dest on same book but source is another sheet

                    //don't need to activate the destination book as its already current
                    Worksheet destSheet = destCell.Worksheet;
                    // The sheet name is always wrapped in single quotes so names with spaces still
                    // parse.
                    sourceRange = "'" + sourceSheetName + "'!" + sourceCell.Address; 
                    destSheet.Select();
                    destCell.Select();
                }
                else
                {
                    //sources is a new book
                    
                    Worksheet destSheet = destCell.Worksheet;
                    Workbook destSheetBook = destSheet.Parent as Workbook;

                    // External references take the form '[Book.xlsx]Sheet'!$A$1, with the book in
                    // brackets inside the quotes.
                    sourceRange = "'[" + sourceBookName + "]" + sourceSheetName + "'!" + sourceCell.Address;
                   

                   //go back to the model
                    destSheetBook.Activate();
                    destSheet.Select();
                    destCell.Select();
                }

                //create formula example
                if (string.IsNullOrEmpty(paramText))
                {
                    formula = string.Format("=GETPIVOTDATA(\"{0}\",{1})", fieldName, sourceRange);
                }
                else
                {
                    formula = string.Format("=GETPIVOTDATA(\"{0}\",{1}, {2})", fieldName, sourceRange,  paramText);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Openbox - error in getting pivot data");
            }

            return formula;
        }
    }
}
