Imports System.Drawing
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml.Office2010.ExcelAc
Imports ExternalLinks

''' <summary>
''' Interface to EquationNode functionality 
''' In the long term, this should contain all EquationNode functionality that is not purely related to drawing.  
''' </summary>
Public Interface IEquationNode
    Inherits FenbeRo.INode

    ''' <summary>
    ''' Whether this node holds a two-dimensional array of values.
    ''' </summary>
    ReadOnly Property Is2DArray As Boolean
    ReadOnly Property ScenarioSelectorDependent As IEquationNode
    ReadOnly Property RowTotalDependent As IEquationNode
    ReadOnly Property IsRowTotal As Boolean
    Property UDFCode As String
    Function StandardActualsName() As String
    Property StandardName As StandardNameEnum
    ReadOnly Property IsStandardNode As Boolean
    Property WarnMessage As String
    Property StandardDescription As INodeMeaning
    ReadOnly Property HasStandardDescription As Boolean
    Function StandardDescriptionsMatch(ByVal OtherNode As IEquationNode) As Boolean

    ''' <summary>
    ''' Handlers receive both the old and the new value, so they can see what changed without
    ''' keeping their own copy.
    ''' </summary>
    Event EquationChanged(oldValue As String, newValue As String)
    Event UnitsChanged(oldValue As IUnit, newValue As IUnit)
    Event NameChanged(oldValue As String, newValue As String)
    ''' <summary>
    ''' This event carries no arguments, so a handler subscribed to several nodes cannot tell which
    ''' one raised it. RaiseShowChartRequest raises it.
    ''' </summary>
    Event ShowChartRequested()
    Event NumberFormatChanged()
    Event CounterflowUpdate()

    'Identifies nodes that contain no input and are not an output of any report, but do refer to other nodes in
    'their formula. These are nodes that can be deleted from the diagram if the formulas that refer to them
    'are removed.
    ReadOnly Property IsUnused As Boolean

#Region "Report Nodes"
    ''' <summary>
    ''' True if this equation node should be put on the report, False otherwise.
    ''' </summary>
    ReadOnly Property PutCalculationOnReport() As Boolean
    'Returns the report on which this node's flow should flow onto.
    ReadOnly Property CalculateOnThisReport() As IReport
#End Region 'Report Nodes

    Sub OnCounterFlowUpdate()
    ''' <summary>
    ''' Makes this node consistent with the diagram, given relationships on the diagram.
    ''' e.g. an input with no outgoing links is made a variable.
    ''' </summary>    
    Sub MakeConsistentWithDiagram()

#Region "Opening Balance"
    ''' <summary>
    ''' True if this node has an opening balance flag.
    ''' </summary>
    ReadOnly Property HasOpeningBalanceFlag As Boolean
    ''' <summary>
    ''' the name of the applied opening balance flag if it exists 
    ''' </summary>   
    ReadOnly Property OpeningBalanceFlagAppliedName As String
#End Region 'Opening Balance


    ''' <summary>
    ''' Yields true if Units for this formula have been set.  
    ''' </summary>
    ReadOnly Property HasUnits() As Boolean
    Sub SetUnitsToExpected()

    ''' <summary>
    ''' Yields true if StandardName is not "no name".  
    ''' </summary>
    ReadOnly Property HasStandardName As Boolean
    'Excel number format for displaying this node on the spreadsheet.  Mostly has a default, 
    'but this value lets you override it.
    Property NumberFormatOverride As String

    ''' <summary>
    ''' Excel Name for this node e.g. fd.MODEL.Input.2  Guaranteed to be unique.
    ''' </summary>   
    Property ExcelNameName As String
    Property ExcelNameNames As ExcelNameDictionary



#Region "Counterflow"
    ''' <summary>
    ''' Counterflows are any incoming links to a node from a node that lives outside the node's group.
    ''' This property returns all nodes that are NOT situated above the node and live outside the
    ''' node's group
    ''' </summary>    
    ReadOnly Property VerticalCounterflows As IEnumerable(Of IEquationNode)

    ''' <summary>
    ''' Return all nodes that live to the left of the node (and live in the same group) but that have links to nodes
    ''' in other groups.
    ''' </summary>    
    ReadOnly Property HorizontalCounterflows As IEnumerable(Of IEquationNode)

