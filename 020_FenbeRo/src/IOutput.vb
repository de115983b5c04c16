''' <summary>
''' A list of line items to be output on one sheet, as Output holds it.
''' </summary>
Public Interface IOutput
    Property OutputID As String
    Property OutputLineItems As List(Of OutputLineItem)
    Property SheetName As String
End Interface

''' <summary>
''' One line of an output, as OutputLineItem holds it.
''' </summary>
Public Interface IOutputLineItem
    Property LineItemID As String
    Property Style As String
    Property BlankLineAfter As Boolean
End Interface
