''' <summary>
''' Declares a single member returning the output tables as a List of IOutputTable.
''' </summary>
Public Interface IReportTable
    Function Tables() As List(Of IOutputTable)

End Interface
