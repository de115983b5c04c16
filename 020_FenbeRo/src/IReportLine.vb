' Declares one row of a report: its name in plain, preferred and un-negated forms, sum-of-above
' totals, sign switching, visibility, selection, formatting and its link to a schematic equation
' node. It inherits INotifyPropertyChanged for bound views. ExcelReportLink maps MMElements
' combinations to SpreadsheetGear ranges, with ClearExcelLinks beside it.
Imports System.ComponentModel

Public Interface IReportLine
    Inherits INotifyPropertyChanged
#Region "Sub-routines and Functions"
    ReadOnly Property UnNegatedName As String
    ReadOnly Property UnNegatedPreferredName As String
    ''' <summary>
    ''' deleteAssociatedSchematicNode defaults to False, whereas IReport.RemoveLine makes callers
    ''' choose.
    ''' </summary>
    Sub Delete(Optional deleteAssociatedSchematicNode As Boolean = False)

#End Region

#Region "Properties"
    Property IsSumOfAbove() As Boolean
    ReadOnly Property SubTotalNotSumOfAbove As Boolean
    Property SumOfAboveIncludesPreviousTotal As Boolean
    ReadOnly Property SumOfAboveFormulaFriendly As String
    ''' <summary>
    ''' A second read-only rendering of the sum-of-above formula, beside SumOfAboveFormulaFriendly.
    ''' </summary>
    ReadOnly Property SumOfAboveFormulaOBL As String
    Property Name() As String
    Property PreferredName() As String
    ReadOnly Property HasPreferredName As Boolean
    ReadOnly Property HasSwitchSignLine() As Boolean
    Property SwitchSignForReport() As Boolean

    ReadOnly Property PutCalcOnReport() As Boolean
    ReadOnly Property ReportCalculatedOn() As IReport

    Property LastNameUsed() As String

    Property ParentReport As IReport
    Property Visible() As Boolean
    Property AssociatedSchematicNode() As IEquationNode
    Property AssociatedNodeSelected() As Boolean

    Property Selected() As Boolean

    ReadOnly Property ToolTip() As String

    Property HeadingLevel() As Integer
    Property ReportFormatName() As String
    Property ReportFormatColor() As String

    ReadOnly Property EquationLocal() As String

    ReadOnly Property IsBalance() As Boolean
    ReadOnly Property IsConstant() As Boolean
    ReadOnly Property HasStandardDescription() As Boolean
    ReadOnly Property StandardDescription() As INodeMeaning
    ReadOnly Property ExcelReportLink As NullableDictionary(Of MMElements, SpreadsheetGear.IRange)
    ReadOnly Property IsNegatable As Boolean
    Sub ClearExcelLinks()
#End Region

End Interface
