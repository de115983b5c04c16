' Defines an exception type whose constructors all pass straight to Exception; only the
' single-text constructor also keeps its text in a field, which the Message property prefers over
' the base text.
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

    ''' <summary>
    ''' A deserialized instance leaves that field unset, so Message falls back to the text the base
    ''' type restores.
    ''' </summary>
    Protected Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New(msg As String)
        MyBase.New(msg)
        ' Message returns this field, or the base exception's text when it was not set here.
        _message = msg
    End Sub

    Public Overrides ReadOnly Property Message As String
        Get
            Return If(_message, MyBase.Message)
        End Get
    End Property
End Class
