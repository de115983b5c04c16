Namespace MacroSheet.IO.Reader
''' <summary>Reads the complete rows of a macro sheet's variables table.</summary>
Public Interface IMacroSheetReader
    Function ReadExcelDataRows() As IList(Of MacroSheetDataRow)
End Interface
End Namespace
