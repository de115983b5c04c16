''' <summary>
''' Declares a model variable as laid out in a workbook through SpreadsheetGear: where each element
''' combination sits in opening, closing and movement ranges, its named ranges, the functions it
''' uses, and flags for its kind such as balance, corkscrew, flag, constant or local clone. The
''' InitialisePositionInExcel, UpdateWhereInExcel and GetWhere…InExcel overloads write and read
''' these positions, keyed by MMElements and, in some overloads, a TimeAxis. Locations exposes the
''' stored ISpreadsheetLocations.
''' </summary>
Public Interface ISourceModelVariable
#Region "Sub-routines"
    ''' <summary>
    ''' Takes a whole SourceModelVariables set rather than a single variable.
    ''' </summary>
    Sub SetSumOfAboveFunctions(ByVal mmFunctionTree As SourceModelVariables)
    Sub UpdateLocations(newBook As SpreadsheetGear.IWorkbook)

    Sub SetUsedFunctionsLocal(functionList As List(Of ISourceModelVariable), addToExisting As Boolean, Optional elements As MMElements = Nothing)
    ''' <summary>
    ''' IgnoreDuplicates defaults to False in both overloads, one adding a single variable and one a
    ''' SourceModelVariables set.
    ''' </summary>
    Sub AddToUsedFunctionsLocal(ByVal functionToAdd As ISourceModelVariable, Optional ByVal IgnoreDuplicates As Boolean = False)
    Sub AddToUsedFunctionsLocal(ByVal functionsToAdd As SourceModelVariables, Optional ByVal IgnoreDuplicates As Boolean = False)
    Sub SetWhereNegativeForReport(elements As MMElements, where As SpreadsheetGear.IRange)
    Sub SetConstantInput(v As Boolean)
    Sub MakeNamedRangeVisible(elems As MMElements)
    ''' <summary>
    ''' Takes a TimePeriod per TimeAxis, while ISpreadsheetLocations.ExtendVisibleNamedRanges takes
    ''' one Integer period count.
    ''' </summary>
    Sub ExtendVisibleNamedRanges(timeperiods As Dictionary(Of TimeAxis, TimePeriod))
    ''' <summary>
    ''' Both overloads key ISpreadsheetLocations by a movement name string; the second adds a
    ''' TimeAxis, and the two GetWhereMovementsInExcel overloads return the same dictionary shape.
    ''' </summary>
    Sub SetWhereMovements(whereMoves As Dictionary(Of String, ISpreadsheetLocations))
    Sub SetWhereMovements(whereMoves As Dictionary(Of String, ISpreadsheetLocations), axis As TimeAxis)
    Sub GroupOutline()
    Sub GroupOutlineOneAxis()
    ''' <summary>
    ''' SetMultiValueInputs and GetMultiValueInputs both key the values by an MMElements argument
    ''' and carry them as List(Of Object).
    ''' </summary>
    Sub SetMultiValueInputs(dims As MMElements, values As List(Of Object))
    ''' <summary>
    ''' The six overloads differ in the ranges they take: a main range with movement and closing
    ''' ranges (with or without a TimeAxis), an opening and closing pair (with a TimeAxis only), a
    ''' single range (with or without a TimeAxis), or a location tied to an IReport with an update
    ''' flag.
    ''' </summary>
    Sub InitialisePositionInExcel(ByVal excelRange As SpreadsheetGear.IRange, ByVal movementRanges As Dictionary(Of String, SpreadsheetGear.IRange), ByVal closingRange As SpreadsheetGear.IRange, subscriptElements As MMElements, axis As TimeAxis)

    Sub InitialisePositionInExcel(ByVal excelRange As SpreadsheetGear.IRange, ByVal movementRanges As Dictionary(Of String, SpreadsheetGear.IRange), ByVal closingRange As SpreadsheetGear.IRange, subscriptElements As MMElements)

    Sub InitialisePositionInExcel(ByVal openingRange As SpreadsheetGear.IRange, ByVal closingRange As SpreadsheetGear.IRange, subscriptElements As MMElements, axis As TimeAxis)

    Sub InitialisePositionInExcel(ByVal excelRange As SpreadsheetGear.IRange, subscriptElements As MMElements, axis As TimeAxis)

    Sub InitialisePositionInExcel(ByVal excelRange As SpreadsheetGear.IRange, subscriptElements As MMElements)

    Sub InitialisePositionInExcel(location As SpreadsheetGear.IRange, report As IReport, subscriptElements As MMElements, update As Boolean)

    ''' <summary>
    ''' The four UpdateWhereInExcel overloads repeat the main-range and single-range forms of
    ''' InitialisePositionInExcel, each with and without a TimeAxis; there is no opening-and-closing
    ''' form or IReport form.
    ''' </summary>
    Sub UpdateWhereInExcel(ByVal excelRange As SpreadsheetGear.IRange, ByVal movementRanges As Dictionary(Of String, SpreadsheetGear.IRange), ByVal closingRange As SpreadsheetGear.IRange, subscriptElements As MMElements, axis As TimeAxis)

    Sub UpdateWhereInExcel(ByVal excelRange As SpreadsheetGear.IRange, subscriptElements As MMElements, axis As TimeAxis)

    Sub UpdateWhereInExcel(ByVal excelRange As SpreadsheetGear.IRange, ByVal movementRanges As Dictionary(Of String, SpreadsheetGear.IRange), ByVal closingRange As SpreadsheetGear.IRange, subscriptElements As MMElements)

    Sub UpdateWhereInExcel(ByVal excelRange As SpreadsheetGear.IRange, subscriptElements As MMElements)

    Sub InsertDataIntoExcel()
    Sub DeleteFromExcel()
