/*
 * Records where a range lives, from either an Excel interop range or a SpreadsheetGear range:
 * workbook name and path, sheet name, and an A1 address without dollar signs. The constructor
 * copies these four strings once. Show later uses them to find or open the workbook in a running
 * Excel, activate the sheet and select the cell.
 */
using SpreadsheetGear;
using System;
using System.IO;
using System.Runtime.InteropServices;
using Excel = NetOffice.ExcelApi;

namespace Ingestor
{
    internal class ExcelSource : FenbeRo.IExcelSource
    {
        public ExcelSource(RangeEither sourceRange)
        {
            if (sourceRange == null)
            {
                throw new ArgumentNullException(nameof(sourceRange));
            }

            if (sourceRange.FromExcel)
            {
                Excel.Range xlRange = sourceRange.UnderlyingXLRange;
                CellAddress = xlRange.Address(false, false);
                SheetName = xlRange.Worksheet.Name;
                Excel.Workbook xlBook = xlRange.Worksheet.Parent as Excel.Workbook;
                WorkbookName = xlBook.Name;
                WorkbookFullPath = xlBook.FullName;
                return;
            }

            IRange ssRange = sourceRange.UnderlyingSSGearRange;
            // SpreadsheetGear ranges are read under the workbook set lock; the finally releases it
            // on both return paths and on exceptions.
            ssRange.WorkbookSet.GetLock();
            try
            {
                CellAddress = ssRange.GetAddress(false, false, ReferenceStyle.A1, false, null);
                SheetName = ssRange.Worksheet.Name;
                // A recorded original Excel file path, when present, takes precedence over the
                // SpreadsheetGear workbook's own name and path, and the name becomes that path's
                // file name.
                if (string.IsNullOrEmpty(sourceRange.FullPathOfOriginalExcelFile))
                {
                    IWorkbook ssBook = ssRange.Worksheet.Workbook;
                    WorkbookName = ssBook.Name;
                    WorkbookFullPath = ssBook.FullName;
                    return;
                }
                WorkbookFullPath = sourceRange.FullPathOfOriginalExcelFile;
                WorkbookName = Path.GetFileName(WorkbookFullPath);
            }
            finally
            {
                ssRange.WorkbookSet.ReleaseLock();
            }
        }

        public string WorkbookName { get; private set; }

        public string WorkbookFullPath { get; private set; }

        public string SheetName { get; private set; }

        public string CellAddress { get; private set; }

        public bool Show(bool openBookIfNecessary)
        {
            Excel.Application app = new Excel.Application(true);
            if (app == null)
            {
                return false;
            }

            // Returns false rather than throwing when the workbook is neither open nor openable.
            Excel.Workbook book = tryGetWorkbookRef(app, WorkbookName, WorkbookFullPath, openBookIfNecessary);
            if (book == null)
            {
                return false;
            }

            // COM failures while activating the sheet or selecting the range are reported as
            // false; other exceptions propagate to the caller.
            try
            {
                (book.Worksheets[SheetName] as Excel.Worksheet).Activate();
                Excel.Range range = (book.ActiveSheet as Excel.Worksheet).Range(CellAddress);
                range.Select();
                range.Activate();
                return true;
            }
            catch (COMException)
            {
                return false;
            }
        }

        /// <summary>
        /// Looks the workbook up by name among those already open. If that throws and opening is
        /// allowed, it opens the file from the full path without updating links and read-only. Any
        /// failure returns null.
        /// </summary>
        private static Excel.Workbook tryGetWorkbookRef(Excel.Application app, string name, string fullPath, bool openBookIfNecessary)
        {
            try
            {
                return app.Workbooks[name];
            }
            catch (Exception)
            {
                if (openBookIfNecessary)
                {
                    try
                    {
                        return app.Workbooks.Open(fullPath, false, true);
                    }
                    catch (Exception)
                    {
                        return null;
                    }
                }
                return null;
            }
        }
    }
}
