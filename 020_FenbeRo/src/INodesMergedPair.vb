''' <summary>
''' Identifies a pair of nodes that have been successfully merged.
''' </summary>
Public Interface INodesMergedPair

    ''' <summary>
    ''' By name, NodeToKeep is the node that remains and NodeToMerge is the one merged into it.
    ''' </summary>
    ReadOnly Property NodeToKeep() As IEquationNode
    ReadOnly Property NodeToMerge() As IEquationNode

End Interface
