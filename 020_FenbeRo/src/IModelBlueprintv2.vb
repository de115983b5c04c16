''' <summary>
''' Interface for ModelBlueprint classes - these are classes that are used to store information for
''' generating models without the benefit of having a model in memory.  This only refers to
''' ModelMaker.ModelBlueprintv2.
''' </summary>
Public Interface IModelBlueprintv2
    ''' <summary>
    ''' defaultValue is what comes back when paramName is not defined.
    ''' </summary>
    Function GetCustomParameterSwitchIfExists(ByVal paramName As String, ByVal defaultValue As Boolean) As Boolean
    Property LineItems As List(Of LineItem)
    Property Outputs As List(Of Output)
    Property SetupParameters As SetupParameters

End Interface
