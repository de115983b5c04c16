''' <summary>
''' Captures information about a single factor (such as escalation) 
''' </summary>
Public Interface IFactorDescription

    'Where to find the escalation or discount node
    Property FactorNode As IEquationNode
    'Name of the escalation or discount node
    Property Name As String
    ''' <summary>
    ''' String identifier held alongside the FactorNode reference.
    ''' </summary>
    Property FactorNodeID As String
    Property LinkToExistingInputs As Boolean

    'For compatibility with older versions of ModelMaker.
    Sub SetFactorNode(ByVal Parent As Object)

End Interface