#End Region


#Region "Functions"
    Function Copy(ByVal newFormula As String) As ISourceModelVariable

    ''' <summary>
    ''' Both overloads take PointToClosingBalance; the second also takes an MMDimensions.
    ''' </summary>
    Function LocalClone(ByVal PointToClosingBalance As Boolean) As ISourceModelVariable
    Function LocalClone(ByVal PointToClosingBalance As Boolean, Dimensions As MMDimensions) As ISourceModelVariable

    ''' <summary>
    ''' Row bounds come as an axis-free pair and a per-TimeAxis pair; ISpreadsheetLocations has
    ''' FirstRow and LastRow without an axis.
    ''' </summary>
    Function FirstRowInExcel() As Integer
    Function LastRowInExcel() As Integer

    Function FirstRowInExcel(ByVal axis As TimeAxis) As Integer
    Function LastRowInExcel(ByVal axis As TimeAxis) As Integer

    ''' <summary>
    ''' matchElementsExactly defaults to True only in the overload without an axis; it must be given
    ''' when a TimeAxis is passed, and the IReport overload has its own required matchExactly.
    ''' </summary>
    Function GetWhereInExcel(ByVal subscriptElements As MMElements, matchElementsExactly As Boolean, axis As TimeAxis) As SpreadsheetGear.IRange
    Function GetWhereInExcel(ByVal subscriptElements As MMElements, Optional matchElementsExactly As Boolean = True) As SpreadsheetGear.IRange
    Function GetWhereInExcel(report As IReport, subscriptElements As MMElements, matchExactly As Boolean) As SpreadsheetGear.IRange
    ''' <summary>
    ''' Same rule as GetWhereInExcel: exact matching defaults to True without an axis and is
    ''' required with one.
    ''' </summary>
    Function GetWhereClosingInExcel(ByVal subscriptElements As MMElements, matchElementsExactly As Boolean, axis As TimeAxis) As SpreadsheetGear.IRange
    Function GetWhereClosingInExcel(ByVal subscriptElements As MMElements, Optional matchElementsExactly As Boolean = True) As SpreadsheetGear.IRange
    ''' <summary>
    ''' Movement lookups also take the movement's VarName, and here matchElementsExactly is required
    ''' in both overloads.
    ''' </summary>
    Function GetWhereMovementInExcel(VarName As String, ByVal subscriptElements As MMElements, matchElementsExactly As Boolean, axis As TimeAxis) As SpreadsheetGear.IRange
    Function GetWhereMovementInExcel(VarName As String, ByVal subscriptElements As MMElements, matchElementsExactly As Boolean) As SpreadsheetGear.IRange
    Function GetWhereSwitchSign(ByVal subscriptElements As MMElements, matchExactly As Boolean) As SpreadsheetGear.IRange
    Function GetWhereMovementsInExcel() As Dictionary(Of String, ISpreadsheetLocations)
    Function GetWhereMovementsInExcel(axis As TimeAxis) As Dictionary(Of String, ISpreadsheetLocations)
    Function SheetOfFirstItem(Axis As TimeAxis) As SpreadsheetGear.IWorksheet
    Function SheetOfFirstItem() As SpreadsheetGear.IWorksheet

    Function OriginalExcelRange(subscriptElements As MMElements, axis As TimeAxis) As SpreadsheetGear.IRange

    ''' <summary>
    ''' Returns the constant as a String, with or without a TimeAxis ahead of the elements.
    ''' </summary>
    Function ConstantValue(Elements As MMElements) As String
    Function ConstantValue(axis As TimeAxis, Elements As MMElements) As String

    ''' <summary>
    ''' Both return a Boolean; only the longer overload takes the closing-balance pointer flag and a
    ''' flag name to apply.
    ''' </summary>
    Function Translate(ByVal PointToClosingBalance As Boolean, ByVal FlagToApply As String) As Boolean
    Function Translate() As Boolean

    Function ExpandDimensions(variable As ISourceModelVariable, dimensionsToExpand As MMDimensions, fixedElements As MMElements) As String
    Function EntireFASTBlock(axis As TimeAxis) As SpreadsheetGear.IRange
    Function EntireFASTBlock() As SpreadsheetGear.IRange
    ''' <summary>
    ''' elementCombination is optional, defaulting to Nothing, only in the axis-free opening form;
    ''' the axis form and both closing forms require it.
    ''' </summary>
    Function GetAssociatedNamedRange(Optional elementCombination As MMElements = Nothing) As SpreadsheetGear.IName
    Function GetAssociatedNamedRange(elementCombination As MMElements, axis As TimeAxis) As SpreadsheetGear.IName
    Function GetAssociatedNamedRangeClosing(elementCombination As MMElements) As SpreadsheetGear.IName
    Function GetAssociatedNamedRangeClosing(elementCombination As MMElements, axis As TimeAxis) As SpreadsheetGear.IName
    ''' <summary>
    ''' visibleOnly defaults to False except in the TimeAxis overload, where it is required; the
    ''' shortest form takes no element combination.
    ''' </summary>
    Function HasAssociatedNamedRange(elementCombination As MMElements, axis As TimeAxis, visibleOnly As Boolean) As Boolean
    Function HasAssociatedNamedRange(elementCombination As MMElements, Optional visibleOnly As Boolean = False) As Boolean
    Function HasAssociatedNamedRange(Optional visibleOnly As Boolean = False) As Boolean
    Function MakeReportVariableFromMe(report As IReport) As ISourceModelVariable
    Function ApplicableElems(elems As MMElements) As MMElements
    Function GetMultiValueInputs(dims As MMElements) As List(Of Object)

