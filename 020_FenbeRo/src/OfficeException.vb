' Wraps a COMException under a new message, keeping the original in UnderlyingException for
' callers.
Imports System.Runtime.InteropServices
<Serializable>
Public Class OfficeException
    Inherits COMException

    Public ReadOnly Property UnderlyingException As COMException
    Public Sub New(underlying As COMException, message As String)
        MyBase.New(message)
        _UnderlyingException = underlying
    End Sub
End Class
