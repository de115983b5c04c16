Namespace Forms
''' <summary>
''' Small window that tells what a long run (the part exchange's walk through the assembly) is
''' working on.
''' </summary>
Public Class FormProgress

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub

    ''' <summary>The text under the bar, e.g. the file being read.</summary>
    Public Property InfoText As String
        Get
            Return lblInfo.Text
        End Get
        Set(value As String)
            lblInfo.Text = value
        End Set
    End Property
End Class
End Namespace