#End Region

#Region "Properties"
    Property ValidValues As List(Of String)
    ReadOnly Property HasRowTotalDependent As Boolean
    ReadOnly Property HasScenarioSelectorDependent As Boolean
    Property PutCalculationOnReport As Boolean
    ReadOnly Property MyBalance As ISourceModelVariable
    Function NamedRangeOfFirstCell(which As MMElements) As SpreadsheetGear.IName
    Property NamesOfUsedFunctionsForSumOfAbove() As List(Of String)
    ReadOnly Property Units As IUnit
    ReadOnly Property ProjectDimensions As MMDimensions
    Property StandardName() As StandardNameEnum
    ReadOnly Property IsStandardName As Boolean
    Property WarnMessage As String
    ReadOnly Property SeparateCalcsForEachAxis As Boolean
    Property NumberFormatOverride As String
    Property StandardNumberFormatToApply As NamedNumberFormat
    ''' <summary>
    ''' If this variable is on an output table, what is the name of the pivot table anywhere on the workbook that is derived from it?
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property PivotTableLink As String
    Property CreatePrimaryEquivalent As Boolean

    Property ValueFinalPeriod As Object
    Property SubTotalNotSumOfAbove As Boolean

    ''' <summary>
    ''' ExpandedDimensions and CollapsedDimensions are both MMDimensions, the same type as
    ''' Dimensions and ProjectDimensions.
    ''' </summary>
    ReadOnly Property ExpandedDimensions As MMDimensions
    ReadOnly Property CollapsedDimensions As MMDimensions
    Property YCoordinate() As Integer
    ReadOnly Property IsInput() As Boolean

    ReadOnly Property IsTimeBase() As Boolean
    ReadOnly Property IsPlaceholder() As Boolean

    Property IsInitialBalance() As Boolean
    ReadOnly Property IsPercent() As Boolean

    ReadOnly Property SourceModelInternal As Boolean

    Property NameInsertedOnSheet() As Boolean
    Property Dimensions As MMDimensions

    ReadOnly Property HasDimensions As Boolean
    ReadOnly Property DimensionCount As Integer
