' NLog layout renderer, registered as IndentationLayout, that writes the IndentationPadding string
' several times. The number of repeats comes from the log event's first parameter, but only when
' that parameter is numeric.
Imports System.Text
Imports NLog
Imports NLog.LayoutRenderers

<LayoutRenderer("IndentationLayout")>
Public NotInheritable Class IndentationLayoutRenderer
    Inherits LayoutRenderer

    Private _ignore As UInteger = 12
    Private _ipadding As String = "    "

    Public Property Ignore As UInteger
        Get
            Return _ignore
        End Get
        Set(value As UInteger)
            _ignore = value
        End Set
    End Property

    Public Property IndentationPadding As String
        Get
            Return _ipadding
        End Get
        Set(value As String)
            _ipadding = value
        End Set
    End Property

    Protected Overrides Sub Append(builder As System.Text.StringBuilder, logEvent As NLog.LogEventInfo)
        Dim indentationLevel = 0

        If DirectCast(logEvent.Parameters, Object()) IsNot Nothing AndAlso
           DirectCast(logEvent.Parameters, Object()).Count > 0 AndAlso
           IsNumeric(DirectCast(logEvent.Parameters, Object())(0)) Then
            ' Val reads the number and CInt rounds it, so a first parameter of "2.6" gives level
            ' 3.
            indentationLevel = CInt(Val(DirectCast(logEvent.Parameters, Object())(0)))
        End If

        ' The loop bound is inclusive, so level N appends N+1 paddings. Without a numeric first
        ' parameter the level stays 0 and one padding is still written.
        For i = 0 To indentationLevel
            builder.Append(_ipadding)
        Next
    End Sub

End Class
