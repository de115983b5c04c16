' Holds one row of the variables worksheet: its row number and columns A to E. It also carries the
' row classification and component selection string that the reader fills in.
Namespace MacroSheet.IO
Public Class MacroSheetDataRow

    Public Sub New()
    End Sub

    Public Sub New(rowNumber As UShort, objectName As String, objectType As String,
                    Optional objectValue As String = "", Optional objectValueType As String = "")
        Me.RowNumber = rowNumber
        Me.ObjectName = objectName
        Me.ObjectType = objectType
        Me.ObjectValue = objectValue
        Me.ObjectValueType = objectValueType
    End Sub

    Public Property RowNumber As UShort
    Public Property ObjectValueType As String
    Public Property ObjectValue As String
    Public Property ObjectType As String
    Public Property ObjectName As String
    Public Property DataRowType As ExcelDataRowType
    Public Property ObjectReadOnlyValue As String

    Public Property ComponentSelectionString As String

    ''' <summary>
    ''' The reader sets Empty when a row has neither name nor type, Header when it has a name but no
    ''' type, and Complete when it has both.
    ''' </summary>
    Public Enum ExcelDataRowType
        Empty = 0
        Header = 1
        Complete = 2
    End Enum
End Class
End Namespace
