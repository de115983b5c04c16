Imports System.Diagnostics.CodeAnalysis

<Serializable>
<SuppressMessage("Microsoft.Usage", "CA2237:MarkISerializableTypesWithSerializable")>
Public Class EngineError
    Inherits Exception

    Private _message As String

    Sub New()
        MyBase.New
    End Sub

    Public Sub New(msg As String, base As Exception)
        MyBase.New(msg, base)
    End Sub

    Protected Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New(msg As String)
        MyBase.New(msg)
        ' Message returns this field, not the base exception's text, so only this constructor
        ' gives Message a value.
        _message = msg
    End Sub

    Public Overrides ReadOnly Property Message As String
        Get
            Return _message
        End Get
    End Property
End Class
