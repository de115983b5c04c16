''' <summary>
''' This interface is meant to represent the merge functionality that ModelMakerImporter 
''' and the optimiser use in order to merge nodes.
''' ModelMakerImportation is also responsible for deciding which nodes should be merged.
''' </summary>
Public Interface IMergeHelper
    Event FormulaChoiceRequired(ByVal node1 As FenbeRo.IEquationNode, ByVal node2 As FenbeRo.IEquationNode, ByRef choices As FenbeRo.MergeEventArgs)

    ''' <summary>
    ''' whyCantMerge is ByRef so that a merge that does not happen can pass its reason back to the
    ''' caller.
    ''' </summary>
    Function DoMerge(ByVal var1 As IEquationNode, ByVal var2 As IEquationNode, ByRef whyCantMerge As String) As IEquationNode

End Interface
