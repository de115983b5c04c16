''' <summary>
''' Exposes a table's dimensions, report lines, heading and whether names run vertically.
''' </summary>
Public Interface IOutputTable


    Function Dimensions() As MMDimensions


    ReadOnly Property NamesVertically() As Boolean
    Function Items() As List(Of IReportLine)

    Function Heading() As IReportHeader

End Interface
