''' <summary>
''' Where is typed Object, so check whether it is a node, a range or something else before using it.
''' FriendlyWhere is the text to show the user.
''' </summary>
Public Interface IProblem

    'The level of severity of this problem (e.g. error, trivial, etc.)
    ReadOnly Property Severity As Severity

    'Where the problem occured - could be a Node, a SpreadsheetGear range or something else depending on context.
    ReadOnly Property Where() As Object

    'Friendly name for telling the user where the problem occurred - set by the creator of the problem.
    ReadOnly Property FriendlyWhere() As String

    'Short string identifying the problem for sorting and categorisation purposes
    'e.g. "OptInputsLinkedToUnmergedInputs". Set by the creator of the problem.
    'Leave it blank if you want to just show the actual error message.
    ReadOnly Property Check As String

    'The actual message. e.g. "Optimisation input (score1 OPT) cannot be linked to a non-primary input because it is missing a primary equivalent"
    ReadOnly Property Message() As String

End Interface
