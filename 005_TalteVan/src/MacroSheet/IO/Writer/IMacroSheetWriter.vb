Namespace MacroSheet.IO.Writer
''' <summary>Writes rows into a macro sheet's variables table.</summary>
Public Interface IMacroSheetWriter
    Sub WriteDataRowToExcelSheet(dataRow As MacroSheetDataRow)
    Sub EditExcelDataRow(existingDataRow As MacroSheetDataRow, newDataRow As MacroSheetDataRow)
End Interface
End Namespace
