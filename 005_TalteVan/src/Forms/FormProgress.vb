Namespace Forms
''' <summary>
''' Small window that tells what a long run (the part exchange's walk through the assembly) is
''' working on.
''' </summary>
Public Class FormProgress
    Inherits Form

    Private ReadOnly _lblInfo As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}

    Public Sub New()
        Text = "MacroSheet"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        ClientSize = New Size(360, 48)
        Controls.Add(_lblInfo)
    End Sub

    Public Property InfoText As String
        Get
            Return _lblInfo.Text
        End Get
        Set(value As String)
            _lblInfo.Text = value
        End Set
    End Property
End Class
End Namespace
