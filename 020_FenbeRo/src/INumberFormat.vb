''' <summary>
''' Represents a number format used in ModelMaker and Excel.
''' </summary>
Public Interface INumberFormat
    'Name of the number format when serialized to a ModelMaker file
    Property Name() As String
    ' Excel Format definition String - i.e. excel custom format .. hack for now .. need eventually to 
    ' encapsulate and hide this in dif .. but even hidden the dependency not necessarily undesirable
    Property ExcelFormat() As String
    ''' <summary>
    ''' Enum form of the format, alongside the string Name used in saved files.
    ''' </summary>
    Property FormatName() As NamedNumberFormat
End Interface
