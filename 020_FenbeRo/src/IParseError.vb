''' <summary>
''' Carries a code, a line and a message. IProblem adds severity and location.
''' </summary>
Public Interface IParseError
    ReadOnly Property Code() As Integer
    ReadOnly Property Line() As Integer
    ReadOnly Property Message() As String
End Interface
