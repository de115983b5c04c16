Imports System.Windows.Forms

Namespace Global.ClipboardLinker
    ''' <summary>
    ''' Reads what Excel has put on the clipboard. Excel's copied cells come as tab-separated text,
    ''' one line per row.
    ''' </summary>
    Public NotInheritable Class ClipboardLinker
        Private Const _maxExcelColumnsForPaste As Integer = 255

        Public Shared Function ClipBoardContainsText() As Boolean
            Return Clipboard.ContainsText()
        End Function

        ''' <summary>
        ''' Excel puts its cells on the clipboard with a link to their source, in the "Link" format.
        ''' </summary>
        Public Shared Function ClipBoardContainsExcel() As Boolean
            Return Clipboard.ContainsData("Link") AndAlso Clipboard.ContainsText()
        End Function

        ''' <summary>
        ''' Counts the cells of the widest copied row. The letters that stand in for Excel's separators
        ''' elsewhere are not needed here, as the clipboard text still has its tabs and line breaks.
        ''' </summary>
        Public Shared Function ClipBoardContainsMoreThan255ExcelColumns(rowCapLetter As Char, colCapLetter As Char) As Boolean
            If Not ClipBoardContainsExcel() Then Return False
            For Each row In Clipboard.GetText().Split({vbCrLf, vbLf}, StringSplitOptions.None)
                If row.Split(vbTab).Length > _maxExcelColumnsForPaste Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Cells copied in a SpreadsheetGear view carry that view's clipboard id beside their text.
        ''' </summary>
        Public Shared Function ClipBoardContainsSSGear() As Boolean
            Return Clipboard.ContainsData("SpreadsheetGearClipboardID")
        End Function

        ''' <summary>
        ''' The cells that Excel copied, found in the running Excel from the clipboard's "Link" data:
        ''' "Excel", "[Book]Sheet" and the address in Excel's R1C1 letters, each ended by a null.
        ''' Nothing when the clipboard holds no Excel cells.
        ''' </summary>
        Public Shared Function GetRange(rowCapLetter As Char, colCapLetter As Char) As NetOffice.ExcelApi.Range
            If Not ClipBoardContainsExcel() Then Return Nothing
            Dim data = Clipboard.GetData("Link")
            Dim link As String = If(TryCast(data, String), "")
            If TypeOf data Is IO.Stream Then
                Using reader As New IO.StreamReader(CType(data, IO.Stream), Text.Encoding.Default)
                    link = reader.ReadToEnd()
                End Using
            End If
            Dim parts = link.Split(ChrW(0))
            If parts.Length < 3 Then Return Nothing
            Dim topic = parts(1)
            Dim bookName = topic.Substring(topic.IndexOf("["c) + 1, topic.IndexOf("]"c) - topic.IndexOf("["c) - 1)
            Dim sheet = CType(New NetOffice.ExcelApi.Application(True).Workbooks(bookName).Worksheets(topic.Substring(topic.IndexOf("]"c) + 1)), NetOffice.ExcelApi.Worksheet)
            Dim corners = parts(2).ToUpperInvariant().Split(":"c).Select(Function(corner) corner.Split({Char.ToUpperInvariant(rowCapLetter), Char.ToUpperInvariant(colCapLetter)}, StringSplitOptions.RemoveEmptyEntries)).ToList()
            Dim first = sheet.Cells(CInt(corners(0)(0)), CInt(corners(0)(1)))
            Return sheet.Range(first, sheet.Cells(CInt(corners.Last()(0)), CInt(corners.Last()(1))))
        End Function
    End Class
End Namespace
