' Writes model variables into an inputs worksheet: the units, a value or formula, formatting,
' validation, titles, and a registered cell position for each element combination of the variable.
' AddInput sends each matching combination to AddInputSubscripted, which writes either one
' constants cell or a row across every time period. AddScenarioInput sends each combination to
' AddScenarioInputSubscripted, which fills each visible column from the ScenarioPointer column to
' the end of the SensitivityInputs range and puts a lookup formula in the constants cell.
' PopulateTableInput fills cells whose positions are already registered. The worksheet's current
' row is shared state: callers read it and the insert methods advance it with SkipRows.
Imports System.Text

''' <summary>For inserting input values and their associated text and combo box into the Inputs worksheet</summary>
''' <remarks>Functionality to insert comboboxes was never implemented</remarks>
Friend Class InputItemInserter
    Dim _spacingRowsSmall As Boolean
    Dim _spacingRowsSize As Double
    Dim _groupBlocks As Boolean
    Dim _FASTBlockStructure As Boolean
    Dim _FASTTotalsColumn As Integer
    Dim _spacingBetweenInputs As Integer
    ''' <summary>
    ''' Periods per time axis; the last time column of a row is derived from this, so every axis
    ''' passed in must be a key.
    ''' </summary>
    Dim _numberOfPeriods As Dictionary(Of TimeAxis, Integer)
    Private ReadOnly _noOfCasesInModel As Integer
    Private ReadOnly _noOfScenariosInModel As Integer
    ''' <summary>
    ''' The three column settings are one-based; each is reduced by 1 before indexing Cells, which
    ''' is zero-based.
    ''' </summary>
    Dim _inputUnitsColumn As Integer
    Dim _inputConstantsColumn As Integer
    Dim _inputLabelColumn As Integer
    Dim _twoDConstantsInTables As Boolean
    Dim _allInputsNA As Boolean
    Dim _dimensionsInSeparateColumn As Boolean
    Dim _titleAdder As TitleAdder
    Dim _fastHandler As FASTItems
    Dim _formatter As Formatter
    Dim _extendMultiValuesToRight As Boolean
    ''' <summary>
    ''' Exclusive end column of the SensitivityInputs range; 0 means not read yet, and the first
    ''' scenario insert fills it from the workbook.
    ''' </summary>
    Dim _sensitivityLastCol As Integer
    Private Shared _sensLastColumn As Integer?

    ''' <summary>
    ''' Copies the option values into fields here, so the instance works from one snapshot of
    ''' settings; each reference argument must be non-null.
    ''' </summary>
    Public Sub New(options As ModelMakerOptions, NoOfPeriods As Dictionary(Of TimeAxis, Integer), NoOfCasesInModel As Integer, NoOfScenariosInModel As Integer, TitleAdder As TitleAdder, FASTHandler As FASTItems, pFormatter As Formatter)
        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
        If NoOfPeriods Is Nothing Then Throw New ArgumentNullException(NameOf(NoOfPeriods))
        If TitleAdder Is Nothing Then Throw New ArgumentNullException(NameOf(TitleAdder))
        If FASTHandler Is Nothing Then Throw New ArgumentNullException(NameOf(FASTHandler))
        If pFormatter Is Nothing Then Throw New ArgumentNullException(NameOf(pFormatter))

        _spacingRowsSmall = options.SpacingRowsSmall
        _spacingRowsSize = options.SpacingRowsSize
        _groupBlocks = options.GroupCalcResultBlocks
        _FASTBlockStructure = options.FastBlockStructure
        _spacingBetweenInputs = options.SpacingBetweenInputs
        _spacingRowsSmall = options.SpacingRowsSmall
        _numberOfPeriods = NoOfPeriods
        _noOfCasesInModel = NoOfCasesInModel
        _noOfScenariosInModel = NoOfScenariosInModel
        _inputUnitsColumn = options.InputUnitsColumn
        _inputConstantsColumn = options.ConstantsColumn
        _twoDConstantsInTables = options.TwoDConstantsInTables
        ' Read from a shared property of ModelMakerOptions rather than from the options instance
        ' passed in.
        _allInputsNA = ModelMakerOptions.AllInputsNA
        _FASTTotalsColumn = options.FastTotalsColumn
        _inputLabelColumn = options.InputNameColumn
        _extendMultiValuesToRight = options.ExtendMultiValueInputsToFillColumns
        _titleAdder = TitleAdder
        _fastHandler = FASTHandler
        _dimensionsInSeparateColumn = options.DimensionsInSeparateColumn
        _formatter = pFormatter
    End Sub

    ''' <summary>
    ''' Returns the value for a scenario column. With 3 values, index 1 gives the second value;
    ''' index 4 gives the last value when extending, or Nothing otherwise.
    ''' </summary>
    Private Function getValueExtendToRight(multiValInputs As List(Of Object), multiValIndex As Integer, noOfMultiVals As Integer, extendToRight As Boolean) As Object

        If multiValIndex < noOfMultiVals Then
                Return multiValInputs(multiValIndex)
            Else
            If extendToRight Then
                Return multiValInputs(noOfMultiVals - 1)
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>Insert the input starting in tStartRow</summary>
    ''' <returns>No of rows inserted</returns>
    Friend Function AddScenarioInputSubscripted(inputsheet As WorksheetExtended, inputdetails As ISourceModelVariable, subscriptElements As MMElements, axis As TimeAxis, labelColumn As Integer, useNamedRangesIfTheyExist As Boolean) As Integer
        If inputsheet Is Nothing Then Throw New ArgumentNullException(NameOf(inputsheet))
        If inputdetails Is Nothing Then Throw New ArgumentNullException(NameOf(inputdetails))
        ' Cached per instance, so the SensitivityInputs range is read only on the first call.
        If _sensitivityLastCol = 0 Then _sensitivityLastCol = sensitivityLastColumn(inputsheet.Workbook)
        Dim lastInputCol = inputsheet.FirstTimeColumn + _numberOfPeriods(axis) - 1
        Dim scenarioPointer As SpreadsheetGear.IRange = InputItemInserter.scenarioPointer(inputsheet.Workbook)
        Dim spaceToAdd As Integer
        Dim labelFont As SpreadsheetGear.IFont
        Dim insertingSingleInput As Boolean
        Dim thisRowInExcel As Integer, startRowInExcel As Integer
        ' Cell named "scenario"; the lookup formula uses its content as the position in the row to
        ' pick.
        Dim thisCell As SpreadsheetGear.IRange = scenarioName(inputsheet.Workbook)
        Dim wbFirstdiff As SpreadsheetGear.IRange = firstDifferencesCell(inputsheet)
        Dim ws As WorksheetExtended = inputsheet
        ' Column of the ScenarioPointer cell; the per-scenario loop starts here.
        Dim lastScenarioInputCol As Integer = FirstScenarioInputColumn(ws.Workbook)
        Dim formulaTemplate As String
        Dim diffCellFor1stPeriod As SpreadsheetGear.IRange
        ' New rows get the first-differences formula copied into this same column.
        Dim targetColumn As Integer = wbFirstdiff.Column
        If wbFirstdiff Is Nothing Then Throw New InvalidOperationException("Could not find the first difference cell")
        Dim template As String = wbFirstdiff.FormulaR1C1
        'Formulas are entered beginning with the scenario pointer at the cell named "scenario"
        If Not inputdetails.IsConstant Then Throw New ArgumentException(inputdetails.Name & " should be constant")
        Dim templ As SpreadsheetGear.IRange = inputdetails.GetWhereInExcel(subscriptElements, False, axis)
        ' With no registered position the input goes on the sheet's next row; otherwise the
        ' existing row is reused. Adding 1 turns the zero-based Row into the one-based row used
        ' below, where each Cells call subtracts 1 again.
        If templ Is Nothing Then
            insertingSingleInput = True
            thisRowInExcel = ws.CurrentRowZeroBased + 1
        Else
            insertingSingleInput = False
            Dim rngTemplate As SpreadsheetGear.IRange = inputdetails.GetWhereInExcel(subscriptElements, False, axis)
            If (rngTemplate Is Nothing) Then Throw New InvalidOperationException("Could not find " & inputdetails.Name & " in the Excel book")
            thisRowInExcel = rngTemplate.Row + 1
        End If
        With ws
            .Cells(thisRowInExcel - 1, _inputUnitsColumn - 1).Value = inputdetails.UnitsExcel
            ' The font is kept for the titles; the cell formatting is replaced at the end when the
            ' lookup formula goes in.
            labelFont = _formatter.FormatAsInput(.Cells(thisRowInExcel - 1, _inputConstantsColumn - 1), inputdetails, _inputLabelColumn)
            ' In all-NA mode every input but a built-in time variable becomes an #N/A formula.
            If _allInputsNA AndAlso Not TimePeriod.IsBuiltInTimeVariable(inputdetails) Then
                formulaTemplate = "= NA()"
            ElseIf inputdetails.IsInputExpression Then
                formulaTemplate = FormulaPopulator.PopulateFormula(inputdetails, subscriptElements, .Cells(thisRowInExcel - 1, _inputConstantsColumn - 1), ws, , , True, axis, useNamedRangesIfTheyExist)
                ' Expression formulas without a leading "=" get "= " so that the text is entered
                ' as a formula.
                If Not formulaTemplate.StartsWith("=") Then formulaTemplate = "= " & formulaTemplate
            Else
                ' A plain constant is kept as text and written with SetFormula in each scenario
                ' column.
                formulaTemplate = inputdetails.ConstantValue(axis, subscriptElements)
            End If

            Dim outputCalcCol As Integer = lastScenarioInputCol
            Dim lastDimensionCol As Integer = outputCalcCol
            Dim thisRng As SpreadsheetGear.IRange
            ' Becomes True at the first narrow column and stays True, so every visible column
            ' after that separator is formatted as a sensitivity column.
            Dim isSens As Boolean = False
            ' Each visible column takes the next value in order. With values {5, 6} and three
            ' visible scenario columns, the row gets 5, 6 and then 6 when extending, or Nothing
            ' when not.
            If inputdetails.IsMultiValueInput Then
                Dim multiValIndex As Integer = 0
                Dim multiValInputs As List(Of Object) = inputdetails.GetMultiValueInputs(subscriptElements)

                If multiValInputs Is Nothing Then Throw New NullReferenceException("multiValInputs was null, for " & inputdetails.Name)
                Dim noOfMultiVals As Integer = multiValInputs.Count
                ' Do...Loop While runs the body once even when the start column is already at or
                ' past the end.
                Do
                    ' Row 0 of the column decides: columns 1 unit wide or narrower act as
                    ' separators and get no value.
                    If shouldMakeScenarioInputThisColumn(.Cells(0, outputCalcCol)) Then
                        thisRng = .Cells(thisRowInExcel - 1, outputCalcCol)
                        Dim value As Object = getValueExtendToRight(multiValInputs, multiValIndex, noOfMultiVals, _extendMultiValuesToRight)

                        FormulaPutter.SetValue(thisRng, value, inputdetails)
                        If isSens Then
                            _formatter.FormatAsInputSensitivity(thisRng, inputdetails, _inputLabelColumn)
                        Else
                            _formatter.FormatAsInput(thisRng, inputdetails, _inputLabelColumn)
                        End If
                        ' Advances only on visible columns, so separators do not use up values.
                        multiValIndex += 1
                    Else
                        isSens = True
                    End If
                    ' When the loop starts before the end column, it stops with outputCalcCol
                    ' equal to _sensitivityLastCol.
                    outputCalcCol += 1
                Loop While outputCalcCol < _sensitivityLastCol
            Else
                'Input is not multi-value
                Do
                    ' Same column walk for a single value. Sensitivity columns are formatted but
                    ' left empty, and only scenario columns get the formula.
                    If shouldMakeScenarioInputThisColumn(.Cells(0, outputCalcCol)) Then
                        thisRng = .Cells(thisRowInExcel - 1, outputCalcCol)
                        If isSens Then
                            _formatter.FormatAsInputSensitivity(thisRng, inputdetails, _inputLabelColumn)
                        Else
                            _formatter.FormatAsInput(thisRng, inputdetails, _inputLabelColumn)
                            FormulaPutter.SetFormula(thisRng, formulaTemplate, inputdetails)
                        End If
                    Else
                        isSens = True
                    End If

                    outputCalcCol += 1
                Loop While outputCalcCol < _sensitivityLastCol
            End If

            Dim sensitivityInputs As SpreadsheetGear.IName
            ' A missing name and a failed lookup both end up as the same CalmetoReportException.
            Try
                sensitivityInputs = .Workbook.Names("SensitivityInputs")
                If sensitivityInputs Is Nothing Then Throw New CalmetoReportException("The template is damaged. Could not find the SensitivityInputs range")

            Catch ex As Exception
                Throw New CalmetoReportException("The template is damaged. Could not find the SensitivityInputs  range")
            End Try
            ' Its column count widens the lookup row below.
            Dim sensitivityRange As SpreadsheetGear.IRange = sensitivityInputs.RefersToRange
            Dim lastSensitivityCol As Integer = outputCalcCol
            Dim lastDataCol As SpreadsheetGear.IRange = .Cells(thisRowInExcel - 1, lastSensitivityCol + 1)

            'Enter name for the item (display error if it already exists)
            If inputdetails.GetWhereInExcel(subscriptElements, False, axis) Is Nothing Then inputdetails.InitialisePositionInExcel(.Cells(thisRowInExcel - 1, _inputConstantsColumn - 1), subscriptElements, axis)
            ' Position 1 of the lookup row is the scenario pointer column, the first scenario.
            ' The row runs past the scenario columns by the width of the sensitivity range plus
            ' one.
            Dim fullReferences As String = .Cells(thisRowInExcel - 1, lastScenarioInputCol).GetAddress(False, False, , False) & ":" & .Cells(thisRowInExcel - 1, outputCalcCol + 1 + sensitivityRange.ColumnCount).GetAddress(False, False, , False)
            ' Example: with ScenarioPointer in column 10, the loop ending at 15 and a sensitivity
            ' range 3 columns wide, the lookup row covers columns 10 through 19 of this row.
            Dim scenrefsCell As SpreadsheetGear.IRange = .Cells(thisRowInExcel - 1, _inputConstantsColumn - 1)
            ' The constants cell now holds the scenario lookup rather than a value.
            setScenarioRefsFormula(scenrefsCell, fullReferences, thisCell)
            ' Formatted as a calculation with a border, because this cell is derived from the
            ' scenario columns.
            _formatter.FormatAsCalculation(scenrefsCell, inputdetails)
            _formatter.ApplyBorderAllAround(scenrefsCell)


            'Copy the difftemplate formula to the column this input is for
            diffCellFor1stPeriod = ws.Cells(thisRowInExcel - 1, targetColumn)
            ' The template cell itself is skipped, because copying it onto itself is not needed.
            ' Copy moves the formula with its relative references adjusted to this row.
            If wbFirstdiff IsNot Nothing AndAlso wbFirstdiff.Address <> diffCellFor1stPeriod.Address Then
                wbFirstdiff.Copy(diffCellFor1stPeriod)
            End If
            Review.insertReviewColumnIfNeeded(.Cells(thisRowInExcel - 1, 0), inputdetails, subscriptElements)
        End With

        ' Titles use the one-based row and the font of the input format.
        _titleAdder.AddTitles(inputsheet, thisRowInExcel, inputdetails, subscriptElements, labelFont)

        ' Only a newly placed input moves the current row: one row for the input plus the spacing
        ' gap.
        If insertingSingleInput Then
            inputsheet.SkipRows(_spacingBetweenInputs + 1)
        End If

        Return inputsheet.CurrentRowZeroBased - startRowInExcel
    End Function

    ''' <summary>
    ''' Columns 1 unit wide or narrower are separators between scenario and sensitivity columns.
    ''' </summary>
    Private Function shouldMakeScenarioInputThisColumn(range As SpreadsheetGear.IRange) As Boolean
        Return range.EntireColumn.ColumnWidth > 1
    End Function

    Private Shared Function firstDifferencesCell(tSheet As SpreadsheetGear.IWorksheet) As SpreadsheetGear.IRange
        ' The workbook set lock is held only for the name lookup; Finally releases it even when
        ' the lookup throws.
        tSheet.WorkbookSet.GetLock()
        Try
            Return tSheet.Names("FirstDifferenceCell").RefersToRange
        Finally
            tSheet.WorkbookSet.ReleaseLock()
        End Try
    End Function

    ''' <summary>
    ''' Resolves the ScenarioPointer named range under the workbook set lock.
    ''' </summary>
    Private Shared Function scenarioPointer(tBook As SpreadsheetGear.IWorkbook) As SpreadsheetGear.IRange
        tBook.WorkbookSet.GetLock()
        Try
            Return tBook.Names("ScenarioPointer").RefersToRange
        Finally
            tBook.WorkbookSet.ReleaseLock()
        End Try
    End Function

    ''' <summary>
    ''' Exclusive end: a range starting at column 12 and 4 columns wide gives 16. This lookup does
    ''' not take the workbook set lock.
    ''' </summary>
    Private Shared Function sensitivityLastColumn(tBook As SpreadsheetGear.IWorkbook) As Integer
        Dim sensitivityArea As SpreadsheetGear.IRange = tBook.Names("SensitivityInputs").RefersToRange
        Return sensitivityArea.Column + sensitivityArea.ColumnCount
    End Function

    ''' <summary>
    ''' Resolves the named range "scenario" under the workbook set lock.
    ''' </summary>
    Private Shared Function scenarioName(tBook As SpreadsheetGear.IWorkbook) As SpreadsheetGear.IRange
        tBook.WorkbookSet.GetLock()
        Try
            Return tBook.Names("scenario").RefersToRange
        Finally
            tBook.WorkbookSet.ReleaseLock()
        End Try
    End Function

    ''' <summary>
    ''' Column where scenario values begin on every scenario input row.
    ''' </summary>
    Public Shared Function FirstScenarioInputColumn(tBook As SpreadsheetGear.IWorkbook) As Integer
        Return scenarioPointer(tBook).Column
    End Function

    ''' <summary>where lookupCell is a cell that will contain a formula that finds the value for the scenario marked in whereScenario</summary>
    ''' <param name="lookupCell">The cell where the lookup formula will be put. This cell should be on the 'inputs' sheet</param>
    ''' <param name="cellsToLookup">a string containing all the cells that will be available for the formula to look in. Must be on the same sheet as lookupCell otherwise the formula will break when inserted</param>
    ''' <param name="whereScenario">The cell that contains the ID of the scenario to be looked up</param>
    Private Shared Sub setScenarioRefsFormula(lookupCell As SpreadsheetGear.IRange, cellsToLookup As String, whereScenario As SpreadsheetGear.IRange)

        ' The cell two rows below the scenario cell is the fallback index.
        Dim nextRowDown As SpreadsheetGear.IRange = whereScenario.Offset(2, 0)
        ' For cells K5:T5 and a scenario cell at $C$3 this gives
        ' =IF(INDEX(K5:T5,$C$3)="",INDEX(K5:T5,$C$5),INDEX(K5:T5,$C$3)). A blank entry for the
        ' chosen scenario falls back to the column named two rows below.
        Dim valueTemplate As String = "=IF(INDEX(" & cellsToLookup & "," & whereScenario.GetAddress(True, True, , False) & ")=""""," & "INDEX(" & cellsToLookup & "," & nextRowDown.GetAddress(True, True, , False) & ")," & "INDEX(" & cellsToLookup & "," & whereScenario.GetAddress(True, True, , False) & "))"
        Try
            lookupCell.Formula = valueTemplate
        Catch ex As ArgumentException
            Telemetry.SubmitIssue("Scenario formula invalid: " & valueTemplate, Nothing)
            Throw
        End Try
    End Sub

    ''' <summary>Insert the input starting in tStartRow</summary>
    ''' <returns>No of rows inserted</returns>
    Friend Function AddScenarioInput(inputsheet As WorksheetExtended, inputdetails As ISourceModelVariable, axis As TimeAxis, labelColumn As Integer, useNamedRangesIfExist As Boolean, elemsOnly As MMElements) As Integer

        ' The start row is recorded so that the return value counts every row advanced, including
        ' spacing.
        Dim startRow As Integer = inputsheet.CurrentRowZeroBased
        ' Shrinks the spacing row two rows above the start of the next row, before the block is
        ' written.
        If _spacingRowsSmall Then _formatter.MakeSpacingRowSmall(inputsheet.StartOfNextRow.Offset(-2, 0).EntireRow)

        ' A variable without dimensions is written once, with Nothing as its elements.
        If inputdetails.Dimensions Is Nothing Then
            AddScenarioInputSubscripted(inputsheet, inputdetails, Nothing, axis, labelColumn, useNamedRangesIfExist)
        Else
            For Each subscriptElemCombo In inputdetails.Dimensions.AllCombinations()
                ' Only combinations that contain every element of elemsOnly are written, so a
                ' caller can restrict a block to one slice.
                If subscriptElemCombo.ContainsAll(elemsOnly) Then
                    AddScenarioInputSubscripted(inputsheet, inputdetails, subscriptElemCombo, axis, labelColumn, useNamedRangesIfExist)
                End If
            Next
            ' Scenario blocks are grouped whenever block grouping is on; AddInput and
            ' PopulateTableInput also require the FAST block structure.
            If _groupBlocks Then
                inputdetails.EntireFASTBlock(axis).EntireRow.Group()
            End If
        End If

        ' Spacing after the whole block is in addition to the per-row spacing added for newly
        ' placed inputs.
        inputsheet.SkipRows(_spacingBetweenInputs)
        Return inputsheet.CurrentRowZeroBased - startRow
    End Function

    ''' <summary>
    ''' Fills table cells that are already placed. Unlike AddInput, this does no elemsOnly filtering
    ''' and does not move the current row.
    ''' </summary>
    Friend Sub PopulateTableInput(inputSheet As WorksheetExtended, inputDetails As ISourceModelVariable, formatter As Formatter, useNamedRangesIfExist As Boolean)
        If inputDetails.Dimensions Is Nothing Then
            PopulateTableInputSubscripted(inputSheet, inputDetails, Nothing, formatter, useNamedRangesIfExist)
        Else
            For Each subscriptElemCombo In inputDetails.Dimensions.AllCombinations()
                PopulateTableInputSubscripted(inputSheet, inputDetails, subscriptElemCombo, formatter, useNamedRangesIfExist)
            Next
            If _groupBlocks AndAlso _FASTBlockStructure Then
                inputDetails.EntireFASTBlock.EntireRow.Group()
            End If
        End If

    End Sub

    Private Sub PopulateTableInputSubscripted(inputSheet As WorksheetExtended, inputDetails As ISourceModelVariable, subscriptElements As MMElements, formatter As Formatter, useNamedRangesIfTheyExist As Boolean)
        ' The position must already exist. Its zero-based Row is used directly, so the units go on
        ' the same row as the cell.
        Dim whereInExcel As SpreadsheetGear.IRange = inputDetails.GetWhereInExcel(subscriptElements, True)
        Dim rowInExcel As Integer = whereInExcel.Row

        With inputSheet
            'For the 2D table, the inputs are always constants
            .Cells(rowInExcel, _inputUnitsColumn - 1).Value = inputDetails.UnitsExcel
            ' The review column is checked on the same row as the units.
            Review.insertReviewColumnIfNeeded(.Cells(rowInExcel, 0), inputDetails, subscriptElements)

            formatter.FormatAsInput(whereInExcel, inputDetails, _inputLabelColumn)
            ' In table mode all-NA applies to every variable, with no exception for time
            ' variables.
            If _allInputsNA Then
                whereInExcel.Formula = "= NA()"
            ElseIf inputDetails.IsInputExpression Then
                FormulaPutter.SetFormula(whereInExcel, FormulaPopulator.PopulateFormula(inputDetails, subscriptElements, whereInExcel, inputSheet, , , , TimeAxis.Main, useNamedRangesIfTheyExist))
            Else
                ' Table cells take the Main-axis constant, or the first value of a multi-value
                ' input.
                whereInExcel.Value = getMainOrFirstMultiInputValue(inputDetails, subscriptElements, TimeAxis.Main)
            End If
        End With

    End Sub
    ''' <summary>Insert the input starting in tStartRow</summary>
    ''' <returns>No of rows inserted</returns>
    Friend Function AddInput(inputSheet As WorksheetExtended, inputDetails As ISourceModelVariable, formatter As Formatter, axis As TimeAxis, useNamedRangesIfExist As Boolean, elemsOnly As MMElements, skipRowAferIfSubscripted As Boolean) As Integer
        Dim startRow As Integer = inputSheet.CurrentRowZeroBased
        ' Spacing row height is set directly here, where AddScenarioInput uses the formatter
        ' instead.
        If _spacingRowsSmall Then inputSheet.StartOfNextRow.Offset(-2, 0).EntireRow.RowHeight = _spacingRowsSize

        If inputDetails.Dimensions Is Nothing Then
            AddInputSubscripted(inputSheet, inputDetails, Nothing, formatter, axis, useNamedRangesIfExist)
        Else
            For Each subscriptElemCombo In inputDetails.Dimensions.AllCombinations()
                If subscriptElemCombo.ContainsAll(elemsOnly) Then
                    AddInputSubscripted(inputSheet, inputDetails, subscriptElemCombo, formatter, axis, useNamedRangesIfExist)
                End If
            Next
            If _groupBlocks AndAlso _FASTBlockStructure Then
                inputDetails.EntireFASTBlock(axis).EntireRow.Group()
            End If
            ' Adds one more blank row after a subscripted block when the caller asks for it.
            If skipRowAferIfSubscripted Then
                inputSheet.SkipRows(1)
            End If
        End If
        inputSheet.SkipRows(_spacingBetweenInputs)

        ' Rows advanced from the recorded start row, spacing included.
        Return inputSheet.CurrentRowZeroBased - startRow
    End Function

    ''' <summary>Insert the input starting in tStartRow</summary>
    ''' <returns>No of rows inserted</returns>
    Friend Function AddInputSubscripted(inputSheet As WorksheetExtended, inputDetails As ISourceModelVariable, subscriptElements As MMElements, formatter As Formatter, axis As TimeAxis, useNamedRangesIfTheyExist As Boolean) As Integer

        Dim firstRowOfBlock As Integer
        Dim insertingSingleInput As Boolean
        Dim labelFont As SpreadsheetGear.IFont
        Dim startRowInExcel As Integer
        Dim firstTimeColumn As Integer = inputSheet.FirstTimeColumn
        ' Period count comes from the variable's main axis, not the axis argument. With the first
        ' time column at 5 and 12 periods this gives 16, and the row spans zero-based columns 4 to
        ' 15.
        Dim lastTimeColumn As Integer = firstTimeColumn + _numberOfPeriods(inputDetails.MainAxis) - 1

        Dim templ As SpreadsheetGear.IRange = inputDetails.GetWhereInExcel(subscriptElements, False, axis)

        ' With no registered position the input goes on the next sheet row; otherwise its existing
        ' row is refilled.
        If templ Is Nothing Then
            insertingSingleInput = True
            firstRowOfBlock = inputSheet.CurrentRowZeroBased + 1
        Else
            insertingSingleInput = False
            firstRowOfBlock = inputDetails.GetWhereInExcel(subscriptElements, False, axis).Row + 1
        End If

        ' Decides input or calculation formatting; cleared below when a time row receives a
        ' formula.
        Dim thisIsInput As Boolean = inputDetails.IsInput
        With inputSheet
            'For the 2D table, the inputs are always constants
            .Cells(firstRowOfBlock - 1, _inputUnitsColumn - 1).Value = inputDetails.UnitsExcel
            ' A constant uses one cell in the constants column, while any other variable fills a
            ' row across all periods.
            If inputDetails.IsConstant Then
                Dim targetCell = .Cells(firstRowOfBlock - 1, _inputConstantsColumn - 1)
                If _allInputsNA Then
                    targetCell.Formula = "= NA()"
                ElseIf inputDetails.IsInputExpression OrElse (ModelMakerOptions.AllowSimpleCalcsInputs AndAlso Not inputDetails.IsInput AndAlso Not inputDetails.IsPlaceholder) Then
                    FormulaPutter.SetFormula(targetCell, FormulaPopulator.PopulateFormula(inputDetails, subscriptElements, targetCell, inputSheet, , , , axis, useNamedRangesIfTheyExist))
                Else
                    ' Multi-value constants show only their first value here.
                    targetCell.Value = getMainOrFirstMultiInputValue(inputDetails, subscriptElements, axis)
                End If

                If thisIsInput Then
                    labelFont = formatter.FormatAsInput(targetCell, inputDetails, _inputLabelColumn)
                Else
                    labelFont = formatter.FormatAsCalculation(targetCell, inputDetails)
                End If

                'Enter name for the item (display error if it already exists)
                If inputDetails.GetWhereInExcel(subscriptElements, False, inputDetails.MainAxis) Is Nothing Then
                    ' The position is registered before the named range is added, and only for a
                    ' cell that was not already placed.
                    inputDetails.InitialisePositionInExcel(targetCell, subscriptElements, inputDetails.MainAxis)
                    insertNamedRangeIfNeeded(inputDetails, subscriptElements, targetCell, useNamedRangesIfTheyExist)
                End If
                ' A Nothing list leaves the cell's validation untouched.
                applyValidationRules(targetCell, inputDetails.ValidValues)
            Else
                If _allInputsNA Then
                    ' All-NA mode fills every period cell of the row with #N/A.
                    .Cells(firstRowOfBlock - 1, firstTimeColumn - 1, firstRowOfBlock - 1, lastTimeColumn - 1).Formula = "= NA()"
                ElseIf inputDetails.IsInputExpression OrElse (ModelMakerOptions.AllowSimpleCalcsInputs AndAlso Not inputDetails.IsInput AndAlso Not inputDetails.IsPlaceholder) Then
                    FormulaPutter.SetFormula(.Cells(firstRowOfBlock - 1, firstTimeColumn - 1, firstRowOfBlock - 1, lastTimeColumn - 1), FormulaPopulator.PopulateFormula(inputDetails, subscriptElements, .Cells(firstRowOfBlock - 1, _inputConstantsColumn - 1), inputSheet, , , , axis,
                                                  useNamedRangesIfTheyExist))
                    ' Formula rows are formatted as calculations even when the variable is an
                    ' input.
                    thisIsInput = False
                Else
                    ' Literal values go through insertInput, which spreads multi-value inputs
                    ' across periods.
                    insertInput(.Cells(firstRowOfBlock - 1, firstTimeColumn - 1, firstRowOfBlock - 1, lastTimeColumn - 1), inputDetails, subscriptElements, axis)
                End If

                If thisIsInput Then
                    labelFont = formatter.FormatAsInput(.Cells(firstRowOfBlock - 1, firstTimeColumn - 1, firstRowOfBlock - 1, lastTimeColumn - 1), inputDetails, _inputLabelColumn)
                Else
                    labelFont = formatter.FormatAsCalculation(.Cells(firstRowOfBlock - 1, firstTimeColumn - 1, firstRowOfBlock - 1, lastTimeColumn - 1), inputDetails)
                End If
                ' The first period cell is the registered position and the anchor for totals and
                ' validation.
                Dim whereFirstCellInExcel As SpreadsheetGear.IRange = .Cells(firstRowOfBlock - 1, firstTimeColumn - 1)

                'Enter name for the item (display error if it already exists)
                If inputDetails.GetWhereInExcel(subscriptElements, False, inputDetails.MainAxis) Is Nothing Then
                    inputDetails.InitialisePositionInExcel(whereFirstCellInExcel, subscriptElements, inputDetails.MainAxis)
                End If

                ' The FAST handler gets the period count to size any row total.
                _fastHandler.AddRowTotalIfRequired(whereFirstCellInExcel, inputDetails, _numberOfPeriods(inputDetails.MainAxis))
                ' Validation is applied to the first period cell only.
                applyValidationRules(whereFirstCellInExcel, inputDetails.ValidValues)
            End If
            ' The review column check uses column 0 of the input row.
            Review.insertReviewColumnIfNeeded(.Cells(firstRowOfBlock - 1, 0), inputDetails, subscriptElements)

        End With

        _titleAdder.AddTitles(inputSheet, firstRowOfBlock, inputDetails, subscriptElements, labelFont)

        ' Only a newly placed input moves the current row by the input row plus spacing.
        If insertingSingleInput Then
            inputSheet.SkipRows(_spacingBetweenInputs + 1)
        End If

        Return inputSheet.CurrentRowZeroBased() - startRowInExcel
    End Function

    ''' <summary>
    ''' Replaces any existing validation with a list of the given values. {"Yes","No"} becomes the
    ''' source "Yes,No", and the Warning style lets a user keep an unlisted entry.
    ''' </summary>
    Private Sub applyValidationRules(whereFirstCellInExcel As SpreadsheetGear.IRange, validValues As List(Of String))
        If validValues IsNot Nothing Then
            With whereFirstCellInExcel.Validation
                .Delete()
                .Add(SpreadsheetGear.ValidationType.List, SpreadsheetGear.ValidationAlertStyle.Warning, SpreadsheetGear.ValidationOperator.Between, String.Join(",", validValues), "")
            End With
        End If
    End Sub

    Private Sub insertNamedRangeIfNeeded(inputDetails As ISourceModelVariable, elems As MMElements, destCell As SpreadsheetGear.IRange, useNamedRangesIfTheyExist As Boolean)
        ' A name is inserted only when named ranges are wanted, the variable is constant, and its
        ' group is the in-model fixed constants group.
        If useNamedRangesIfTheyExist AndAlso inputDetails.IsConstant AndAlso (inputDetails.Group IsNot Nothing AndAlso inputDetails.Group.IsInModelFixedConstantsGroup) Then
            InputNameInserter.InsertNameFor(inputDetails, destCell, elems)
        End If
    End Sub

    ''' <summary>
    ''' FirstOrDefault gives Nothing for an empty multi-value list; otherwise the constant for the
    ''' axis is used.
    ''' </summary>
    Private Shared Function getMainOrFirstMultiInputValue(inputDetails As ISourceModelVariable, subscriptElements As MMElements, axis As TimeAxis) As Object
        If inputDetails.IsMultiValueInput Then
            Return inputDetails.GetMultiValueInputs(subscriptElements).FirstOrDefault
        Else
            Return inputDetails.ConstantValue(axis, subscriptElements)
        End If
    End Function

    Private Sub insertInput(targetRange As SpreadsheetGear.IRange, var As ISourceModelVariable, dims As MMElements, axis As TimeAxis)
        ' Multi-value inputs fill the row left to right, one value per period cell.
        If var.IsMultiValueInput Then
            InsertInputValues(targetRange, var.GetMultiValueInputs(dims), var.Name)

        Else
            Dim sValue As String = var.ConstantValue(axis, dims)
            ' Text starting with "=", or any variable with a pivot table link, becomes a formula
            ' wrapped by FormulaInserter.WrapInNFunction; other text is written as a plain value.
            If var.HasPivotTableLink OrElse sValue.StartsWith("=") Then
                insertFormula(targetRange, FormulaInserter.WrapInNFunction(var.ConstantValue(axis, dims)), var.Name)
            Else
                insertValue(targetRange, sValue, var.Name)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Overload that passes False for switchSign.
    ''' </summary>
    Friend Shared Sub InsertInputValues(targetRange As SpreadsheetGear.IRange, sourceValues As List(Of Object), varName As String)
        InsertInputValues(targetRange, sourceValues, varName, False)
    End Sub
    Friend Shared Sub InsertInputValues(targetRange As SpreadsheetGear.IRange, sourceValues As List(Of Object), varName As String, switchSign As Boolean)
        ' Writes min(count, width) values. Five values into 3 columns writes the first three; two
        ' values into 12 columns writes two and leaves the rest untouched.
        Dim lastCol As Integer = Math.Min(sourceValues.Count, targetRange.ColumnCount) - 1
        For colIndx As Integer = 0 To lastCol
            Dim value As Object = sourceValues(colIndx)
            ' Nothing values and blank or whitespace-only strings are skipped and leave the cell
            ' as it was; any non-string value is written.
            If value IsNot Nothing Then
                Dim valueString As String = TryCast(value, String)
                If valueString Is Nothing OrElse valueString.Trim.Length <> 0 Then
                    insertValue(targetRange.Cells(0, colIndx), value, varName)
                End If
            End If
        Next
    End Sub

    Private Shared Sub insertValue(targetRange As SpreadsheetGear.IRange, value As Object, varName As String)
        ' Rejected values become a CalmetoReportException naming the value and the variable.
        Try
            targetRange.Value = value
        Catch ex As ArgumentException
            Throw New CalmetoReportException("The value " & value.ToString & " for " & varName & " is not valid")
        End Try
    End Sub


    Private Shared Sub insertFormula(targetRange As SpreadsheetGear.IRange, formula As String, varName As String)
        ' Rejected formulas become a CalmetoReportException naming the formula text and the
        ' variable.
        Try
            targetRange.Formula = formula
        Catch ex As ArgumentException
            Throw New CalmetoReportException("The value " & formula.ToString & " for " & varName & " is not valid")
        End Try
    End Sub


