Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports ExternalLinks
''' <summary>
''' Inherits INotifyPropertyChanged, so implementers raise PropertyChanged for their bindable
''' properties.
''' </summary>
Public Interface INode
    Inherits INotifyPropertyChanged, FenbeRo.IProjectItem


    Property Issues As ObservableCollection(Of IIssue)
    ReadOnly Property HasLiveIssue() As Boolean

    Property Name() As String
    Property IsBeingCut() As Boolean

    ''' <summary>
    ''' Overloads place the node at an index or below nodeAbove. The third form takes no position.
    ''' </summary>
    Overloads Sub MoveToGroup(ByVal destinationGroup As FenbeRo.IGroupNode, ByVal index As Integer)
    Overloads Sub MoveToGroup(ByVal destinationGroup As FenbeRo.IGroupNode, nodeAbove As INode)
    ' save the crisis of confidence about type safety
    Overloads Sub MoveToGroup(ByVal destinationGroup As FenbeRo.IGroupNode)
    Property Group() As FenbeRo.IGroupNode
    ReadOnly Property UltimateParentGroup() As FenbeRo.IGroupNode
    ReadOnly Property IsTopLevelNode() As Boolean
    Property Visible() As Boolean
    Property Selected() As Boolean
    Property ToolTip() As String
    'FIrst attempt at removing dependency on drawing in EquationNode
    ' temp hack to avoid dependency on font
    Property Font() As Object

    Property Brush() As System.Drawing.Brush
    Property TextBrush() As System.Drawing.Brush

    Function Clone(ByVal v As Boolean) As INode

    Overloads Sub UpdateColour()

    Overloads Sub UpdateColour(ByVal markUnusedAsNormal As Boolean)

#Region "Adding removing or enumerating links"
    ''' <summary>
    ''' Whether this node is allowed to have incoming links or outgoing links.
    ''' </summary>
    ''' <value>True if node allows links, False if it doesn't.</value>        
    ''' <remarks>Mostly useful in that it allows a lot of illogical actions to be easily prevented.</remarks>
    Property AllowIncomingLinks() As Boolean
    Property AllowOutgoingLinks() As Boolean

    Sub ClearAllLinks()
    Function GetAllLinks() As IEnumerable(Of IMMLink)



    ''' <summary>
    ''' True if we want this node to be purely an input, a variable may need to be converted to an input
    ''' Note - we cannot delete the node if it currently refers to a constant variable
    ''' </summary>
    Property Deletable() As Boolean

    Overloads Function GetAncestors() As IList(Of FenbeRo.INode)
    Overloads Function GetDescendants() As IList(Of FenbeRo.INode)
    ''' <summary>
    ''' Mirror of IsDescendantOf: a.IsAncestorOf(b) and b.IsDescendantOf(a) describe the same
    ''' relation.
    ''' </summary>
    Function IsAncestorOf(ByVal node As FenbeRo.INode) As Boolean
    Function IsDescendantOf(ByVal node As FenbeRo.INode) As Boolean


#End Region 'Adding removing or enumerating links

#Region "Position"
    ReadOnly Property YPosition() As Integer
    ReadOnly Property YPositionInUltimateParent() As Integer
#End Region 'Position

End Interface
