' Places formulas as the base FormulaPlacer does and, when row totals are on, adds a SUM over each
' placed row's periods in a fixed totals column. The constructor copies the model options into the
' inherited fields, turning 1-based column numbers into 0-based offsets. It also sets
' ExcelLocationHelper.ModelPeriodVariable as a side effect of construction. Both placement
' overrides delegate to the base PlaceFormula and then hand the row just placed to placeRowTotals.
Option Strict On
Imports SpreadsheetGear

Friend Class SmartFormulaPlacer
    Inherits FormulaPlacer

    Public Sub New(ByVal ops As ModelMakerOptions, formatHandler As Formatter, myBook As WorkbookExtended, titleAdder As TitleAdder,
                   ByVal populatePivotLinks As Boolean, numberOfPeriods As Dictionary(Of TimeAxis, Integer),
                   ByVal periodNumberVar As ISourceModelVariable)
        _groupBlocks = ops.GroupCalcResultBlocks
        ' Option columns are 1-based; subtracting 1 gives 0-based offsets, e.g. a constants column
        ' of 3 becomes offset 2.
        _inputConstantsColumn = ops.ConstantsColumn - 1
        _inputUnitsColumn = ops.InputUnitsColumn - 1
        _dimensionsColumnSeparate = ops.DimensionsInSeparateColumn
        _formatter = formatHandler
        _myBook = myBook
        _spacingBetweenFormulae = ops.SpacingBetweenFormulae
        _enforceOneFormulaPerBlock = ops.EnforceOneFormulaPerBlock
        _titleHandler = titleAdder
        _spacingBetweenBlocks = ops.SpacingBetweenBlocks
        _2dConstantsInTables = ops.TwoDConstantsInTables
        _inputNameColumn = ops.InputNameColumn - 1
        _defaultFirstTimeColumn = ops.FirstTimeColumn - 1
        _spacingBetweenInputs = ops.SpacingBetweenInputs
        _showPlaceholdersInPlace = ModelMakerOptions.ShowPlaceholdersInPlace
        _pivotRefs = True
        _numberOfPeriods = numberOfPeriods
        _openingBalancesTogether = ops.OpeningBalancesTogether
        _spacingRowsSmall = ops.SpacingRowsSmall
        _rowTotals = ops.FastRowTotals
        ' Unlike the other column options this one stays 1-based; placeRowTotals subtracts 1
        ' itself and treats 0 as no totals column.
        _rowTotalsColumn = ops.FastTotalsColumn
        _spacingBeforeRefs = ops.FastSpacesBetweenArguments
        ExcelLocationHelper.ModelPeriodVariable = periodNumberVar
    End Sub

    Public Overrides Function PlaceOneFormulaNotBlock(ByVal resultNotCalc As Boolean,
                                        ByVal startOfRow As SpreadsheetGear.IRange,
                                        ByVal formulaToAdd As ISourceModelVariable,
                                        ByVal anchorRows As Boolean,
                                        ByVal spacerRowsAfter As Boolean,
                                        axis As TimeAxis,
                                        sheetRepeatElements As List(Of MMElements)) As SpreadsheetGear.IRange
        ' Calls the base implementation directly rather than this class's PlaceFormula override.
        Dim result = MyBase.PlaceFormula(resultNotCalc, startOfRow, formulaToAdd, anchorRows, spacerRowsAfter, axis, sheetRepeatElements)
        ' Offset(-1, ...) steps back one row from the range the base placer returned before the
        ' total is built.
        If _rowTotals Then placeRowTotals(result.Offset(-1, _defaultFirstTimeColumn), formulaToAdd)
        Return result
    End Function

    Friend Overrides Function PlaceFormula(ByVal resultNotCalc As Boolean, ByVal startOfRow As SpreadsheetGear.IRange, ByVal formulaToAdd As ISourceModelVariable, ByVal anchorRows As Boolean, ByVal spacerRowsAfter As Boolean, axis As TimeAxis, sheetRepeatElements As List(Of MMElements), Optional pElemComb As MMElements = Nothing) As SpreadsheetGear.IRange
        Dim result = MyBase.PlaceFormula(resultNotCalc, startOfRow, formulaToAdd, anchorRows, spacerRowsAfter, axis, sheetRepeatElements, pElemComb)
        ' As in PlaceOneFormulaNotBlock, the cell is shifted to the first time column, so the SUM
        ' range starts at the first period.
        If _rowTotals Then placeRowTotals(result.Offset(-1, _defaultFirstTimeColumn), formulaToAdd)
        Return result
    End Function

    Private Sub placeRowTotals(firstFormulaCell As IRange, underlyingFunction As ISourceModelVariable)
        ' A column of 0 means row totals are switched off.
        If _rowTotalsColumn = 0 Then Exit Sub
        If Not FASTItems.NeedsRowTotal(underlyingFunction) Then Exit Sub 'if it's just one formula in the row then we don't need to add this extra formula
        If underlyingFunction.IsBalance OrElse underlyingFunction.IsBalanceButNotCorkscrew Then Exit Sub 'balance is the last cell - that is enough and a total here would be misleading

        ' Counts from column A of the formula's row, e.g. a totals column of 4 on row 10 gives
        ' D10.
        Dim totalsCell = firstFormulaCell.EntireRow.Cells(0, 0).Offset(0, _rowTotalsColumn - 1)
        ' Spans one cell per period on the formula's main axis, e.g. first cell F10 with 12
        ' periods gives F10:Q10; an axis missing from the dictionary throws.
        Dim rowSoFar = firstFormulaCell(0, 0, 0, _numberOfPeriods(underlyingFunction.MainAxis) - 1)
        If _spacingBeforeRefs Then
            ' The relative A1 address gives text such as "= SUM( F10:Q10 )" here, or
            ' "=SUM(F10:Q10)" below.
            FormulaPutter.SetFormula(totalsCell, "= SUM( " & rowSoFar.GetAddress(False, False, ReferenceStyle.A1, False, Nothing) & " )")
        Else
            FormulaPutter.SetFormula(totalsCell, "=SUM(" & rowSoFar.GetAddress(False, False, ReferenceStyle.A1, False, Nothing) & ")")
        End If
        ' The total shows in the same format as the first period it sums.
        totalsCell.NumberFormat = rowSoFar.Cells(0, 0).NumberFormat
    End Sub

    Public Overrides Function AddRowTotalOrScenarioDependent(startRow As IRange, axis As TimeAxis, pElemComb As MMElements, sheetByElems As Boolean,
                                                    sheetRepeatElements As List(Of MMElements), depFormula As ISourceModelVariable) As IRange
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Set from the FastSpacesBetweenArguments option; it chooses between the spaced and compact
    ''' SUM text.
    ''' </summary>
    Private ReadOnly _spacingBeforeRefs As Boolean
End Class