End Class

''' <summary>
''' Helpers for the workbook names of input cells.
''' </summary>
Class InputNameInserter
    Friend Shared Sub InsertNameFor(inputDetails As ISourceModelVariable, destCell As SpreadsheetGear.IRange, elems As MMElements)
        ' Naming is left to the variable, which makes its own named range visible for these
        ' elements.
        inputDetails.MakeNamedRangeVisible(elems)
    End Sub

    Friend Shared Function ValidNamedRange(pString As String) As String
        'Name must not contain any characters other than underscore
        ValidNamedRange = System.Text.RegularExpressions.Regex.Replace(pString, "[^\w\.]", "_")
    End Function

    Private Shared Function getUnusedName(inputDetails As ISourceModelVariable, elems As MMElements, bk As SpreadsheetGear.IWorkbook) As String
        ' The base name is the cleaned variable name, plus "_" and the elements text when there
        ' are elements.
        Dim sName As String = ValidNamedRange(inputDetails.Name)
        If elems IsNot Nothing Then
            sName = sName & "_" + elems.ToString
        End If
        Dim thisName As String
        Dim thisSuffix As Integer = 0
        Try
            ' A lookup that returns Nothing or throws is treated as the name being free.
            If bk.Names(sName) Is Nothing Then Return sName
        Catch ex As Exception
            Return sName
        End Try

        ' Tries numbered suffixes in order: if "Rate" and "Rate_1" exist, "Rate_2" is returned.
        ' The loop ends only when a free name is found.
        Do
            thisSuffix += 1
            thisName = sName & "_" & thisSuffix.ToString
            Try
                If bk.Names(thisName) Is Nothing Then Return thisName
            Catch ex As Exception
                Return thisName
            End Try
        Loop

    End Function
End Class
