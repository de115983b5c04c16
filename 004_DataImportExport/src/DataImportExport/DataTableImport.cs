/*
 * Lets the user pick an Excel file, finds the block of non-empty cells on its first sheet, checks
 * the header row for repeated names, shows a column-mapping form, and copies the block into a
 * DataTable of strings. The public entry point opens its own Excel instance when none is passed
 * in. It hands the bounded range to the Range overload, which reads the values in one call. All
 * COM objects it obtains are released before returning. A private helper writes a DataTable out as
 * comma-separated text.
 */
using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using NetOffice.ExcelApi;
using NetOffice.ExcelApi.Enums;
using FenbeRo;
using Application = NetOffice.ExcelApi.Application;

namespace DataImportExport
{
    public static class DataTableImport
    {
        /// <summary>
        /// Prompts the user to select an Excel file and returns the used area of its first sheet as a DataTable of strings.
        /// </summary>
        public static DataTable ImportRangeAsDataTable(Application xlApp = null)
        {
            // Records whether Excel was started here, so the finally block quits only an instance
            // this method owns and leaves a caller's instance running.
            bool usingNewExcel = false;
            if (xlApp == null)
            {
                usingNewExcel = true;
                xlApp = new Application();
            }
            Workbook wb = null;
            try
            {
                DataTable dt = null;
                string filePath;
                using (OpenFileDialog form = new OpenFileDialog())
                {
                    if (form.ShowDialog() != DialogResult.OK)
                        return null;

                    filePath = form.FileName;
                }

                if (string.IsNullOrEmpty(filePath))
                    return null;

                // Turned off while the workbook is opened and searched; the finally block turns it
                // back on whether the import succeeds, is cancelled or fails.
                xlApp.ScreenUpdating = false;
                wb = xlApp.Workbooks.Open(filePath);
                Worksheet ws = (Worksheet)wb.Worksheets[1]; // Assume first sheet
                Range rng, firstCell, lastCell;
                // Find begins after the given cell, so starting at the sheet's last cell and
                // moving forward by rows wraps around to A1 and returns the first non-empty cell.
                firstCell = ws.Cells.Find("*", ws.Cells[ws.Rows.Count, ws.Columns.Count], XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlNext, false);
                // Searching backward from A1 wraps to the last non-empty row, and by columns to the
                // last non-empty column, which together bound the used area without relying on UsedRange.
                lastCell = ws.Cells.Find("*", ws.Cells[1, 1], XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlPrevious, false);
                Range lastColCell = ws.Cells.Find("*", ws.Cells[1, 1], XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByColumns, XlSearchDirection.xlPrevious, false);
                // Takes the last row from one search and the last column from the other. For
                // example, with values in B2, D3 and C5, the range becomes B2:D5.
                rng = ws.Range(firstCell, ws.Cells[lastCell.Row, lastColCell.Column]);
                // Only the column number was needed, so this cell is released right away.
                DummyMarshal.ReleaseCOMObject(lastColCell);
                // Check for duplicate Column names
                System.Collections.Generic.List<string> fieldNames = new System.Collections.Generic.List<string>();
                var result = DialogResult.OK;
                // Walks the first row of the range as headers. Answering OK keeps the repeated
                // name and goes on; Cancel stops the loop and leaves result as Cancel.
                for (int i = 1; i <= rng.Columns.Count; i++)
                {
                    string fieldName = rng.Cells[1, i].Value.ToString();
                    if (fieldNames.Contains(fieldName))
                    {
                        result = MessageBox.Show($"There's already a column named {fieldName}!", "Import data", MessageBoxButtons.OKCancel);
                        if (result == DialogResult.Cancel)
                            break;
                    }    
                    fieldNames.Add(fieldName);
                }

                // Only when every duplicate prompt was answered OK is the data read; otherwise dt
                // stays null and the method returns null.
                if (result == DialogResult.OK)
                {
                    // Ask the user to map the columns
                    using (var form = new DTColumnsMapping(fieldNames, new string[] { "Column Name", "Column Type" }, new object[] { "Formula", "Varies By", "Ignore" }))
                    {
                        form.ShowDialog();
                        var columnsMap = form.ColumnsMap;
                    }
                    
                    // Because rng is a Range, this call goes to the other overload. That overload
                    // also copies the header row as the first data row.
                    dt = ImportRangeAsDataTable(rng);
                }
                if (firstCell != null)
                {
                    DummyMarshal.ReleaseCOMObject(firstCell);
                    firstCell = null;
                }
                if (lastCell != null)
                {
                    DummyMarshal.ReleaseCOMObject(lastCell);
                    lastCell = null;
                }
                if (rng != null)
                {
                    DummyMarshal.ReleaseCOMObject(rng);
                    rng = null;
                }
                if (ws != null)
                {
                    DummyMarshal.ReleaseCOMObject(ws);
                    ws = null;
                }
                wb.Close(false);
                if (wb != null)
                {
                    DummyMarshal.ReleaseCOMObject(wb);
                    wb = null;
                }
                return dt;
            }
            catch (Exception)
            {
                wb?.Close(false);
                return null;
            }
            finally
            {
                if (xlApp != null)
                {
                    xlApp.ScreenUpdating = true;
                    if (usingNewExcel)
                    {
                        xlApp.Quit();
                        DummyMarshal.ReleaseCOMObject(xlApp);
                        xlApp = null;
                    }
                }
            }
        }

