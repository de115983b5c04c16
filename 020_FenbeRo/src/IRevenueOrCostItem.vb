''' <summary>
''' Declares a read-only revenue or cost item: name, type and division strings, a growth-rate flag
''' and replacement texts.
''' </summary>
Public Interface IRevenueOrCostItem
    ReadOnly Property Name As String
    ReadOnly Property Type As String
    ReadOnly Property Division As String

    ReadOnly Property IncludeGrowthRate As Boolean
    ReadOnly Property ReplacementText As List(Of String)

End Interface
