' A report holding chart and table definitions, both kept out of JSON, plus a chart formatter for
' a given sheet.
Imports SpreadsheetGear

Public Interface IDashboard
    Inherits IReport

    <Newtonsoft.Json.JsonIgnore>
    ReadOnly Property Charts As List(Of IChartDefn)
    <Newtonsoft.Json.JsonIgnore>
    ReadOnly Property Tables As List(Of ITableDefn)
    Function ShowChartFormatter(dashboardSheet As IWorksheet) As Windows.Forms.DialogResult

End Interface
