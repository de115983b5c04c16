' Holds default colours: blue imports, red exports and light-grey counterflow, the last typed as a
' SpreadsheetGear colour.
Imports SpreadsheetGear

Public Class FASTColors
    Public Shared ReadOnly DefaultImportColor As System.Drawing.Color = System.Drawing.Color.Blue
    Public Shared ReadOnly DefaultExportColor As System.Drawing.Color = System.Drawing.Color.Red
    Public Shared ReadOnly DefaultCounterflowColour As SpreadsheetGear.Color = SpreadsheetGear.Colors.LightGray
End Class
