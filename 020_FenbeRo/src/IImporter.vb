''' <summary>
''' Merges two models together.
''' </summary>    
Public Interface IImporter

    ''' <summary>
    ''' When an importer event is found (a user defined function) that has two or more different formulas that 
    ''' they want to resolve, the importer app will pause and raise a FormulaChoiceRequired event.  The view (or
    ''' an app that doesn't show or need the GUI) will need to handle the event by presenting the formula choice and
    ''' inserting choice into the formula choices parameter.    
    ''' </summary>    
    Event FormulaChoiceRequired(ByVal originalNode As IEquationNode, ByVal newNode As IEquationNode,
                                ByRef choices As MergeEventArgs)
    ' When two models are merged, the Nodes Merged event is called that tells the screen which nodes have been merged.  
    Event NodesMerged(nodesMerged As List(Of INodesMergedPair), nodesNotLinked As List(Of IEquationNode))

    ''' <summary>
    ''' Overloads either load the import from a file name, optionally applying text replacements, or
    ''' take a project that is already loaded. Each returns a group node.
    ''' </summary>
    Function MergeDiagrams(ByVal originalDiagram As IProject, ByVal importFileName As String, ByVal replacementText As Dictionary(Of String, String)) As IGroupNode
    Function MergeDiagrams(ByVal originalDiagram As IProject, ByVal importFileName As String) As IGroupNode
    Function MergeDiagrams(ByVal originalDiagram As IProject, ByVal importedDiagram As IProject, ByVal importFileName As String) As IGroupNode
End Interface
