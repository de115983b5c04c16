''' <summary>
''' Both shared release methods have empty bodies, so calling them does nothing.
''' </summary>
Public Class DummyMarshal
    Public Shared Sub ReleaseCOMObject(ByVal dummy As Object)
    End Sub

    Public Shared Sub FinalReleaseComObject(ByVal dummy As Object)
    End Sub
End Class
