' Declares the contract for a whole model project: its node tree and built-in groups, reports,
' time axes, dimensions, units and selection, and the load, save, clone, clipboard and Excel
' lambda operations over them. It inherits INotifyPropertyChanged and adds the DirtyChanged,
' ModuleLoaded, SelectedEquationNodeFormulaUpdated and TimeUpdated events, so views can follow
' state held on the project. Name lookups come in several overloads whose case-sensitivity flag is
' either required or, where optional, defaults to False. Project items and reports refer back to a
' project through a Parent property typed as IProject.
Imports System.ComponentModel
Imports ClipBoardLinker

Public Interface IProject
    Inherits INotifyPropertyChanged

#Region "Sub-Routines and Functions"
    ''' <summary>
    ''' Takes the scenario names and the selector name as data; the three leading Boolean flags are
    ''' all required, so callers must choose each time whether inputs move into a scenario
    ''' subsection and whether placeholders and constants are included.
    ''' </summary>
    Sub AddScenariosToInputs(moveInputsToScenarioSubsection As Boolean, includePlaceholders As Boolean, includeConstants As Boolean, scenarioList As List(Of String), scenarioSelectorName As String)

    Sub TurnOnRecoveryBackup()


    Sub RefreshLinks()

    ''' <summary>
    ''' Returns an IProject for the given file path, so callers work with the returned instance
    ''' rather than assuming this one was changed.
    ''' </summary>
    Function LoadComponentInternal(filePath As String) As IProject

    Property CasesInModel As List(Of String)

    Property ScenariosInModel As List(Of String)

    ''' <summary>
    ''' Read-only, while the CasesInModel and ScenariosInModel lists it is named after can both be
    ''' set.
    ''' </summary>
    ReadOnly Property CasesAndScenariosInModel As List(Of String)
    Property ScenariosWithResults As IResultsOfModels

    ''' <summary>
    ''' Two overloads: one with no arguments, and one taking an explicit path with recoveryBackup
    ''' defaulting to False; both report the outcome as a Boolean.
    ''' </summary>
    Function Save() As Boolean
    Function Save(filePath As String, Optional recoveryBackup As Boolean = False) As Boolean

    Property Parser As IModelParser
    Property SingleFormulaInserter As SingleFormulaInserter

    ''' <summary>
    ''' Each pair has a no-argument form and a form taking a target INode; new variables come back
    ''' as IEquationNode and new balances as IStockNode, which itself inherits IEquationNode.
    ''' </summary>
    Function AddNewVariable() As IEquationNode

    Function AddNewVariable(targetNode As INode) As IEquationNode

    Function AddNewBalance() As IStockNode

    Function AddNewBalance(targetNode As INode) As IStockNode


#End Region

#Region "Events"

    ''' <summary>
    ''' Carries the new dirty value as its second argument, so handlers need not read the Dirty
    ''' property back.
    ''' </summary>
    Event DirtyChanged(sender As Object, dirty As Boolean)

#End Region

#Region "Properties"
    Property ProblemsFound As List(Of IProblem)
    Property ProblemsSuppressedByUser As List(Of String)

    Property DefaultUnit As IUnit

    Property Password As String
    Property ProtectBook As Boolean
    Property Dirty As Boolean


    ''' <summary>
    ''' A single Boolean sets the selected state for the links as a whole; there is no argument for
    ''' choosing individual links.
    ''' </summary>
    Sub SelectAllLinks(ByVal selected As Boolean)
    ReadOnly Property Nodes As ICollection(Of INode)
    ReadOnly Property Reports As ObjectModel.ObservableCollection(Of IReport)

    ''' <summary>
    ''' Exposed as an ObservableCollection, so bound views are notified when top-level nodes are
    ''' added, removed or replaced.
    ''' </summary>
    ReadOnly Property TopLevelNodes As ObjectModel.ObservableCollection(Of INode)

    ReadOnly Property TopLevelGroups As IEnumerable(Of IGroupNode)

    ReadOnly Property UnallocatedGroup As IGroupNode


    ReadOnly Property InputsGroup As IGroupNode

    ReadOnly Property FactorsGroup As IGroupNode
    ReadOnly Property HistoricsGroup As IGroupNode
    ''' <summary>
    ''' Unlike the unallocated, inputs, factors, historics and headers groups, which are read-only,
    ''' this built-in group has a setter.
    ''' </summary>
    Property OptimisationGroup As IGroupNode

    ReadOnly Property Selection() As Selection
    ReadOnly Property SelectionViewModels() As ObjectModel.ObservableCollection(Of Object)

    ''' <summary>
    ''' CopySelection produces the SelectionCopy that PasteSelection takes back; the paste result is
    ''' a Dictionary(Of INode, INode), pairing nodes with nodes rather than returning a plain list.
    ''' </summary>
    Function CopySelection() As SelectionCopy
    Function FindUnusedReportName(test As String, caseSensitive As Boolean) As String
    Function PasteSelection(ByVal selectionCopy As SelectionCopy) As Dictionary(Of INode, INode)
    ''' <summary>
    ''' filter defaults to Nothing; it is the only way this signature offers to restrict which nodes
    ''' are named.
    ''' </summary>
    Function GetNodeNames(Optional filter As Predicate(Of INode) = Nothing) As IList(Of String)


    ''' <summary>
    ''' Return the first node with the provided description, or nothing
    ''' </summary>
    ''' <param name="desc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function FindStandardNode(ByVal desc As StandardNameEnum, Optional ByVal useStandardNameIfNotFound As Boolean = True, Optional updateIfNeeded As Boolean = False) As IEquationNode
    Function FindEqnNodeByName(ByVal nme As String, Optional ByVal caseSensitive As Boolean = False) As IEquationNode

    ''' <summary>
    ''' Finds all nodes that match excel rules for words being the same. IE ignores
    ''' case difference for single byte characters
    ''' </summary>
    ''' <param name="nme"></param>
    ''' <param name="caseSensitive"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function FindNodesByName(ByVal nme As String, Optional ByVal caseSensitive As Boolean = False) As List(Of IEquationNode)

    ''' <summary>
    ''' Takes the node being edited as senderNode alongside the name, and caseSensitive has no
    ''' default here, unlike FindEqnNodeByName and FindNodesByName.
    ''' </summary>
    Function HasEqnNodeOfName(ByVal value As String, ByVal caseSensitive As Boolean, ByVal senderNode As IEquationNode) As Boolean
    ''' <summary>
    ''' Takes only the group name, with no case-sensitivity argument, whereas GetGroupOfName
    ''' requires one.
    ''' </summary>
    Function ContainsGroupNodeOfName(newFlagGroupName As String) As Boolean
    Function GetGroupOfName(ByVal groupName As String, caseSens As Boolean) As IGroupNode

    ''' <summary>
    ''' axis defaults to TimeAxis.Primary; the TimeNodes property holds ITimeNode values keyed by
    ''' TimeAxis.
    ''' </summary>
    Function TimeNode(Optional axis As TimeAxis = TimeAxis.Primary) As ITimeNode

    ''' <summary>
    ''' Here axis is required, unlike TimeNode where it defaults to the primary axis.
    ''' </summary>
    Function NumberOfPeriods(axis As TimeAxis) As Integer

    Sub Reset(timeReset As Boolean)

    ''' <summary>
    ''' Loops through groups and returns each member
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function EquationNodes() As IEnumerable(Of IEquationNode)
    ReadOnly Property HeadersGroup() As IGroupNode
    Property ResultHandler() As IMainScreenCalcBlockHandler


    ''' <summary>
    ''' SetExcelFormatForNumber, ExcelFormatForNumber and StandardNumberFormats all key Excel format
    ''' strings by NamedNumberFormat.
    ''' </summary>
    Sub SetExcelFormatForNumber(ByVal formatName As NamedNumberFormat, ByVal format As String)


    Property Description() As String

    ReadOnly Property HasMultipleTimelines As Boolean


    Function TimeAxisLabels(ByVal axis As TimeAxis) As String()
    Sub MoveAllFlagSectionsToTimeSheet()

    ''' <summary>
    ''' Keyed by StandardNameEnum, the same enum that FindStandardNode takes.
    ''' </summary>
    ReadOnly Property TimeVariables As Dictionary(Of StandardNameEnum, IEquationNode)

    ''' <summary>
    ''' Returns IProject, so a clone is used through the same contract as the original.
    ''' </summary>
    Function Clone() As IProject

    ''' <summary>
    ''' Two overloads: this one takes an explicit sequence of equation nodes, the other takes no
    ''' node list; both need the NetOffice Excel Application and the flag for inserting precedents
    ''' as LETs, and both return a Boolean.
    ''' </summary>
    Function MakeLambdasFromNodes(XL As NetOffice.ExcelApi.Application, Nodes As IEnumerable(Of IEquationNode), InsertPrecedentsAsLETs As Boolean) As Boolean

    Function ExcelFormatForNumber(item As NamedNumberFormat) As String
    Function MakeLambdasFromNodes(XL As NetOffice.ExcelApi.Application, InsertPrecedentsAsLETs As Boolean) As Boolean

    ReadOnly Property NumberOfBuiltInGroups() As Integer
    ReadOnly Property Dimensions As MMDimensions


#End Region
#Region "Load and save known types only"

    ''' <summary>
    ''' FilePathForRecoveryBackup is kept apart from FilePath; the recoveryBackup flag on Save,
    ''' TurnOnRecoveryBackup and closeRecoveryBackupifExists are the other recovery members.
    ''' </summary>
    Property FilePath As String
    Property FilePathForRecoveryBackup As String
    Property FileVersion As Integer

#End Region


    Property NodeFactory As INodeFactory
#Region "Debugging support"
    Function GetFileDebug(fileName As String) As String

#End Region

#Region "Delete and repair"
    ''' <summary>
    ''' Delete accepts either a ParamArray or any IEnumerable of INode; RemoveNode handles a single
    ''' node, with a required flag for ignoring deletion warnings and deleteReportLine defaulting to
    ''' True.
    ''' </summary>
    Sub Delete(ParamArray nodes() As INode)
    Sub Delete(nodes As IEnumerable(Of INode))
    Sub RemoveNode(nodeAdded As INode, ignoreDeletionWarnings As Boolean, Optional deleteReportLine As Boolean = True)

    Sub EnsurePredefinedNodes()
    Property DimensionlessUnitWords As List(Of String)
    ''' <summary>
    ''' refreshWarnings defaults to True, so callers pass False to skip the warning refresh.
    ''' </summary>
    Sub ApplyDimensionlessUnitWords(Optional refreshWarnings As Boolean = True)

#End Region

    Sub Dump(showTree As Boolean, showNodesCollection As Boolean)

    ''' <summary>
    ''' FromJSONText returns an IProject directly while LoadAsync returns a Task(Of IProject); both
    ''' take the JSON text and a fullProject flag.
    ''' </summary>
    Function FromJSONText(projectDescription As String, fullProject As Boolean) As IProject

    ''' <summary>
    ''' Creates a project (normal or component)
    ''' </summary>
    ''' <param name="json"></param>
    ''' <param name="fullProject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function LoadAsync(json As String, fullProject As Boolean) As Task(Of IProject)
    Property StandardNumberFormats As Dictionary(Of NamedNumberFormat, String)


    ''' <summary>
    ''' A list of the unit names in the model
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property UnitNamesInModel As List(Of String)
    ''' <summary>
    ''' A list of the units in the model
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property UnitsInModel As List(Of IUnit)
    ''' <summary>
    ''' Used to generate a list of variables names for auto-completion in the formula textbox
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property VariablesListForAutoCompletion As IList(Of ICSharpCode.AvalonEdit.CodeCompletion.ICompletionData)

    ReadOnly Property HasDimensions As Boolean
    ''' <summary>
    ''' Used to generate a list of dimension names for auto-completion
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property DimensionsListForAutoCompletion() As IList(Of ICSharpCode.AvalonEdit.CodeCompletion.ICompletionData)
    ReadOnly Property AddedActuals As Boolean
    Property ActualsHelper As IActualsHelper

    ReadOnly Property SelectedEquationNodes() As List(Of IEquationNode)

    ReadOnly Property ReportHeadingFormats As List(Of SpreadsheetGear.IStyle)

    ''' <summary>
    ''' When a module is imported into the project.
    ''' </summary>
    ''' <param name="moduleFullName"></param>
    ''' <remarks></remarks>
    Event ModuleLoaded(moduleFullName As String)

    ''' <summary>
    ''' Takes a moduleFullName of the same name and type as the ModuleLoaded event argument.
    ''' </summary>
    Sub RaiseModuleLoadRequested(moduleFullName As String)

    ''' <summary>
    ''' Returns whether the equation is valid; both trailing flags are required, so callers decide
    ''' each time whether spaces are added and whether missing precedents are added automatically.
    ''' </summary>
    Function ValidateEquation(newEqn As String, nodeBeingEdited As IEquationNode, addSpacesToFormula As Boolean, autoAddMissingPrecedents As Boolean) As Boolean

    ' raised when selected node's formula is updated
    Event SelectedEquationNodeFormulaUpdated(ByVal sender As Object, ByVal args As EventArgs)

    ' for ptreeview update on timeupdated event
    Event TimeUpdated()
    ''' <summary>
    ''' These Subs sit beside the SelectedEquationNodeFormulaUpdated and TimeUpdated events; outside
    ''' code needs such members because Visual Basic allows RaiseEvent only inside the class that
    ''' declares the event.
    ''' </summary>
    Sub OnSelectedEquationFormulaUpdated()
    Sub RefreshDimensionsList(emptyList As Boolean)
    Sub DeleteDimensions(dimensionsToDelete As MMDimensions)
    Sub NotifyTimeUpdated()

    ''' <summary>
    ''' Renames the optimisation group if it contains old-style optimisaiton flag nodes
    ''' to the new style
    ''' </summary>
    ''' <remarks></remarks>
    Sub MakeOptimisationGroupIfNeeded()
    Function UnusedName(includeOpeningBalanceNames As Boolean, defaultName As String) As String

    Sub UpdateNodeColours()
    Sub UpdateNodeColours(markUnusedAsNormal As Boolean)
    Sub ClearSelection()

    ReadOnly Property GetEquationNodeNames As List(Of String)
    Property CanShowCompletionItems As Boolean

    Property UseHybridTimeline() As Boolean
    ReadOnly Property HasUDFs As Boolean
    ReadOnly Property NodesWithUDFs As IEnumerable(Of IEquationNode)


    ReadOnly Property TimeNodes As Dictionary(Of TimeAxis, ITimeNode)
    ReadOnly Property InheritanceApplierInstance As IInheritanceApplier
    ReadOnly Property TableSections As IEnumerable(Of IGroupNode)

    Function UnusedGroupName(testName As String) As String
    ''' <summary>
    ''' MessagesChoice and SetMessagesChoice key an Integer choice by messageName.
    ''' </summary>
    Function MessagesChoice(messageName As String) As Integer

    Sub SetMessagesChoice(ByVal messageName As String, ByVal messageChoice As Integer)


    Sub OnNumberFormatsForUnitsUpdated()
    Function FlagNodes() As List(Of IEquationNode)
    ''' <summary>
    ''' This overload adds the ignorePOSBEG flag and makes caseSensitive required, whereas the
    ''' two-argument form keeps caseSensitive optional with a default of False.
    ''' </summary>
    Function FindEqnNodeByName(name As String, caseSensitive As Boolean, ignorePOSBEG As Boolean) As IEquationNode
    Function FindNodeByName(ByVal name As String, ByVal caseSensitive As Boolean) As INode
    Sub closeRecoveryBackupifExists()

    Function GetGroupOfFullyQualifiedName(groupFullyQualifiedName As String) As IGroupNode


    ''' <summary>
    ''' Both take a SpreadsheetGear workbook argument and return List(Of String), the same type as
    ''' CasesInModel and ScenariosInModel.
    ''' </summary>
    Function ReadCaseNamesFromModel(underlyingBook As SpreadsheetGear.IWorkbook) As List(Of String)


    Function ReadScenarioNamesFromModel(workbook As SpreadsheetGear.IWorkbook) As List(Of String)

    Property ChartsInComparisonMode As Boolean

End Interface
