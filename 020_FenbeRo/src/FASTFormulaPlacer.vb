' Lays out model variables on a SpreadsheetGear worksheet as FAST-style blocks, where each
' calculation is preceded by local rows that repeat its ingredients. PlaceFormula is the entry
' point: it skips sum-of-above items and adds a heading for time-axis groups when block titles are
' on. It then sends corkscrews to the corkscrew builders, table-axis items to a TableFormulaPlacer
' and everything else to addFlowFormulaAsFASTBlock. Each helper takes the row to start writing on
' and returns the next free row, so calls must be chained using the returned range. Layout
' settings are copied from the options once in the constructor, and rows are grouped as they are
' written.
Imports System.Collections.ObjectModel
Imports SpreadsheetGear

Friend Class FASTFormulaPlacer
    Inherits FormulaPlacer

    '-----------------------------------------
    'The function tree holds all variables of the model, used to look up row total dependents.
    Private ReadOnly _modelFunctionTree As SourceModelVariables
    ''' <summary>
    ''' Kept so AddRowTotalOrScenarioDependent can read the FAST row-anchoring option for dependent
    ''' rows.
    ''' </summary>
    Private ReadOnly ops As ModelMakerOptions
    ''' <summary>
    ''' Supplies the FAST layout switches read during placement (pyramid order, seven-row balances,
    ''' row anchoring, ingredient spacing) and places row totals.
    ''' </summary>
    Private _fastHandler As FASTItems
    ''' <summary>
    ''' Writes the sign-switch rows that follow a formula or corkscrew when it is switched for
    ''' reporting.
    ''' </summary>
    Private _signSwitchHandler As SignSwitchAdder
    ''' <summary>
    ''' When set, getNewLocalPrecedent gives no local row to a table-axis ingredient of a formula
    ''' that is not itself on a table.
    ''' </summary>
    Private _dontShowTablesAsLocalPrecedents As Boolean
    ''' <summary>
    ''' When set, a formula's row-total dependent is placed straight after it, inside the same
    ''' block.
    ''' </summary>
    Private _totalCalcsBeside As Boolean
    Private _scenarioCalcsBeside As Boolean

    ''' <summary>
    ''' For building FAST models we have a series of Blocks of data on a sheet.
    ''' The first column is used as a continuous variable, this is usually time-series but can also be a table
    ''' Alternatively if a formula only refers to an axis from a different block it will only appear once.
    ''' Blocks can refer to other blocks and so on.
    ''' </summary>
    Friend Sub New(FunctionTree As SourceModelVariables, ops As ModelMakerOptions, FormatHelper As Formatter, DestinationBook As WorkbookExtended,
                   FASTHandler As FASTItems, TitleHandler As TitleAdder, SignSwitchHandler As SignSwitchAdder, AddPivotCellRef As Boolean,
                   NoOfPeriods As Dictionary(Of TimeAxis, Integer), ModelPeriodVariable As ISourceModelVariable)
        ' Checked before any field is assigned, so a failed construction leaves
        ' ExcelLocationHelper untouched.
        If ModelPeriodVariable Is Nothing Then Throw New ArgumentNullException("ModelPeriodVariable")
        _groupBlocks = ops.GroupCalcResultBlocks
        _myBook = DestinationBook
        _enforceOneFormulaPerBlock = ops.EnforceOneFormulaPerBlock
        _reviewColumn = ops.ReviewColumn
        ' Option columns are one-based; subtracting one gives the zero-based offsets used with
        ' IRange.Offset and Cells, e.g. a ConstantsColumn of 5 becomes offset 4.
        _inputConstantsColumn = ops.ConstantsColumn - 1
        _dontShowTablesAsLocalPrecedents = ops.DontShowTableIngredientsInABlock
        _dimensionsColumnSeparate = ops.DimensionsInSeparateColumn
        ' Unlike the other column fields, the dimensions column is not reduced by one; a separate
        ' dimensions column takes the value one past the name column.
        If _dimensionsColumnSeparate Then
            _dimensionsColumn = ops.InputNameColumn + 1
        Else
            _dimensionsColumn = ops.InputNameColumn
        End If

        _modelFunctionTree = FunctionTree
        Me.ops = ops
        _fastHandler = FASTHandler
        _titleHandler = TitleHandler
        _formatter = FormatHelper
        _signSwitchHandler = SignSwitchHandler
        _spacingBetweenBlocks = ops.SpacingBetweenBlocks
        _spacingBetweenFormulae = ops.SpacingBetweenFormulae
        _2dConstantsInTables = ops.TwoDConstantsInTables
        _inputNameColumn = ops.InputNameColumn - 1
        _inputUnitsColumn = ops.InputUnitsColumn - 1
        _defaultFirstTimeColumn = ops.FirstTimeColumn - 1
        _spacingBetweenInputs = ops.SpacingBetweenInputs
        _allInputsNA = ModelMakerOptions.AllInputsNA
        _rowTotals = ops.FastRowTotals
        ' The totals column is only set when row totals are on; otherwise it keeps whatever value
        ' the base placer gives it.
        If _rowTotals Then _rowTotalsColumn = ops.FastTotalsColumn - 1

        _numberOfPeriods = NoOfPeriods
        _openingBalancesTogether = ops.OpeningBalancesTogether
        ' Assigned through the ExcelLocationHelper type rather than this instance, so every other
        ' reader of that property sees it.
        ExcelLocationHelper.ModelPeriodVariable = ModelPeriodVariable
        ' Placeholders are shown in place only when the global option is on and the FAST handler
        ' also uses the pyramid structure.
        _showPlaceholdersInPlace = ModelMakerOptions.ShowPlaceholdersInPlace AndAlso FASTHandler.FASTPyramidStructure

        _pivotRefs = AddPivotCellRef
        ' These two come from shared ModelMakerOptions members, not from the ops instance passed
        ' in.
        _totalCalcsBeside = ModelMakerOptions.RowTotalsBelowNotSeparateBlock
        _scenarioCalcsBeside = ModelMakerOptions.SelectionBelowNotSeparateBlock
    End Sub

#Region "Sheet-by-element subs"
    ''' <summary>
    ''' Calls the base PlaceFormula directly, bypassing this class's override, so the variable gets
    ''' one ordinary placement with no FAST block, heading or corkscrew handling and no element
    ''' combination.
    ''' </summary>
    Public Overrides Function PlaceOneFormulaNotBlock(resultNotCalc As Boolean, startOfRow As IRange, formulaToAdd As ISourceModelVariable,
                                           anchorRows As Boolean, spacerRowsAfter As Boolean,
                                           axis As TimeAxis, sheetRepeatElements As List(Of MMElements)) As IRange
        Return MyBase.PlaceFormula(resultNotCalc, startOfRow, formulaToAdd, anchorRows, spacerRowsAfter, axis, sheetRepeatElements, Nothing)
    End Function

#End Region

    Friend Overrides Function PlaceFormula(resultNotCalc As Boolean, startOfRow As IRange,
                                           formulaToAdd As ISourceModelVariable,
                                           anchorRows As Boolean, spacerRowsAfter As Boolean,
                                           axis As TimeAxis, sheetRepeatElements As List(Of MMElements),
                                           Optional pElemComb As MMElements = Nothing) As IRange
        ' A sum-of-above item gets no rows; returning startOfRow unchanged lets the caller
        ' continue on the same row.
        If formulaToAdd.IsSumOfAbove Then
            Return startOfRow
        Else
            ' The axis type is read from the top-level group, so nested groups follow the axis of
            ' their ultimate parent.
            Dim blockType = formulaToAdd.Group.UltimateParent.GroupXAxisType
            Dim nextRow As IRange
            ' The heading adder returns the row below what it wrote, and the rest of the block
            ' starts there.
            If AddBlockTitles AndAlso blockType = SheetXAxisType.Time Then
                'For the FAST model only the first on a timeseries needs a title, for FlatPak model only put on main axis.
                nextRow = _titleHandler.AddFASTBlockHeading(formulaToAdd, startOfRow)
            Else
                nextRow = startOfRow
            End If

            ' The corkscrew test runs before the axis test, so a corkscrew takes the corkscrew
            ' route whatever its group's axis.
            If formulaToAdd.IsCorkscrew Then
                Return insertFASTCorkscrew(formulaToAdd, nextRow, axis, _openingBalancesTogether, pElemComb, sheetRepeatElements)
            End If

            ' Table-axis items are handed to a separate table placer, and the row it reports is
            ' returned as is.
            If blockType = SheetXAxisType.Table Then
                'In the FAST model constant on a table is one block
                Return addConstantFormulaOnTable(resultNotCalc, nextRow, formulaToAdd, anchorRows, spacerRowsAfter)
            End If
            'formula is added as a time series (Sub-setcript A, B, C and D repeat for each column.
            Return addFlowFormulaAsFASTBlock(nextRow, formulaToAdd, axis, pElemComb, sheetRepeatElements)
        End If
    End Function

    Private Function addConstantFormulaOnTable(resultNotCalc As Boolean, nextRow As IRange, formulaToAdd As ISourceModelVariable,
        anchorRows As Boolean, spacerRowsAfter As Boolean) As IRange
        ' A fresh TableFormulaPlacer is built per call from the top-level group's
        ' DimensionsAcross; it gets TimeAxis.Unknown and an empty repeat list rather than the
        ' caller's axis and repeats.
        Return New TableFormulaPlacer(formulaToAdd.Group.UltimateParent.DimensionsAcross, _formatter).PlaceFormula(resultNotCalc, nextRow, formulaToAdd, anchorRows, spacerRowsAfter, TimeAxis.Unknown, New List(Of MMElements), Nothing)
    End Function

    Private Function insertFASTCorkscrew(ByVal tFunction As ISourceModelVariable, ByVal startOfRow As IRange, pAxis As TimeAxis, openingBalancesTogether As Boolean,
                                         pElemComb As MMElements, sheetRepeatElements As List(Of MMElements)) As IRange
        ' Either corkscrew layout is followed by one extra row through Offset(1, 0), on top of the
        ' spacing the builders add themselves.
        If openingBalancesTogether Then Return addCorkscrewFormulaOpeningTogether(tFunction, startOfRow, pAxis, pElemComb, sheetRepeatElements).Offset(1, 0)
        Return addCorkscrewFormulaOpeningSeparate(tFunction, startOfRow, pAxis, pElemComb, sheetRepeatElements).Offset(1, 0)
    End Function

    Protected Overrides Function addCorkscrewFormulaOpeningSeparate(formulaToAdd As ISourceModelVariable, startOfRow As IRange,
                axis As TimeAxis, pElemComb As MMElements, sheetRepeatElements As List(Of MMElements)) As IRange
        Dim nextRow = startOfRow

        'If a corkscrew then there is an opening balance cell and a flow cell in each bock, one per year etc.
        'Title & main headign for corkscrew are already applied.
        'In a corkscrew itself the first cell is the opening balance which is not on the same axis as the corkscrew.
        'Corkscrews are only for time series so pass data column to get the date.
        If formulaToAdd.HasDimensions Then
            ' Each element combination gets its own opening-balance rows, balance row and sign
            ' switches, then 1 + _spacingBetweenBlocks rows; e.g. with spacing 1, two rows
            ' separate the sub-blocks and insertFASTCorkscrew adds one more after the last.
            For Each pElem As MMElements In formulaToAdd.ElementCombinations(pElemComb)
                'Add Opening balance, if there should be one for this corkscrew
                If _fastHandler.SevenRowBalances Then nextRow = addOpeningBalanceAndFlagsOneElement(nextRow, formulaToAdd, pElem)
                ' The balance row is written for pElem only, below that element's opening-balance
                ' and flag rows.
                nextRow = addBalanceOneElement(formulaToAdd, nextRow, axis, pElem, True)
                ' The sign-switch handler is not given nextRow; the row it returns replaces
                ' nextRow, so it decides where the next content starts.
                If formulaToAdd.SwitchSignForReport Then nextRow = _signSwitchHandler.AddSignSwitchesSubscriptedCorkscrew(formulaToAdd, pElem, sheetRepeatElements)
                nextRow = nextRow.Offset(1 + _spacingBetweenBlocks, 0)
            Next
        Else

            'Add Opening balance, if there should be one for this corkscrew
            If _fastHandler.SevenRowBalances Then nextRow = addOpeningBalanceAndFlags(nextRow, formulaToAdd, axis, pElemComb)
            nextRow = addBalanceOneElement(formulaToAdd, nextRow, axis, Nothing, True)
            If formulaToAdd.SwitchSignForReport Then nextRow = _signSwitchHandler.AddSignSwitchesSubscriptedCorkscrew(formulaToAdd, Nothing, sheetRepeatElements)
            ' Without dimensions only _spacingBetweenBlocks is skipped, one row fewer than per
            ' combination above; insertFASTCorkscrew's extra row still follows.
            nextRow = nextRow.Offset(_spacingBetweenBlocks, 0)
        End If
        Return nextRow
    End Function

    Private Function placeSignSwitchlines(formulaToAdd As ISourceModelVariable, startOfRow As IRange, axis As TimeAxis,
    pElemComb As MMElements, sheetRepeatElements As List(Of MMElements)) As IRange
        ' Passes the row straight to the sign-switch handler and returns the row it reports.
        Return _signSwitchHandler.AddSignSwitches(startOfRow, formulaToAdd, pElemComb, sheetRepeatElements)
    End Function

    Protected Overrides Function addCorkscrewFormulaOpeningTogether(formulaToAdd As ISourceModelVariable, startOfRow As IRange, mainAxis As TimeAxis, pElemComb As MMElements,
                                                         sheetRepeatElements As List(Of MMElements)) As IRange
        'Add Opening balance, if there should be one for this corkscrew
        If _fastHandler.SevenRowBalances Then startOfRow = addOpeningBalanceAndFlags(startOfRow, formulaToAdd, mainAxis, pElemComb)
        ' startOfRow was moved below the opening-balance and flag rows above, so the base
        ' corkscrew starts after them.
        Dim nextRow = MyBase.addCorkscrewFormulaOpeningTogether(formulaToAdd, startOfRow, mainAxis, pElemComb, sheetRepeatElements)
        ' When signs are switched, the row returned comes from the sign switch handler, which
        ' is given nextRow from the base corkscrew.
        If formulaToAdd.SwitchSignForReport Then Return placeSignSwitchlines(formulaToAdd, nextRow, mainAxis, pElemComb, sheetRepeatElements)
        Return nextRow
    End Function

    ''' <summary>
    ''' Builds the precedent rows for one element combination of a dimensioned balance: opening
    ''' balance, then each flag, then the period number, each a local clone carrying the balance's
    ''' dimensions.
    ''' </summary>
    Protected Function addOpeningBalanceAndFlagsOneElement(startOfRow As IRange, balance As ISourceModelVariable, elems As MMElements) As IRange
        Dim openingBalance As ISourceModelVariable = Nothing  'The opening balance
        Dim flowsInBalance As New List(Of ISourceModelVariable) 'Flows in the balance, special case simply to make repetition easy.
        Dim allPrecedents As New List(Of ISourceModelVariable)  'All precedents, opening balance, flow and other things needed for each row
        Dim periodNo As ISourceModelVariable = Nothing
        ' Only a balance with an initial-balance variable gets an opening-balance row.
        If balance.InitialBalanceVariable IsNot Nothing Then
            openingBalance = getOrMakeLocalClone(balance, balance.InitialBalanceVariable, balance.Dimensions, False)
            allPrecedents.Add(openingBalance)
        End If

        ' Non-constant flags become flow rows; the period-number variable is cloned separately so
        ' its row lands after all flags.
        For Each precedent In balance.UsedFunctionsNotLocal.Values
            If Not precedent.IsConstant AndAlso precedent.IsFlag Then
                Dim clone = getOrMakeLocalClone(balance, precedent, balance.Dimensions, False)
                flowsInBalance.Add(clone)
                allPrecedents.Add(clone)
            End If
            If precedent.StandardName = StandardNameEnum.PeriodNumber Then
                periodNo = getOrMakeLocalClone(balance, precedent, balance.Dimensions, False)
                allPrecedents.Add(periodNo)
            End If
        Next
        ' Distinct drops repeats, e.g. a precedent that is both a non-constant flag and the period
        ' number would otherwise be listed twice.
        allPrecedents = allPrecedents.Distinct.ToList
        flowsInBalance = flowsInBalance.Distinct.ToList
        ' The clones are registered as the balance's local precedents before any of their rows are
        ' written.
        balance.SetUsedFunctionsLocal(allPrecedents, True, Nothing)
        'Add precedents for each column first
        If openingBalance IsNot Nothing Then
            ' Each precedent row here is written for elems only and on the balance's own main
            ' axis.
            startOfRow = addFlowFormulaSubscripted(startOfRow, openingBalance, elems, _fastHandler.AnchorAllRows, balance.MainAxis)
        End If

        startOfRow = addEachFlag(flowsInBalance, startOfRow, elems, balance.MainAxis)
        If Not periodNo Is Nothing Then
            startOfRow = addFlowFormulaSubscripted(startOfRow, periodNo, elems, _fastHandler.AnchorAllRows, balance.MainAxis)
        End If
        Return startOfRow
    End Function

    'For each column it adds the source data points for the opening balance and then the flows cell references in sequence.
    Private Function addOpeningBalanceAndFlags(ByVal startOfRow As IRange, balance As ISourceModelVariable,
                                               axis As TimeAxis, pElemComb As MMElements) As IRange
        Dim openingBalance As ISourceModelVariable = Nothing  'The opening balance
        Dim flowsInBalance As New List(Of ISourceModelVariable) 'Flows in the balance, special case simply to make repetition easy.
        Dim allPrecedents As New List(Of ISourceModelVariable)  'All precedents, opening balance, flow and other things needed for each row
        Dim periodNo As ISourceModelVariable = Nothing

        ' Unlike the one-element version, the opening balance is only cloned when the balance's
        ' used functions list the initial-balance variable by name, and clones are made without
        ' the balance's dimensions.
        If hasInitialBalanceAndUsedInFormula(balance) Then
            openingBalance = getOrMakeLocalClone(balance, balance.InitialBalanceVariable, False)
            allPrecedents.Add(openingBalance)
        End If

        For Each precedent In balance.UsedFunctionsNotLocal.Values
            If Not precedent.IsConstant AndAlso precedent.IsFlag Then
                Dim clone = getOrMakeLocalClone(balance, precedent, False)
                flowsInBalance.Add(clone)
                allPrecedents.Add(clone)
            End If
            If precedent.StandardName = StandardNameEnum.PeriodNumber Then
                Dim clone = getOrMakeLocalClone(balance, precedent, False)
                periodNo = clone
                allPrecedents.Add(clone)
            End If
        Next
        ' No Distinct is applied here, so a precedent matched by both tests above stays in the
        ' list twice.
        balance.SetUsedFunctionsLocal(allPrecedents, True, Nothing)
        balance.ElementCombinations(pElemComb)
        'Add precedents for each column first
        If openingBalance IsNot Nothing Then
            ' A dimensioned opening balance gets one row per combination within pElemComb, each
            ' narrowed by applicableElems to the elements that apply to the opening balance.
            If openingBalance.HasDimensions Then
                For Each cts In openingBalance.ElementCombinations(pElemComb)
                    startOfRow = addFlowFormulaSubscripted(startOfRow, openingBalance, applicableElems(cts, openingBalance), _fastHandler.AnchorAllRows, axis)
                Next
            Else
                startOfRow = addFlowFormulaSubscripted(startOfRow, openingBalance, Nothing, _fastHandler.AnchorAllRows, axis)
            End If
        End If

        startOfRow = addEachFlag(flowsInBalance, startOfRow, pElemComb, axis)
        If Not periodNo Is Nothing Then
            ' The period-number row is undimensioned and goes on the balance's main axis rather
            ' than the axis argument.
            startOfRow = addFlowFormulaSubscripted(startOfRow, periodNo, Nothing, _fastHandler.AnchorAllRows, balance.MainAxis)
        End If
        Return startOfRow
    End Function

    ''' <summary>
    ''' True only when an initial-balance variable exists and a used function of the same name is
    ''' found; a missing UsedFunctions collection counts as not used.
    ''' </summary>
    Private Shared Function hasInitialBalanceAndUsedInFormula(balance As ISourceModelVariable) As Boolean
        If balance.InitialBalanceVariable Is Nothing Then Return False
        Dim startName = balance.InitialBalanceVariable.Name
        If balance.UsedFunctions Is Nothing Then Return False
        Dim alreadyAdded = balance.UsedFunctions.ItemByName(startName, False)
        Return Not alreadyAdded Is Nothing
    End Function

    ''' <summary>
    ''' Writes flag rows in list order; a dimensioned flag gets one row per combination allowed by
    ''' pElems, an undimensioned flag a single row.
    ''' </summary>
    Private Function addEachFlag(flags As List(Of ISourceModelVariable), startOfRow As IRange, pElems As MMElements, axis As TimeAxis) As IRange
        For Each flag In flags
            If flag.HasDimensions Then
                For Each elm In flag.ElementCombinations(pElems)
                    startOfRow = addFlowFormulaSubscripted(startOfRow, flag, elm, _fastHandler.AnchorAllRows, axis)
                Next
            Else
                startOfRow = addFlowFormulaSubscripted(startOfRow, flag, Nothing, _fastHandler.AnchorAllRows, axis)
            End If
        Next
        Return startOfRow
    End Function

    ''' <summary>
    ''' Two passes over the same list put every dimensioned series before every undimensioned one;
    ''' constants and items whose IsFlag differs from flags are skipped, so the caller runs this
    ''' once for non-flags and once for flags.
    ''' </summary>
    Private Function insertSeriesFormulas(ingredients As List(Of ISourceModelVariable), startOfRow As IRange, putSpaceBetweenIngredients As Boolean, flags As Boolean, pAxis As TimeAxis,
                                          pElemComb As MMElements, sheetRepeatsFor As List(Of MMElements)) As IRange
        For Each tPrecedent In ingredients
            If (Not tPrecedent.IsConstant AndAlso tPrecedent.HasDimensions AndAlso tPrecedent.IsFlag = flags) Then
                startOfRow = addFormulasForFlowFormulaAsFASTBlock(tPrecedent, pAxis, startOfRow, pElemComb, sheetRepeatsFor)
                groupBlockIfNeeded(startOfRow, tPrecedent, pAxis)
            End If
        Next

        For Each tPrecedent In ingredients
            If (Not tPrecedent.IsConstant AndAlso Not tPrecedent.HasDimensions AndAlso tPrecedent.IsFlag = flags) Then
                startOfRow = addFormulasForFlowFormulaAsFASTBlock(tPrecedent, pAxis, startOfRow, pElemComb, sheetRepeatsFor)
                groupBlockIfNeeded(startOfRow, tPrecedent, pAxis)
            End If
        Next
        Return startOfRow
    End Function

    ''' <summary>
    ''' Groups all but the first row of a dimensioned item so the first row stays visible when
    ''' collapsed; e.g. rows 10 to 14 group rows 11 to 14, and a single-row item is not grouped.
    ''' </summary>
    Private Sub groupBlockIfNeeded(startOfRow As IRange, tPrecedent As ISourceModelVariable, pAxis As TimeAxis)
        If Not _groupBlocks OrElse Not tPrecedent.HasDimensions Then Exit Sub
        Dim firstRow = tPrecedent.FirstRowInExcel(pAxis)
        Dim lastRow = tPrecedent.LastRowInExcel(pAxis)
        If firstRow < lastRow Then
            tryToGroup(startOfRow.Worksheet.Cells(firstRow + 1, 0, lastRow, 0))
        End If
    End Sub

#Region "FAST Method and submethods, various cases depending on dimensions ect"

    ''' <summary>
    ''' Places one FAST block: the formula's ingredients as local rows, its own formula rows,
    ''' optional sign switches and row-total dependent, then groups the block and returns the row
    ''' after the block spacing.
    ''' </summary>
    Private Function addFlowFormulaAsFASTBlock(startRow As IRange, pFormulaToAdd As ISourceModelVariable, axis As TimeAxis,
                                           pElemComb As MMElements, sheetRepeatElements As List(Of MMElements)) As IRange
        'This section takes a row and lays out the precedents section of the block.
        Dim endFormulaPrec As New List(Of ISourceModelVariable)
        Dim newStartRow As Integer, newEndRow As Integer
        Dim addSpaceInBetween = _fastHandler.SpacingBetweenIngredients
        Dim pyramidStructure = _fastHandler.FASTPyramidStructure
        Dim rowSpacing = _fastHandler.SpacingRowsSmall
        Dim rowSpacingSize = _fastHandler.SpacingRowsSize
        Dim localClones As New SourceModelVariables

        ' The block's first row is recorded before anything is written so the whole block can be
        ' grouped at the end.
        newStartRow = startRow.Row
        Dim correctAxisformulaToAdd = getItemOfAxisIfAvailable(pFormulaToAdd, axis)
        ' When the formula has no variant on the requested axis, nothing is written and the start
        ' row comes back unchanged.
        If correctAxisformulaToAdd Is Nothing Then Return startRow

        'Start with flows. add them one by one
        If Not correctAxisformulaToAdd.UsedFunctionsNotLocal Is Nothing Then
            ' Each used function is mapped to a local precedent; a Nothing result means that
            ' ingredient gets no row in this block.
            For Each tPrecedent In correctAxisformulaToAdd.UsedFunctions.Values
                Dim localPrecedent As ISourceModelVariable
                ' A precedent that is already a local clone with a location for this combination
                ' is cloned again at most once per name-and-type key; one without such a location
                ' is used as it stands.
                If tPrecedent.IsLocalClone Then
                    'It may already have a local clone for a balance but not be present in used function here.

                    'For circularity on a matrix we make sure that we don't get two synonymous local precedents
                    'one for the FUnctionname_mCalc
                    If Not (tPrecedent.GetWhereInExcel(pElemComb, False) Is Nothing) Then
                        Dim key As New VariableNameAndType(tPrecedent, pElemComb)
                        If localClones.ContainsKey(key) Then
                            localPrecedent = Nothing
                        Else
                            localPrecedent = getNewLocalPrecedent(correctAxisformulaToAdd, tPrecedent) 'Add a new local calculation,if it doesn't exist
                            If Not localPrecedent Is Nothing Then
                                ' The new clone is stored under its own key, and the collection is
                                ' later handed to AddToUsedFunctionsLocal on the formula.
                                localClones.Add(New VariableNameAndType(localPrecedent, pElemComb), localPrecedent)
                            End If
                        End If
                    Else    'Not local to this combination
                        localPrecedent = tPrecedent
                    End If
                Else
                    localPrecedent = getNewLocalPrecedent(correctAxisformulaToAdd, tPrecedent) 'Add a new local calculation,if it doesn't exist
                End If
                ' Contains keeps each local precedent once even when two used functions lead to
                ' it.
                If Not localPrecedent Is Nothing AndAlso Not endFormulaPrec.Contains(localPrecedent) Then endFormulaPrec.Add(localPrecedent)
            Next
        End If

        ' Pyramid order is dimensioned constants, undimensioned constants, non-flag series, then
        ' flag series; otherwise rows follow the order of the used functions.
        If pyramidStructure Then
            'Add constant bits first and constant series.
            For Each tPrecedent In endFormulaPrec.Where(Function(tp) tp.IsConstant AndAlso tp.HasDimensions)
                startRow = addFormulasForFlowFormulaAsFASTBlock(tPrecedent, axis, startRow, pElemComb, sheetRepeatElements)
                If _groupBlocks AndAlso tPrecedent.HasDimensions Then
                    groupRowsForItem(startRow, axis, tPrecedent)
                End If
            Next

            For Each tPrecedent In endFormulaPrec.Where(Function(tp) tp.IsConstant AndAlso Not tp.HasDimensions)
                startRow = addFormulasForFlowFormulaAsFASTBlock(tPrecedent, axis, startRow, pElemComb, sheetRepeatElements)
                If _groupBlocks AndAlso tPrecedent.HasDimensions Then startRow.Worksheet.Cells(tPrecedent.FirstRowInExcel(axis) + 1, 0, tPrecedent.LastRowInExcel(axis), 0).EntireRow.Group()
            Next

            'First add series which are not flags.
            startRow = insertSeriesFormulas(endFormulaPrec, startRow, addSpaceInBetween, False, axis, pElemComb, sheetRepeatElements)

            'second add series which are flags
            startRow = insertSeriesFormulas(endFormulaPrec, startRow, addSpaceInBetween, True, axis, pElemComb, sheetRepeatElements)
        Else
            For Each tPrecedent In endFormulaPrec
                startRow = addFormulasForFlowFormulaAsFASTBlock(tPrecedent, axis, startRow, pElemComb, sheetRepeatElements)
                If _groupBlocks AndAlso tPrecedent.HasDimensions Then
                    groupRowsForItem(startRow, axis, tPrecedent)
                End If
            Next
        End If

        'Set the precedents.
        correctAxisformulaToAdd.SetUsedFunctionsLocal(endFormulaPrec, True, pElemComb)

        'Add them to the used functions collection of the original
        correctAxisformulaToAdd.AddToUsedFunctionsLocal(localClones, True)

        ' The formula's own rows are written with anchorRows False, while its ingredients use the
        ' handler's AnchorAllRows setting.
        startRow = addFormulasForFlowFormulaAsFASTBlock(correctAxisformulaToAdd, axis, startRow, False, pElemComb, sheetRepeatElements)
        'Place the sign switches before totals calculations so they can be rowtotaled appropriately in the cascading code.

        If correctAxisformulaToAdd.SwitchSignForReport Then startRow = _signSwitchHandler.AddSignSwitches(startRow, correctAxisformulaToAdd, pElemComb, sheetRepeatElements)

        ' The dependent is looked up by name in the whole model tree and placed from the current
        ' row, after any sign switches.
        If _totalCalcsBeside AndAlso correctAxisformulaToAdd.HasRowTotalDependent Then
            'Does this model contain this variable?
            Dim depCalc = _modelFunctionTree.ItemByName(correctAxisformulaToAdd.RowTotalDependentName, False)
            startRow = AddRowTotalOrScenarioDependent(startRow, correctAxisformulaToAdd.MainAxis, pElemComb, False, sheetRepeatElements, depCalc)
        End If

        ' Groups the formula's own rows, keeping its first row visible.
        If _groupBlocks AndAlso correctAxisformulaToAdd.HasDimensions Then
            groupRowsForItem(startRow, axis, correctAxisformulaToAdd)
        End If

        ' newEndRow is the last written row; e.g. a block starting at row 20 that leaves startRow
        ' at 27 groups rows 20 to 26, and with spacing 1 the next block starts at 29.
        newEndRow = startRow.Row - 1
        If _groupBlocks AndAlso newEndRow > newStartRow Then tryToGroup(startRow.Worksheet.Cells(newStartRow, 0, newEndRow, 0))
        Return startRow.Offset(1 + _spacingBetweenBlocks, 0)    'Add a row between each block.
    End Function

    ''' <summary>
    ''' Returns Nothing (no local row) for a table-axis ingredient of a non-table formula when that
    ''' option is on, and for an input read through its named range when named ranges are used;
    ''' otherwise a local clone, told whether the ingredient is a balance.
    ''' </summary>
    Private Function getNewLocalPrecedent(formulaToAddRightAxis As ISourceModelVariable, tPrecedent As ISourceModelVariable) As ISourceModelVariable
        Dim dontAdd As Boolean = _dontShowTablesAsLocalPrecedents AndAlso formulaToAddRightAxis.Group.GroupXAxisType <> SheetXAxisType.Table AndAlso tPrecedent.Group.GroupXAxisType = SheetXAxisType.Table
        Dim dontUseLocalInputAsDirectlyFromInput As Boolean = ModelMakerOptions.UseNamedRangesIfExist AndAlso tPrecedent.IsInput AndAlso tPrecedent.UseNamedRangeInsteadOfCellRef
        If Not dontAdd AndAlso Not dontUseLocalInputAsDirectlyFromInput Then       'Add a new local calculation
            Return tPrecedent.LocalClone(tPrecedent.IsBalance) 'Add a new local calculation
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Places the dependent through the base PlaceFormula as a calculation with no spacer rows,
    ''' anchored per the FAST row-anchor option and kept to the caller's element combination.
    ''' </summary>
    Public Overrides Function AddRowTotalOrScenarioDependent(startRow As IRange, axis As TimeAxis, pElemComb As MMElements, sheetByElems As Boolean,
        sheetRepeatElements As List(Of MMElements), depFormula As ISourceModelVariable) As IRange
        'startRow is at the start of the row of the original formula, i.e. flows, cork....
        Return MyBase.PlaceFormula(False, startRow, depFormula, ops.FASTRowAnchorAllLinks, False, axis, sheetRepeatElements, pElemComb)
    End Function

    ''' <summary>
    ''' Same grouping as groupBlockIfNeeded without its option and dimension checks, which the
    ''' callers make first.
    ''' </summary>
    Private Shared Sub groupRowsForItem(startRow As IRange, axis As TimeAxis, formulaToAddRightAxis As ISourceModelVariable)
        Dim firstRow = formulaToAddRightAxis.FirstRowInExcel(axis)
        Dim lastRow = formulaToAddRightAxis.LastRowInExcel(axis)
        If firstRow < lastRow Then tryToGroup(startRow.Worksheet.Cells(firstRow + 1, 0, lastRow, 0))
    End Sub

    ''' <summary>
    ''' A same-axis formula is returned as is, a primary one asked for on the secondary axis gives
    ''' its secondary equivalent, and any other mismatch gives its primary equivalent; the result
    ''' may be Nothing, which the caller checks.
    ''' </summary>
    Private Shared Function getItemOfAxisIfAvailable(pFormulaToAdd As ISourceModelVariable, axis As TimeAxis) As ISourceModelVariable
        If pFormulaToAdd.MainAxis = axis Then Return pFormulaToAdd
        If pFormulaToAdd.MainAxis = TimeAxis.Primary AndAlso axis = TimeAxis.Secondary Then Return pFormulaToAdd.SecondaryEquivalent
        Return pFormulaToAdd.PrimaryEquivalent
    End Function

    ''' <summary>
    ''' Any exception from grouping is swallowed, so a failed group never stops the layout.
    ''' </summary>
    Private Shared Sub tryToGroup(cellsToGroup As IRange)
        Try
            cellsToGroup.EntireRow.Group()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Uses the FAST handler's AnchorAllRows setting as the row anchor.
    ''' </summary>
    Private Function addFormulasForFlowFormulaAsFASTBlock(formulaToAdd As ISourceModelVariable, axis As TimeAxis, startRow As IRange, pElemComb As MMElements, sheetRepeatsFor As List(Of MMElements)) As IRange
        Return addFormulasForFlowFormulaAsFASTBlock(formulaToAdd, axis, startRow, _fastHandler.AnchorAllRows, pElemComb, sheetRepeatsFor)
    End Function

    ''' <summary>
    ''' Writes one row per element combination of a dimensioned variable, or a single row otherwise,
    ''' with any row total placed on that same row starting from the first time column.
    ''' </summary>
    Private Function addFormulasForFlowFormulaAsFASTBlock(formulaToAdd As ISourceModelVariable, axis As TimeAxis,
                                        startRow As IRange, anchorRows As Boolean, pElemComb As MMElements, sheetRepeatsFor As List(Of MMElements)) As IRange
        Dim itemReturned As IRange
        If formulaToAdd.HasDimensions Then
            Dim combs = formulaToAdd.ElementCombinations(pElemComb)
            ' With no combinations, the dimensions are widened with those of the sheet repeat
            ' elements and the combinations are recomputed.
            If combs.Any = False Then
                formulaToAdd.Dimensions = addDimensionsForAllElements(formulaToAdd.Dimensions, sheetRepeatsFor)
                combs = formulaToAdd.ElementCombinations(pElemComb)
            End If

            For Each thisElemComb In combs
                ' _numberOfPeriods must hold a count for axis, or the Dictionary indexer throws
                ' KeyNotFoundException; the total is requested before startRow moves, so it sits
                ' on this combination's row.
                itemReturned = _fastHandler.AddRowTotalIfRequired(startRow.Offset(0, _defaultFirstTimeColumn), formulaToAdd, _numberOfPeriods(axis))
                startRow = addFlowFormulaSubscripted(startRow, formulaToAdd, thisElemComb, anchorRows, axis)
                If Not itemReturned Is Nothing Then _formatter.FormatAsCalculation(itemReturned, formulaToAdd)
            Next
            ' After the loop the next free row is what the caller gets back.
            itemReturned = startRow
        Else

            itemReturned = _fastHandler.AddRowTotalIfRequired(startRow.Offset(0, _defaultFirstTimeColumn), formulaToAdd, _numberOfPeriods(axis))
            Dim nextRow = addFlowFormulaSubscripted(startRow, formulaToAdd, Nothing, anchorRows, axis)
            If Not itemReturned Is Nothing Then _formatter.FormatAsCalculation(itemReturned, formulaToAdd)
            itemReturned = nextRow
        End If

        Return itemReturned
    End Function
#End Region

    ''' <summary>
    ''' Copies the existing dimensions, then appends each element's parent not yet present, in the
    ''' order met; e.g. {Region} with repeats {Product A} and {Product B} gives {Region, Product}.
    ''' </summary>
    Private Shared Function addDimensionsForAllElements(dimensions As MMDimensions, elemCombinations As List(Of MMElements)) As MMDimensions

        Dim returnDim As New MMDimensions
        For Each dim1 In dimensions
            returnDim.Add(dim1)
        Next

        For Each combination In elemCombinations
            For Each elem In combination
                Dim dim1 = elem.Parent
                If Not returnDim.Contains(dim1) Then returnDim.Add(dim1)
            Next
        Next
        Return returnDim
    End Function

End Class
