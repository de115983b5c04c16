<Serializable()> Public Class FilePointer

    'Point to the file that is this model
    Private localLocation As String
    Public Sub New(stringPointer As String)
        localLocation = stringPointer
    End Sub
    Public Overrides Function ToString() As String
        If localLocation.StartsWith("file:///") Then
            Return (New Uri(localLocation)).LocalPath
        Else 'full path
            Return localLocation
        End If

    End Function

End Class
