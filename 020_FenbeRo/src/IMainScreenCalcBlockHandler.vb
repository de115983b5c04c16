''' <summary>
''' Gives access to the calculated results shown on the main screen.
''' </summary>
Public Interface IMainScreenCalcBlockHandler
    ReadOnly Property HasResults() As Boolean

    ''' <summary>
    ''' Two overloads: one looks a function's values up by period count and time axis, the other by
    ''' scenario name and function name.
    ''' </summary>
    Function ValuesOfFunction(ByVal funcName As String, ByVal noOfPeriods As Integer, ByVal axis As TimeAxis) As IModelResultsOneVariable
    Function ValuesOfFunction(ByVal scenarioName As String, ByVal funcName As String) As IModelResultsOneVariable

    ReadOnly Property SourceVariables() As ICollection(Of ISourceModelVariable)
    ''' <summary>
    ''' Settable, unlike SourceVariables, so the scenario results behind these lookups can be
    ''' swapped from outside.
    ''' </summary>
    Property ScenariosWithResults() As IResultsOfModels

    ReadOnly Property HasChanges() As Boolean
    ReadOnly Property ChangedInputCells() As IChangedInputRows
    Property TrackChanges() As Boolean
    Property ChartAutoRefresh() As Boolean

    ''' <summary>
    ''' The short overload takes only the node; the long one adds flags for the entire block and for
    ''' a balance opening, plus an optional element combination.
    ''' </summary>
    Function GetAddressOfVariableMainBlock(ByVal pVarToDisplay As IEquationNode) As SpreadsheetGear.IRange
    Function GetAddressOfVariableMainBlock(ByVal pVarToDisplay As IEquationNode, ByVal entireBlock As Boolean,
                                           ByVal openingForBalance As Boolean, Optional ByVal elems As MMElements = Nothing) As SpreadsheetGear.IRange

    Sub HighlightVariable(ByVal nodeInCentre As IEquationNode, ByVal varToHighlight As IEquationNode)

    ''' <summary>
    ''' Pairs with CloseSideCopy, which takes back the workbook returned here.
    ''' </summary>
    Function SideCopyOfResultsBook() As SpreadsheetGear.IWorkbook
    Sub CloseSideCopy(ByVal sideCopy As SpreadsheetGear.IWorkbook)

    Function BalanceSheetImbalanceRange() As SpreadsheetGear.IRange
End Interface
