Public Interface IImportedModules

    ''' <summary>
    ''' Modules are added as group nodes, not as IImportedModule descriptions.
    ''' </summary>
    Sub AddModule(ByVal importedModule As FenbeRo.IGroupNode)

    ReadOnly Property Count() As Integer

    ReadOnly Property IsFullyMerged() As Boolean

    ''' <summary>
    ''' List of inputs that are not yet merged. Note that the definition of an unmerged input is
    ''' a precedent-less variable that is not a flag or index.
    ''' Also note that "unmerged" inputs may occasionally be false positives
    ''' </summary>
    ReadOnly Property UnmergedInputs() As List(Of IEquationNode)
    ''' <summary>
    ''' The balances flag filters the list. UnmergedInputsOutputs takes the same flag.
    ''' </summary>
    Function UnmergedOutputs(ByVal balances As Boolean) As List(Of IEquationNode)

    Function UnmergedInputsOutputs(ByVal balances As Boolean) As List(Of IEquationNode)

    'gets an Enumerator used in the for each statement.  
    'This is a default property so when used in for each statement, referring to the class rather than Enumerator directly
    Function GetEnumerator() As System.Collections.IEnumerator

End Interface
