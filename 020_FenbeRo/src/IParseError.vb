''' <summary>
''' Carries only a message. IProblem adds severity and location.
''' </summary>
Public Interface IParseError
    ReadOnly Property Message() As String
End Interface