#End Region 'Counterflow


    Function ContextMenuList() As IList(Of IComponentLibraryItem)
    ''' <summary>
    ''' Identifies nodes that are "hidden" in the sense that the user has not put them in a group or linked
    ''' anything to them.  
    ''' </summary>
    ReadOnly Property IsBuiltInTimeNode() As Boolean
    ''' <summary>
    ''' Identifies a node that is in edit mode 
    ''' This means that its value will not be recalculated in response to a flash recalculate event.
    ''' </summary>
    Property IsBeingEdited() As Boolean
    'Identifies whether the node is being edited
    Property IsEditable() As Boolean

    ''' <summary>
    ''' True if UniqueID has already been set, False otherwise.
    ''' UniqueID is harder to set than it first appears. 
    ''' </summary>    
    ReadOnly Property UniqueID() As String
    ''' <summary>
    ''' UniqueID is read-only on this interface, so this is the only member here that changes it.
    ''' </summary>
    Sub ResetUniqueID()

    'Returns True if the equation references dependent nodes.
    'Note: I think this probably only works once the equation has been calculated.
    ReadOnly Property HasDependents() As Boolean
    ReadOnly Property Dependents() As List(Of IEquationNode)
    ReadOnly Property HasPrecedents() As Boolean
    ReadOnly Property Precedents() As List(Of IEquationNode)
    ''' <summary>
    ''' NumberOfPrecedents sets how many nodes to add, and AsBalances whether they are added as
    ''' balances. The added nodes are returned.
    ''' </summary>
    Function AddPrecedents(ByVal NumberOfPrecedents As Integer, ByVal AsBalances As Boolean) As IEnumerable(Of IEquationNode)
    ''' <summary>
    ''' Mirror of AddPrecedents on the outgoing side, with the same two arguments.
    ''' </summary>
    Function AddDependents(ByVal numberToAdd As Integer, ByVal AsBalances As Boolean) As IEnumerable(Of IEquationNode)
    Property EquationLocal() As String
    Property EquationOBXInternal() As String
    'A convenience method for GUI programmers - simply a set of flags that can come in useful for when you want to put up a 
    'validation dialog.
    Property ValidValues As List(Of String)

    'Returns the string that identifies the group - group # in fd20
    Property NameOfGroup() As String
    'Raises show chart request.
    Sub RaiseShowChartRequest()

    'The equation text that is parsed whenever an equation is changed.
    ReadOnly Property EquationToParse() As String


    ReadOnly Property VarNameInEquationFormat() As String
    'Returns True if the equation contains valid syntax.  False otherwise.
    ReadOnly Property EquationValid() As Boolean
    ''' <summary>
    ''' If the node is an input or output - the equation text should be identical to the connection
    ''' on the links.
    ''' </summary>    
    ReadOnly Property EquationConsistentWithDiagram() As Boolean


    Sub RemoveActuals()
#Region "Equation Methods"
    ''' <summary>
    ''' A list of the names of the variables that are in precedents but not in the equation
    ''' </summary>    
    ReadOnly Property InPrecedentsButNotInEquation() As List(Of String)
    ''' <summary>
    ''' A list of the names of the variables that are in the equation, but are not in precedents list
    ''' </summary>    
    ReadOnly Property InEquationButNotInPrecedents() As List(Of String)
