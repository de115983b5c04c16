' Declares a report as an ordered list of IReportLine entries, with selection, naming, cloning and
' Excel-link members, plus time-step and year-end settings. It inherits INotifyPropertyChanged for
' bound views. JsonIgnore marks BaseReportTitle, Initialising, FirstTimeCell and
' ShowAsTableDimensionsAcross so that Newtonsoft.Json skips them when a report is serialized.
Imports System.ComponentModel
Imports Newtonsoft.Json

''' <summary>
''' A report is a list of report lines.  Each line references a node of type variable (equation or balance sheet).
''' </summary>
''' <remarks></remarks>
Public Interface IReport
    Inherits INotifyPropertyChanged

#Region "SubRoutines and Functions"

    Sub AddLine(ByVal newLine As IReportLine, index As Integer)
    Sub AddLine(ByVal newLine As IReportLine)
    ''' <summary>
    ''' removeAssociatedSchematicNode has no default here, while IReportLine.Delete defaults its
    ''' matching flag to False.
    ''' </summary>
    Sub RemoveLine(reportLine As IReportLine, removeAssociatedSchematicNode As Boolean)
    Function SelectedReportNode() As IReportLine
    ''' <summary>
    ''' allowMultiSelect defaults to False.
    ''' </summary>
    Sub SelectReportNode(reportLine As IReportLine, Optional allowMultiSelect As Boolean = False)
    Sub ForceParent(project As IProject)
    Sub ClearSelection()
    Function ContainsLineCalled(nextLineText As String) As Boolean
    Function ReportLinesEquationsOnly() As IEnumerable(Of IEquationNode)
    Function FindUnusedName(baseName As String) As String
    Sub ClearExcelLinks()
    Function Clone(clipboard As Boolean) As IReport
    Sub BreakLinksToSchematic()
    Sub RemoveNullReportLines()

#End Region

#Region "Properties"

    <JsonIgnore>
    Property BaseReportTitle As String
    <JsonIgnore>
    Property Initialising As Boolean
    Property ReportLines() As IList(Of IReportLine)

    ReadOnly Property Parent() As IProject

    <JsonIgnore>
    Property FirstTimeCell As SpreadsheetGear.IRange

    Property TimeStep() As timeStep
    Property YearEndBasis() As PeriodEndBasis

    ''' <summary>
    ''' Holds a list of time-step and period-end-basis pairs alongside the single TimeStep and
    ''' YearEndBasis properties.
    ''' </summary>
    Property TimeStepYearEndBasisPairs As IList(Of TimeStepPeriodEndBasisPair)
    Property YearEndMonth() As Integer

    Property Title() As String

    ReadOnly Property FinancialYearBasis As Boolean

    ReadOnly Property ShowOnReportSheet As Boolean
    ReadOnly Property IsCompressed As Boolean
    ReadOnly Property AllowTitleChange As Boolean
    Property IsDuplicate As Boolean
    Property ReportLinesCalculated As IList(Of IReportLine)


    ReadOnly Property IsEmpty As Boolean
    Property SuppressChangeAllMessage As Boolean
    Property HasDefaultName As Boolean
    <JsonIgnore>
    ReadOnly Property ShowAsTableDimensionsAcross As MMDimensions
#End Region

End Interface
