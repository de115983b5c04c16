''' <summary>
''' Dictionary of scenario name, results
''' </summary>
Public Interface IResultsOfModels
    Inherits IDictionary(Of String, IResultsOfOneModel)
    ''' <summary>
    ''' Unlike the single-model export, this takes no start cell or scenario name and returns a
    ''' workbook.
    ''' </summary>
    Function ExportToPowerBITable() As SpreadsheetGear.IWorkbook

End Interface
