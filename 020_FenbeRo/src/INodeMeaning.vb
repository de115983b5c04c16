''' <summary>
''' A strongly typed method for defining the meaning of a variable.
''' The intention is that all nodes will have one of these assigned to them,
''' although the default will be "noMeaning".  
''' It is expected that INodeMeanings may be JSON serialised.
''' </summary>
Public Interface INodeMeaning


    ' Return full name including hereditary justification.  Presumably. ...sub
    ReadOnly Property FullName() As String


    ''' <summary>
    ''' True if the passed Meaning is a precise match with this meaning.
    ''' Southern Joshua Trees matches Joshua Trees which matches Trees which matches Plants.
    ''' </summary>
    ''' <remarks>Return true if the passed Standard Description matches this one.
    ''' e.g. Cost of Goods sold matches with Expenses, because it is an expense (even though it's not precisely equal.)</remarks>
    Function Matches(possibleMatch As INodeMeaning) As Boolean
    ReadOnly Property Name() As String    ' Name of this one - final component of name.  
    ReadOnly Property Parent() As INodeMeaning
    ReadOnly Property SubMeanings() As List(Of INodeMeaning)
    ReadOnly Property IsAbstract() As Boolean
    ''' <summary>
    ''' Returns the new sub-meaning, so a hierarchy can be built by chaining, e.g.
    ''' plants.AddSubMeaning("Trees").AddSubMeaning("Joshua Trees").
    ''' </summary>
    Function AddSubMeaning(name As String, ByVal isAbstract As Boolean) As INodeMeaning
    Function AddSubMeaning(name As String) As INodeMeaning

End Interface