#End Region 'Equation Methods

    ''' <summary>
    ''' Values are keyed by element combination. The plural Add stores an array for a key; the
    ''' singular Add stores one value.
    ''' </summary>
    Function GetMultipleInputValues(ByVal elemComb As MMElements) As Object()
    Sub AddMultipleInputValues(ByVal elemComb As MMElements, ByVal value As Object())
    Sub AddMultipleInputValue(ByVal elemComb As MMElements, ByVal value As Object)
    'If the formula has any multiple input values
    Function HasMultipleInputValues() As Boolean
    ''' <summary>
    ''' Same test as the overload above, limited to one element combination.
    ''' </summary>
    Function HasMultipleInputValues(ByVal elemComb As MMElements) As Boolean

#Region "Precedents and Dependents"
    ''' <summary>
    ''' Returns the list of variables that MUST be referred to in this node's equation
    ''' (either because that node is already listed as a precedent, or the node that
    ''' this node links to is listed as a precedent.
    ''' </summary>    
    ReadOnly Property VariablesThatMustBeInEquation As List(Of IEquationNode)
    ''' <summary>
    ''' Returns the list of variables that COULD be referred to in this node's equation - 
    ''' i.e. any node that exists in the same group.
    ''' </summary>    
    ReadOnly Property VariablesThatCanBeInEquation As List(Of IEquationNode)
#End Region 'Precedents and Dependents


#Region "Units, Dimensions, Constants, Max and Min"


    Property Units() As IUnit   ' The units of the variable on the equation node

    ''' <summary>
    ''' This may not be set before the first render; check HasDimensions before reading it.
    ''' </summary>
    Property Dimensions() As MMDimensions
    'Tests whether the dimensions have been set for this node.
    'In couple of situations, the dimensions may not have been set before the first render, but may have been set afterwards.
    ReadOnly Property HasDimensions() As Boolean
    'Returns True if the node is a sum of other variables above it on the diagram.
    ReadOnly Property IsSumOfAbove() As Boolean
    'Returns whether the node is a constant
    Property IsConstant() As Boolean
    Property Max() As Double
    Property Min() As Double

#End Region 'Units, Dimensions, Constants, Max and Min

    ReadOnly Property IsReportLineItem() As Boolean

    ''' <summary>
    ''' Returns TRUE if this variable is mis-identified as a balance 
    ''' </summary>    
    Property IsBalanceButNotCorkscrew() As Boolean
    'Returns a list of variable names and types that are used in the equation.
    ReadOnly Property VariablesUsedInEquation() As ListOfVariableNamesAndTypes


#Region "Node Types"
    'Returns True if this node is a input flag
    ReadOnly Property IsFlag() As Boolean
    'Returns True if this node is an index
    ReadOnly Property IsIndex() As Boolean
    ReadOnly Property IsHeader() As Boolean
    'An output is any variable or flag that's on the report.
    ReadOnly Property ReportLines() As IList(Of FenbeRo.IReportLine)
    ReadOnly Property IsInput() As Boolean
    'Returns True if the node is an Opening balance input.  False otherwise.
    Property IsOpeningBalance() As Boolean
    ReadOnly Property IsBalance() As Boolean

#End Region 'Node Types


#Region "Exporting to Talrevik Data Book"
    'Indicates that formula contains some external links.
    ReadOnly Property HasExternalLinks() As Boolean
    'The list of external links for this variable.
    Property ExternalLinks() As IList(Of ExternalLinks.IExternalDataLink)
#End Region 'Exporting to Talrevik Data Book

    ReadOnly Property IsDate() As Boolean
    'Returns all links into this equation, including those crossing groups.
    Function GetAllIncomingLinks() As IEnumerable(Of IMMLink)
    'Returns all links out of this equation, including those crossing groups.
    Function GetAllOutgoingLinks() As IEnumerable(Of IMMLink)

    'Return whether an incoming flag is relevant for this node. If PeriodNumber is present, it is being applied for a period input.
    Function ApplyFlag(ByVal FlagToApply As IEquationNode, Optional ByVal PeriodNumber As IEquationNode = Nothing) As Boolean
    ReadOnly Property SwitchSignForReport As Boolean

    ''' <summary>
    ''' IndexerName gives the default property the name IsCopyOf for languages that need a named
    ''' member. In VB, node(other) reads the same as node.IsCopyOf(other).
    ''' </summary>
    <System.Runtime.CompilerServices.IndexerName("IsCopyOf")>
    Default ReadOnly Property IsCopyOf(ByVal original As IEquationNode) As Boolean

    'Text comments that annotate the equation node.  Shown in tooltip and generally a good idea.
    Property Comment() As String
    ReadOnly Property HasComment As Boolean

    ''' <summary>
    ''' Returns the time axis of the period at the beginning of the equation.
    ''' Or TimeAxis.unknown if the equation starts with a constant or is not a period input.
    ''' </summary>
    ReadOnly Property TimeAxis As TimeAxis

    ''' <summary>
    ''' Identifies whether this node needs a primary equivalent - an node in the primary axis with total equal to this node.
    ''' </summary>    
    ReadOnly Property NeedsPrimaryEquivalent As Boolean

    ''' <summary>
    ''' True if this node has a switch sign line
    ''' </summary>    
    ReadOnly Property HasSwitchSignLine As Boolean

    ''' <summary>
    ''' A formula is valid if it produces numbers with the specified dimensions.
    ''' If the node has GroupNesting issues, UnitsValid however considers the formula 
    ''' separately from its environment, so may return true even if the formula (within its group) 
    ''' has issues.
    ''' </summary>    
    ReadOnly Property UnitsValid As Boolean


    'If units are invalid, this gives an error message.
    Property UnitsErrorMessage As String

    ''' <summary>
    ''' Whether the OnMouseMove and render functions should ignore units issues when reporting
    ''' issues with the node.
    ''' </summary>    
    Property IgnoreUnitIssues As Boolean

    ''' <summary>
    ''' Convert a standard placeholder to a placeholder for sharing
    ''' </summary>    
    Sub SetAsPlaceholder()

    Property NonPrimaryInput As Boolean


    'Returns true if the node is a discount.
    'A discount is a corkscrew that IS in a different axis to its balance, thus differentiating it from an index
    ReadOnly Property IsDiscount As Boolean

    ReadOnly Property IsPlaceholder() As Boolean

    ReadOnly Property MostRecentExpectedUnitErrors() As List(Of String)
    Function ExpectedUnits(timeUnit As IUnit) As IUnit

    Sub HACK_ForceDistinctReportLines()

    ' name to use to identify data source in a pivot table
    Property PivotTableLink() As String

    ReadOnly Property IsCheck As Boolean
    ReadOnly Property IsAlert As Boolean

    'Rather than publicly exposing nodes themselves in model merge and optimisation scenarios, we expose
    'pointers to nodes using the OptimisationNodePairs class. This class helps to manage those links
    'when merging and replacing variables in the model.
    'If the node is an optimisation node, this is the node that its paired with in the optimisation pair.
    'e.g. for a OptimisationNodePair (opt1, act1), this refers to (act1) if the node being examined
    'is opt1 (or it refers to (opt1) if the node being examined is act1).
    'Ultimately, this is used to identify when nodes are linked, deleted, can/should be merged etc.
    Property OptimisationNodePair() As IEquationNode
    ''' <summary>
    ''' Indicates whether the node has something linked to it via the optimisationNodePairs property.
    ''' </summary>    
    ReadOnly Property IsOptimisationNode As Boolean

    Property Actuals As IEquationNode
    ReadOnly Property HasActuals As Boolean


    ' Optimisation node has a list of nodes associated with it that are all the same type
    Property AssociatedOptimisationNodes As AssociatedOptimisationNodes

#Region "Export to Excel"
    'Project inputs can export to an excel name that can be used with data or goal seek.
    Property CustomNamedRange As String

#End Region 'Export to Excel

    'Returns all variables that precede a given node, that are not situated in to your group or
    'groups directly above you.  
    ' This is a different concept than precedents.
    Function UltimatePrecedents(Optional inputsOnly As Boolean = False) As IEnumerable(Of IEquationNode)

#Region "Model Merge"
    Sub RemoveIncomingLink(ByVal mmLink As IMMLink)
    Sub RemoveOutgoingLink(ByVal tLink As IMMLink)
    ' Scrub unwanted links to nodes in the Workings report that no longer exist
    Function ScrubLinksToNonExistentReports() As String
#End Region 'Model Merge

    ' these aren't called directly by view interactions, but wrap another call because of other
    ' view processing
    Sub RemoveMultipleInputValues(ByVal elems As MMElements, ByVal ignoreIfMissing As Boolean)

    ' These are calls that need to be triggered, but are not routed through view object
    Sub OnTimeUpdated()

    Overloads Sub RemoveAllIncomingLinks()

    ''' <summary>
    ''' Like OnTimeUpdated, these hooks are called from outside after the matching change. The node
    ''' is told about the change rather than seeing it itself.
    ''' </summary>
    Sub OnPrecedentUnitChanged()

    Sub OnAddedOrRemovedFromReport()

    Sub OnNumberFormatForUnitUpdated()

    Property ExcelSource As IExcelSource

    ''' <summary>
    ''' Indicates if this is an actual input (real actuals data) 
    ''' or an optimisation variable whose actuals comes from historical actuals data.  
    ''' This is used by the data connection hooks to determine if the cell links will “free-up” the cell or lock to a date.  
    '''  In the case of the optimisation variable, if the data does not go as far back as the actuals date, locking the cell will show zero, 
    ''' rather than the actual value used in the model, for any of the historical periods.
    ''' </summary>    
    ReadOnly Property IsActualInput As Boolean

End Interface

''' <summary>
''' Locates a cell by workbook, sheet and address. WorkbookName is the short name; WorkbookFullPath
''' includes the folder.
''' </summary>
Public Interface IExcelSource

    ReadOnly Property WorkbookName As String
    ReadOnly Property WorkbookFullPath As String
    ReadOnly Property SheetName As String
    ReadOnly Property CellAddress As String

    ''' <summary>
    ''' openBookIfNecessary allows the call to open the workbook when it is not already open. The
    ''' result reports whether the location could be shown.
    ''' </summary>
    Function Show(openBookIfNecessary As Boolean) As Boolean

End Interface
