''' <summary>
''' Holds factor descriptions in a string-keyed dictionary, with members to add one, test membership
''' and merge another list.
''' </summary>
Public Interface IFactorDescriptionList
    ReadOnly Property FactorList() As Dictionary(Of String, IFactorDescription)

    Sub AddFactor(ByVal newFactor As IFactorDescription)

    Function Contains(ByVal Factor As IFactorDescription) As Boolean

    Function Merge(ByVal FactorList As IFactorDescriptionList) As Boolean

End Interface
