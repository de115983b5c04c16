''' <summary>
''' Declares a source range as two settable strings: a worksheet name and a range address.
''' </summary>
Public Interface ISourceRange

    Property Worksheet As String
    Property RangeAddress As String

End Interface
