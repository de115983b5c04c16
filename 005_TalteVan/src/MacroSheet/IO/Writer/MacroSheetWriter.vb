' Writes macro sheet data rows into the worksheet at index 1 of the workbook given at
' construction. It either appends at the next empty row or overwrites the row that an existing
' data row points to. Both methods hold the workbook set lock while they write the same five
' columns, A to E: name, type, value, read-only value and value type.
Imports SpreadsheetGear

Namespace MacroSheet.IO.Writer
Public Class MacroSheetWriter
    Implements IMacroSheetWriter

    Private ReadOnly _activeWorkbook As IWorkbook

    Public Sub New(adminWorkbook As IWorkbook)
        _activeWorkbook = adminWorkbook
    End Sub

    Public Sub WriteDataRowToExcelSheet(dataRow As MacroSheetDataRow) Implements IMacroSheetWriter.WriteDataRowToExcelSheet
        _activeWorkbook.WorkbookSet.GetLock()
        ' SpreadsheetGear worksheet indexes start at zero, so index 1 is the workbook's second
        ' worksheet.
        Dim userSheet As IWorksheet = _activeWorkbook.Worksheets(1)
        ' The row number becomes the row part of each A1-style address; for example, row 7 fills
        ' cells A7 through E7.
        Dim emptyRowNumber As Integer = MacroSheetHandlingBasics.GetEmptyRowFromVariablesSheet(userSheet)
        userSheet.Range("A" & emptyRowNumber).Value = dataRow.ObjectName
        userSheet.Range("B" & emptyRowNumber).Value = dataRow.ObjectType
        userSheet.Range("C" & emptyRowNumber).Value = dataRow.ObjectValue
        userSheet.Range("D" & emptyRowNumber).Value = dataRow.ObjectReadOnlyValue
        userSheet.Range("E" & emptyRowNumber).Value = dataRow.ObjectValueType
        _activeWorkbook.WorkbookSet.ReleaseLock()
    End Sub

    Public Sub EditExcelDataRow(existingDataRow As MacroSheetDataRow, newDataRow As MacroSheetDataRow) Implements IMacroSheetWriter.EditExcelDataRow
        _activeWorkbook.WorkbookSet.GetLock()
        Dim userSheet As IWorksheet = _activeWorkbook.Worksheets(1)
        ' The row is taken from the existing data row and the values from the new one, so the
        ' entry is rewritten in place and does not move.
        userSheet.Range("A" & existingDataRow.RowNumber).Value = newDataRow.ObjectName
        userSheet.Range("B" & existingDataRow.RowNumber).Value = newDataRow.ObjectType
        userSheet.Range("C" & existingDataRow.RowNumber).Value = newDataRow.ObjectValue
        userSheet.Range("D" & existingDataRow.RowNumber).Value = newDataRow.ObjectReadOnlyValue
        userSheet.Range("E" & existingDataRow.RowNumber).Value = newDataRow.ObjectValueType
        _activeWorkbook.WorkbookSet.ReleaseLock()
    End Sub
End Class
End Namespace
