''' <summary>
''' Tracks collapsed source variables and gives each one's inherited dimensions, optionally clearing
''' a cache.
''' </summary>
Public Interface IInheritanceApplier


    Property CollapsedVariables() As List(Of ISourceModelVariable)

    Function InheritedDimensions(pVar As ISourceModelVariable, ByVal clearCache As Boolean) As MMDimensions

End Interface