#Region "Local Calculations"

    Property HasDependents As Boolean
    ReadOnly Property HasLocalClones As Boolean
    ''' <summary>
    ''' UsedFunctions, UsedFunctionsLocal, UsedFunctionsNotLocal and UsedFunctionsOpening are
    ''' SourceModelVariables sets, while UsedFunctionsForSumOfAbove is a List(Of
    ''' ISourceModelVariable) and NamesOfUsedFunctionsForSumOfAbove holds strings.
    ''' </summary>
    Property UsedFunctionsNotLocal As SourceModelVariables
    Property UsedFunctionsLocal As SourceModelVariables
    ReadOnly Property AllDimensionsCollapsed As Boolean
    ReadOnly Property HasCollapsedDimensions As Boolean
    ReadOnly Property HasExpandedDimensions As Boolean

    ReadOnly Property HasEmbeddedConstant As Boolean
    Function ElementCombinations(Optional ByVal containsAll As MMElements = Nothing) As List(Of MMElements)
    ReadOnly Property TranslationIssues As List(Of String)
#End Region

#Region "Calculation Speed Optimisation"

    ReadOnly Property IsRatio As Boolean

    Property UsedFunctionsForSumOfAbove() As List(Of ISourceModelVariable)


#End Region

#Region "Corkscrews and Iterative Variables"
    ''' <summary>
    ''' InFlows and OutFlows are lists of ISourceModelVariable, where IStockNode holds IEquationNode
    ''' lists; InitialBalanceFlagName is a string while InitialBalanceVariable holds a variable.
    ''' </summary>
    Property InFlows() As List(Of ISourceModelVariable)

    Property OutFlows() As List(Of ISourceModelVariable)
    Property InitialBalanceFlagName() As String
    Property InitialBalanceVariable As ISourceModelVariable

    Property SwitchSignForReport() As Boolean
#End Region


    Property DoNotCheck() As Boolean

#Region "Delays"
    ReadOnly Property IsDelayFunction() As Boolean
    Property UsedFunctions() As SourceModelVariables

#End Region
    ReadOnly Property IsCounter() As Boolean
    ReadOnly Property HasPrecedentsOtherThanTime As Boolean

    ''' <summary>
    ''' SourceElements, XLFunction and XLFunctionOpening are read-only string arrays; SourceFormula,
    ''' a single string, is settable.
    ''' </summary>
    ReadOnly Property SourceElements() As String()
    Property SourceFormula() As String

    ReadOnly Property XLFunction() As String()
    ReadOnly Property XLFunctionOpening() As String()
    ReadOnly Property TotalCombinationsAcrossAllDimensions As Integer

    ReadOnly Property IsMultiValueInput As Boolean
    ReadOnly Property IsInputExpression() As Boolean
    ReadOnly Property OpeningBalancePointer() As ISourceModelVariable
    ReadOnly Property IsOpeningBalancePointer() As Boolean
    ReadOnly Property IsBalance() As Boolean
    ReadOnly Property IsCorkscrew() As Boolean
    ReadOnly Property IsData() As Boolean
    ReadOnly Property IsLocalClone() As Boolean

    ReadOnly Property UnitsExcel() As String
    ReadOnly Property UnitsSource() As String
#Region "Excel and Named Ranges"

    ''' <summary>
    ''' Settable, although IsBalance and IsCorkscrew are read-only.
    ''' </summary>
    Property IsBalanceButNotCorkscrew() As Boolean


    ReadOnly Property Locations As ISpreadsheetLocations
    ReadOnly Property HasComment As Boolean
    Property Comment As String
    ''' <summary>
    ''' Both point to ISourceModelVariable instances; CreatePrimaryEquivalent is the related
    ''' settable flag.
    ''' </summary>
    Property PrimaryEquivalent() As ISourceModelVariable
    Property SecondaryEquivalent() As ISourceModelVariable

    Readonly Property IsLocalCloneOfSumAbove() As Boolean
    ReadOnly Property IsLocalCloneOfTableInput() As Boolean

    Property ReportCalculatedOn As IReport

    ReadOnly Property IsOnTableSheet() As Boolean

    ReadOnly Property HasPivotTableLink() As Boolean

    ReadOnly Property AutoSetsPrecedents As Boolean
    ReadOnly Property TrimmedName() As String
    ReadOnly Property IsCheck() As Boolean
    ReadOnly Property IsAlert() As Boolean
    ReadOnly Property RowTotalDependentName As String
    ReadOnly Property ScenarioSelectorDependentName As String
    Property IsReportLine As Boolean
    Property ShouldHaveVisibleName As Boolean

    ''' <summary>
    ''' Typed as the concrete SourceModelVariable class rather than this interface.
    ''' </summary>
    Property UsedBy As SourceModelVariable
#End Region
    Property MainAxis As TimeAxis
    ReadOnly Property OnPrimaryTimeAxis As Boolean
    Property TableHeadingRange As SpreadsheetGear.IRange
    Property Name As String
    Property Group As MMGroup
    ReadOnly Property Type As MMSheetType
    Property IsSumOfAbove As Boolean
    Property IsRowTotal As Boolean
    ReadOnly Property IsFlag As Boolean
    ReadOnly Property IsFactor As Boolean
    ReadOnly Property IsDate As Boolean
    ReadOnly Property IsDimensionless As Boolean
    ReadOnly Property HasCurrencyUnits As Boolean
    ReadOnly Property IsOptimisationVariable As Boolean
    ReadOnly Property IsCorkscrewWithNoFlows As Boolean
    ReadOnly Property NumberOfFlows As Integer
    Property IsTerminalValue As Boolean
    ReadOnly Property OriginalVariableOfLocalClone As ISourceModelVariable
    ReadOnly Property UsedFunctionsOpening As SourceModelVariables
    Property UseNamedRangeInsteadOfCellRef As Boolean
    ReadOnly Property IsConstant As Boolean


#End Region

End Interface