        public static DataTable ImportRangeAsDataTable(Range rng)
        {
            DataTable dataTable = new DataTable();
            try
            {
                // Read all the values of the range at once
                object[,] data = (object[,])rng.Value;
                for (int i = 1; i <= rng.Columns.Count; i++)
                {
                    DataColumn dtColumn = new DataColumn();
                    dtColumn.DataType = Type.GetType("System.String");
                    // Columns are named by their 1-based position, not by header text, so repeated
                    // headers cannot clash in the DataTable.
                    string fieldName = i.ToString();
                    dtColumn.ColumnName = fieldName;
                    dataTable.Columns.Add(dtColumn);
                    // Set all the values of the column
                    for (int j = 1; j <= rng.Rows.Count; j++)
                    {
                        string value = string.Empty;
                        // Empty cells become empty strings, not DBNull.
                        if (data[j, i] != null)
                            value = data[j, i].ToString();
                        DataRow dr;
                        // Rows are created only while the first column is filled. Later columns
                        // reuse them by converting the 1-based row to a 0-based index, so j = 3
                        // writes to Rows[2].
                        if (i == 1) // The rows are created while filling the first column
                        {
                            dr = dataTable.NewRow();
                            dr[fieldName] = value;
                            dataTable.Rows.Add(dr);
                        }    
                        else
                        {
                            dr = dataTable.Rows[j - 1];
                            dr[fieldName] = value;
                        }    
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }
            return dataTable;
        }

        /// <summary>
        /// Writes a datatable to a comma separated file
        /// </summary>
        /// <param name="dtDataTable">The table to write</param>
        /// <param name="strFilePath">The file path</param>
        private static void DataTableToCSV(DataTable dtDataTable, string strFilePath)
        {
            // Passing false overwrites any existing file rather than appending to it.
            StreamWriter sw = new StreamWriter(strFilePath, false);
            for (int i = 0; i < dtDataTable.Rows.Count; i++)
            {
                for (int j = 0; j <= dtDataTable.Columns.Count - 1; j++)
                {
                    // A DBNull cell writes nothing, but its separator is still written, so every
                    // line keeps the same number of fields.
                    if (!Convert.IsDBNull(dtDataTable.Rows[i][j]))
                    {
                        string value = dtDataTable.Rows[i][j].ToString();
                        // A value containing a comma is wrapped in quotes, so a,b is written as
                        // "a,b" and stays a single field.
                        if (value.Contains(","))
                        {
                            value = String.Format("\"{0}\"", value);
                            sw.Write(value);
                        }
                        else
                        {
                            sw.Write(dtDataTable.Rows[i][j].ToString());
                        }
                    }
                    // A comma goes after every column except the last, so lines have no trailing
                    // separator.
                    if (j < dtDataTable.Columns.Count - 1)
                    {
                        sw.Write(",");
                    }
                }
                sw.Write(sw.NewLine);
            }
            sw.Close();
        }
    }
}
