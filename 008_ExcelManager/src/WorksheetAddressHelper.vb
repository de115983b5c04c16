''' <summary>
''' A class that can return the address of a cell with the name of the worksheet for working with global functions
''' </summary>
''' <remarks></remarks>
Public Class WorksheetAddressHelper
    Public ReadOnly SheetAddress As String
    Public ReadOnly WorksheetName As String

    Public Sub New(tCell As SpreadsheetGear.IRange)
        ' The address is relative A1 without the sheet name, for example "B3".
        SheetAddress = tCell.GetAddress(False, False, SpreadsheetGear.ReferenceStyle.A1, False, Nothing)
        WorksheetName = tCell.Worksheet.Name

    End Sub

    Public Sub New(tCell As NetOffice.ExcelApi.Range)
        WorksheetName = tCell.Worksheet.Name
        ' Address uses Excel's default absolute form, for example "$B$3", unlike the other
        ' constructor.
        SheetAddress = tCell.Address
    End Sub


End Class
