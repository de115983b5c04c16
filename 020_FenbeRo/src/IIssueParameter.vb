''' <summary>
''' A named, untyped issue value with a SpreadsheetGear validation and a parameter type.
''' </summary>
Public Interface IIssueParameter
    Property Name() As String
    Property Value() As Object
    Property Validation() As SpreadsheetGear.IValidation
    Property Type() As IssueParameterType

End Interface
