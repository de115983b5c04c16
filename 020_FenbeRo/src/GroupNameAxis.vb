''' <summary>
''' Read-only pairing of a group name with its TimeAxis, both set once in the constructor.
''' </summary>
Public Class GroupNameAxis

    Public ReadOnly GroupName As String
    Public ReadOnly Axis As TimeAxis

    Public Sub New(name As String, pAxis As TimeAxis)
        Me.GroupName = name
        Me.Axis = pAxis
    End Sub

End Class
