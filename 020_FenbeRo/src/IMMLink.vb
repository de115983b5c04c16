''' <summary>
''' A link between two equation nodes on the diagram.
''' </summary>
Public Interface IMMLink
    ReadOnly Property Parent() As IProject
    Property Selected() As Boolean
    Sub ShowBothEnds()
    Property Visible() As Boolean
    ''' <summary>
    ''' Both ends are read-only. To re-point a link, Unlink it and create a new one with
    ''' INodeFactory.MMLink.
    ''' </summary>
    ReadOnly Property Origin() As IEquationNode
    ReadOnly Property Destination() As IEquationNode
    Sub Unlink()
End Interface
