''' <summary>
''' Exception carrying only a message, passed unchanged to the base Exception.
''' </summary>
Public Class CalmetoSheetTooBigException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class
