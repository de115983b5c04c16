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
    End Class
End Namespace
