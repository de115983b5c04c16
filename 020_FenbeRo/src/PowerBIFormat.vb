''' <summary>
''' Values start at 1, so an unset 0 matches neither format.
''' </summary>
Public Enum PowerBIFormat
    StandardTable = 1 'normal table format with variables in rows
    OneColumnPerItem = 2 'include an extra column showing the subscript for the variable and another for the element - to show data for multiple elements
End Enum
