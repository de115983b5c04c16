''' <summary>
''' One issue with a description, raiser, raise date, resolved flag and parameter list.
''' </summary>
Public Interface IIssue
    Property Description() As String
    Property RaisedBy() As String
    Property DateRaised() As Date
    Property Resolved() As Boolean
    Property Parameters() As List(Of IIssueParameter)

End Interface
