/*
 * Presents one sheet interface over either an Excel worksheet reached through NetOffice or a
 * SpreadsheetGear IWorksheet. The constructor used sets _fromXL, and every member branches on it
 * to call the matching library, with Excel calls wrapped in the ExcelManager.ExcelTrier helpers.
 * Cells and ranges come back as RangeEither, the workbook as WorkbookEither and names as
 * NameEither. The two Underlying accessors expose the raw sheet and throw
 * InvalidOperationException when asked for the other backend.
 */
using System;
using System.Collections.Generic;
using FenbeRo;
using SpreadsheetGear;

public class WorksheetEither 
{
    NetOffice.ExcelApi.Worksheet _xlSheet;
    IWorksheet _ssGearSheet;

    /// <summary>
    /// Fixed at construction; only the field for the chosen backend is set.
    /// </summary>
    bool _fromXL;


    /// <summary>
    /// Row and Column are 1-based as in Excel; SpreadsheetGear's Cells indexer is 0-based, so
    /// Cells(1, 1) maps to Cells[0, 0], both being A1.
    /// </summary>
    public RangeEither Cells(int Row, int Column)
    {
        if (_fromXL)
        {
            return new RangeEither(ExcelManager.ExcelTrier.TryGetRange(() => _xlSheet.Cells[Row, Column], false, true));
        }
        else
        {
            return new RangeEither(_ssGearSheet.Cells[Row - 1, Column - 1]);
        }


    }

    /// <summary>
    /// Asks Excel for the last used cell; returns null when the Cells range could not be obtained.
    /// </summary>
    static NetOffice.ExcelApi.Range getLastCell(NetOffice.ExcelApi.Worksheet pSheet)
    {
        var ocell = ExcelManager.ExcelTrier.TryGetRange(() => pSheet.Cells,true);
        if (ocell == null)
            return null;

        try
        {
            return ocell.SpecialCells(NetOffice.ExcelApi.Enums.XlCellType.xlCellTypeLastCell);
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            //if there isn't a table for the sheet, we'll get an exception; use vba version
            var urange = pSheet.UsedRange;
            // A used range starting at row 3 with 5 rows ends at row 3 + 5 - 1 = 7, and columns
            // are worked out the same way.
            int lastColumn = urange.Column + urange.Columns.Count - 1;
            int lastRow = urange.Row + urange.Rows.Count - 1;
            return pSheet.Cells[lastRow, lastColumn];
        }
    }

    static string addressOfLastXLCell(NetOffice.ExcelApi.Worksheet tsheet)
    {
        return getLastCell(tsheet).Address;
    }

    public TimeAxis TimeAxis
    {
        get
        {
                if (_fromXL)
                {
                    return ExcelManager.SheetGroupLink.SheetTimeAxis(_xlSheet);
                }
                else
                {
                    return SheetAxisTypeHelper.getTimeAxis(_ssGearSheet);
                }

        }
    }


    public WorkbookEither Workbook 
    {
        get 
        {
            if (_fromXL)
            {
                // The Excel sheet's Parent is cast to a Workbook.
                return new WorkbookEither( (NetOffice.ExcelApi.Workbook) ExcelManager.ExcelTrier.tryExcelFunction(() => _xlSheet.Parent) );
            }
            else
            {
                return new WorkbookEither(_ssGearSheet.Workbook);
            }

        }
    }


    public Dictionary<string, NameEither> Names
    {
        get
        {
            // A new dictionary is built on each read; Dictionary.Add throws ArgumentException if
            // two names share a key.
            Dictionary<string, NameEither> DictControls = new Dictionary<string, NameEither>();
            if (_fromXL)
            {
                var lnames = ExcelManager.ExcelTrier.tryExcelFunction(() => this._xlSheet.Names);
                // An unreadable Excel Names collection yields an empty dictionary instead of an
                // exception.
                if (lnames == null) return DictControls;

                foreach (NetOffice.ExcelApi.Name tname in _xlSheet.Names)
                {
                    DictControls.Add(tname.Name, new NameEither( tname));
                }
                return DictControls;
            }
            else
            {
                //sheetgear
                foreach (IName tname in _ssGearSheet.Names)
                {
                    DictControls.Add(tname.Name, new NameEither(tname));
                }

                return DictControls;
            }
        }
    }

    public WorksheetEither(NetOffice.ExcelApi.Worksheet Worksheet)
    {
        _xlSheet = Worksheet;_fromXL=true;
    }
    public WorksheetEither(IWorksheet Worksheet)
    {
        _ssGearSheet = Worksheet; _fromXL = false;
    }


    public string Name 
    {
        get 
        {
            if (_fromXL)
            {
                return ExcelManager.ExcelTrier.tryExcelFunction(() => _xlSheet.Name);
            }
            else
            {
                return _ssGearSheet.Name;
            }

        }
    }

    public bool ProtectContents
    {
        get
        {
            if (_fromXL)
            {
                // A null result from the helper reads as false, meaning not protected.
                return ExcelManager.ExcelTrier.tryExcelFunction(() => _xlSheet.ProtectContents).GetValueOrDefault();
            }
            else
            {
                return _ssGearSheet.ProtectContents;
            }

        }
    }

    public NetOffice.ExcelApi.Worksheet UnderlyingXLSheet
    {
        get
        {
            if (_fromXL)
            {
                return _xlSheet;
            }
            else
            {
                throw new InvalidOperationException();
            }
        }
    }

    public IWorksheet UnderlyingSSGearSheet
    {
        get
        {
            if (_fromXL)
            {
                throw new InvalidOperationException();
            }
            else
            {
                return _ssGearSheet;
            }
        }

    }


    /// <summary>
    /// Returns the block from column A down to the sheet's last used cell, starting at row 1, or at
    /// row 2 with excludeTopRow.
    /// </summary>
    public RangeEither TopLeftToLastCell(bool excludeTopRow)
    {
        if (_fromXL)
        {
            string topCell;
            string lastCellAddress = ExcelManager.ExcelTrier.tryExcelFunction(() => addressOfLastXLCell(_xlSheet));
            // Throws when no last-cell address came back.
            if (string.IsNullOrEmpty(lastCellAddress))
            {
                throw new CalmetoReportException("Could not find the last cell on the sheet. Excel may be busy.");
            }

            if (excludeTopRow)
            {
    
                topCell = "A2";
            }
            else
            {
                topCell = "A1";
            }
            return new RangeEither(ExcelManager.ExcelTrier.TryGetRange(() => _xlSheet.Range(topCell, lastCellAddress),false));

        }
        else
        {
            // For a used range B2:D10, Row 1 and RowCount 9 give lastRow 9, and Column 1 and
            // ColumnCount 3 give lastColumn 3, all 0-based, so the result is A1:D10 or A2:D10.
            IRange range = _ssGearSheet.UsedRange;
            int lastColumn = range.Column + range.ColumnCount - 1;
            int lastRow = range.Row + range.RowCount - 1;
            int firstRow;

            if (excludeTopRow)
            {

                // Row index 1 is sheet row 2 in SpreadsheetGear's 0-based indexing.
                firstRow = 1;
            }
            else
            {
                firstRow = 0;
            }
            return new RangeEither( _ssGearSheet.Cells[firstRow, 0, lastRow, lastColumn]);
        }
    }

}
