using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using NetOffice.ExcelApi;
using Application = NetOffice.ExcelApi.Application;

namespace DataImportExport
{
    public static class ImportData
    {
        /// <summary>
        /// Prompts the user to import either the selected range or a workbook chosen from a dialog
        /// </summary>
        /// <param name="xlApp"></param>
        /// <returns>The chosen Workbook or Range, or null if the user cancelled</returns>
        public static object ImportRangeOrWorkbook(Application xlApp = null)
        {
            if (xlApp == null)
            {
                // An Excel started here is quit again when nothing is imported.
                xlApp = new Application();
                object imported = ImportRangeOrWorkbook(xlApp);
                if (imported == null)
                    xlApp.Quit();
                return imported;
            }
            try
            {
                var result = DialogResult.OK;
                Workbook wb = null;
                Range rng = GetSelectedRange(xlApp);
                // A single selected cell is treated as no selection, so the user goes straight to
                // the file dialog.
                if (rng != null && rng.Cells.Count > 1)
                {
                    result = MessageBox.Show("Do you want to import the selected range?", "Import data", MessageBoxButtons.YesNoCancel);
                    if (result != DialogResult.Yes)
                    {
                        if (result == DialogResult.No)
                        {
                            wb = GetWbFromDialog(xlApp);
                            if (wb == null)
                                // The user pressed Cancel in the dialog
                                return null;
                        }
                        else // (result == DialogResult.Cancel)
                            return null;
                    }
                }
                else
                {
                    wb = GetWbFromDialog(xlApp);
                    if (wb == null)
                        // The user pressed Cancel in the dialog
                        return null;
                }
                // The workbook comes first because it is only set when the user chose a file;
                // otherwise the selected range is returned.
                if (wb != null)
                    return wb;
                if (rng != null)
                    return rng;
                return null;
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// Returns a list of the column names of the imported range, starting from the second column
        /// </summary>
        /// <param name="rng"></param>
        /// <returns></returns>
        public static List<string> GetImportedPeriods(Range rng)
        {
            try
            {
                List<string> importedPeriods = new List<string>();
                // Column 1 is skipped because it is taken to hold row labels; the periods start in
                // column 2.
                for (int i = 2; i <= rng.Columns.Count; i++)
                {
                    string fieldName = string.Empty;
                    // An empty header becomes an empty string, so two empty headers also count as
                    // a duplicate.
                    if (rng.Cells[1, i].Value != null)
                        fieldName = rng.Cells[1, i].Value.ToString();
                    // Cancel on a duplicate returns null, while OK keeps the duplicate in the
                    // list.
                    if (importedPeriods.Contains(fieldName))
                        if (MessageBox.Show($"There's already a column named {fieldName}!", "Import data", MessageBoxButtons.OKCancel) == DialogResult.Cancel)
                            return null;
                    importedPeriods.Add(fieldName);
                }
                return importedPeriods;
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// Shows a form to allow the reassignment of columns by position
        /// </summary>
        /// <param name="modelPeriods"></param>
        /// <param name="importedPeriods"></param>
        /// <returns>'true' if the users wants to import the data as is, 
        /// or false if the user wants to resort the data</returns>
        public static bool ShowDatesForm(List<string> modelPeriods, List<string> importedPeriods)
        {
            try
            {
                DialogResult result;
                using (var form = new CompareDateColumns(modelPeriods, importedPeriods))
                {
                    result = form.ShowDialog();
                }
                // Any result other than OK, including closing the form, counts as a request to
                // resort.
                return result == DialogResult.OK;
            }
            catch (Exception)
            {
                return false;
            }
        }

        private static Range GetSelectedRange(Application xlApp)
        {
            // Selection may be a chart or shape, in which case the cast yields null and it is
            // treated as no selection.
            if (xlApp.Selection != null)
            {
                return xlApp.Selection as Range;
            }
            return null;
        }

        private static Workbook GetWbFromDialog(Application xlApp)
        {
            try
            {
                string filePath = string.Empty;
                using (OpenFileDialog form = new OpenFileDialog())
                {
                    form.Filter = "Excel and CSV files|*.csv;*.xls*|All Files|*.*";
                    if (form.ShowDialog() != DialogResult.OK)
                        return null;
                    filePath = form.FileName;
                }
                if (string.IsNullOrEmpty(filePath))
                    return null;
                string fileName = Path.GetFileName(filePath);
                // Check if the workbook is already open
                // This is an optimization so the user doesn't have to wait till the file is opened again
                Workbook wb = null;
                try
                {
                    // Workbooks are looked up by file name only, so an open workbook with the same
                    // name from another folder is returned instead of the chosen file.
                    wb = xlApp.Workbooks[fileName];
                }
                catch (Exception) { }
                // Open the file if it was not already open
                if (wb == null)
                    wb = xlApp.Workbooks.Open(filePath);             
                return wb;
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
