Imports System.Collections.ObjectModel
''' <summary>
''' GroupNodes are iNodes that act as containers for other nodes.  
''' </summary>
Public Interface IGroupNode
    Inherits FenbeRo.INode

    ''' <summary>
    ''' Used to set DimensionsInternal in time nodes only
    ''' </summary>    
    Sub SetDimensionsInternal(dims As MMDimensions)
    ' used on a time node
    ReadOnly Property CanHaveDimensionsAcross() As Boolean
    ''' <summary>
    ''' Pairs with CanHaveDimensionsAcross above; the comment there ties it to time nodes.
    ''' </summary>
    Property DimensionsAcross() As MMDimensions

    'The group that this node is expanded or collapsed.
    Property CollapsedByDefault() As Boolean

    Property DisplayName() As String
    '''<summary>
    ''' Remove the given Node. Returns True if the remove did anything, False otherwise.
    ''' </summary>    
    Function RemoveChild(ByVal node As FenbeRo.INode) As Boolean

    Property TabOrHeaderColour() As System.Drawing.Color



    Property Folded() As Boolean
    Property Foldable() As Boolean
    ReadOnly Property AllowUserTextEdit As Boolean

    ReadOnly Property FullyQualifiedName As String
    ReadOnly Property IsBuiltIn() As Boolean

    Property IsInputsGroup() As Boolean
    Property IsFlag() As Boolean
    ReadOnly Property IsHeaderGroup() As Boolean
    ReadOnly Property IsUnallocatedGroup() As Boolean
    ReadOnly Property IsCompressionGroup() As Boolean
    ReadOnly Property IsHistoricsSection() As Boolean
    Property IsTimeAndFlagsGroup() As Boolean
    Property IsImported() As Boolean
    ReadOnly Property IsOptimisationGroup() As Boolean

    ''' <summary>
    ''' Lets a caller test a node before moving it here, for example with INode.MoveToGroup.
    ''' </summary>
    Function AcceptsChildNode(ByVal childNode As INode) As Boolean

    Property AllowAddChildren() As Boolean
    Property AllowRemoveChildren() As Boolean

    ReadOnly Property HasChildren() As Boolean

    ''' <summary>
    ''' An ObservableCollection raises CollectionChanged on every add and remove, so a bulk change
    ''' notifies once per item.
    ''' </summary>
    ReadOnly Property Children() As ObservableCollection(Of INode)

    Property NameOfGroup() As String


    'The nesting depth. Note that the implied hierarchy of the children and the nesting depth should be consistent.
    ReadOnly Property NestingDepth() As Integer


    ''' <summary>
    ''' Unlike Children, this descends into sub-groups and returns only equation nodes.
    ''' </summary>
    Overloads Function ChildrenEqnNodesIncludingSubGroups() As IList(Of IEquationNode)

    ' hack needed to respond to SubAxisTimeAxis>primary  .. now back to using this to support subaxis to subaxis
    Property TimeAxis As TimeAxis

    ''' <summary>
    ''' Placeholders are nodes that have no precedents (i.e. these are new) but only formulas with those
    ''' nodes in it point to other nodes within the scenario.
    ''' </summary>
    ReadOnly Property Placeholders() As IEnumerable(Of IEquationNode)

    ReadOnly Property UnusedItems As IEnumerable(Of IEquationNode)
    ''' <summary>
    ''' Any balance that someone loads the actuals for, that is not an output, and that is not paired up
    ''' with a forecast.  It's there in case people want to compare to actuals.
    ''' </summary>    
    ReadOnly Property UnmergedBalancesThatAreNotOutputs As IEnumerable(Of IEquationNode)

    ReadOnly Property VisibleChildren As IList(Of INode)

    Property EditingName As Boolean

    ReadOnly Property IsChecksGroup As Boolean
    ReadOnly Property IsAlertsGroup As Boolean
    ReadOnly Property IsChecksAndAlertsGroup As Boolean
    ReadOnly Property IndexInParent As Integer

    ReadOnly Property IsModelConstantsGroup As Boolean
    ReadOnly Property IsModelConstantsGroupOrSubGroup As Boolean

    ''' <summary>
    ''' Recursive counterpart of Children.Contains. CountIncludingSubGroups below counts over the
    ''' same scope.
    ''' </summary>
    Function ContainsIncludingInSubGroups(item As INode) As Boolean

    ''' <summary>
    ''' Method called to update dimensions associated with this variable.  
    ''' </summary>
    Sub OnTimeUpdated()

    ''' <summary>
    ''' Text comments that annotate the node.  Shown in tooltip and generally a good idea.
    ''' </summary>
    Property Comment() As String
    ReadOnly Property HasComment As Boolean

    ReadOnly Property CountIncludingSubGroups As Integer

    ReadOnly Property SheetXAxis As SheetXAxisType
    ReadOnly Property HasOneSheetPerElem() As Boolean
    ''' <summary>
    ''' Kept as dimensions rather than a flag; HasOneSheetPerElem gives the yes/no view.
    ''' </summary>
    Property OneSheetPerElem As MMDimensions

End Interface
