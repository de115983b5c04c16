' Writes one line of a report, or of an input sheet, into a SpreadsheetGear worksheet for a model
' variable: its labels, the formulas that link back to where the variable sits in the model, its
' formatting and an optional row total. AddResultLine, AddActualsLine and AddHeaderLine each begin
' at the sheet's StartOfNextRow. They use the cell just left of FirstTimeColumn as the anchor,
' then call SkipRows to move past the line and the configured gap, so lines stack down the sheet
' in the order they are added. Some lines cannot be linked yet: those whose variable is summed
' elsewhere, and those whose calculation belongs to another report. These are queued in
' _sumOfAboveToBeInsertedLater, and InsertSumOfAboveLinksIfNeeded must be called once their target
' cells exist. The settings fixed in the constructor (live labels, argument spacing, block
' structure, placeholder display and the compression lookup) decide which label and formula branch
' each line takes.
Imports SpreadsheetGear

Partial Friend Class ResultLine

    ''' <summary>
    ''' Used only to construct the CompressedFormulaInserter for lines on compressed sheets.
    ''' </summary>
    Private ReadOnly _numberOfPeriods As Integer
    Private ReadOnly _FASTLiveLabels As Boolean
    Private ReadOnly _FASTSpacingBetweenArguments As Boolean
    Private ReadOnly _inputNameColumn As Integer
    Private ReadOnly _inputUnitsColumn As Integer
    Private ReadOnly _spacingBetweenFormulae As Integer
    ''' <summary>
    ''' Looked up by primary period, sheet compression, balance flag and time variables when a sheet
    ''' is more compressed than the primary period; a key that is missing makes the Dictionary
    ''' indexer throw KeyNotFoundException.
    ''' </summary>
    Private ReadOnly _timeCompressionFunctions As Dictionary(Of TimeCompressionFactorPair, ISourceModelVariable)
    Private ReadOnly _periodNumVar As ISourceModelVariable
    Private ReadOnly functionTree As SourceModelVariables
    ''' <summary>
    ''' Collects report cells whose source cell is on a different worksheet; they are added through
    ''' applyExportFormattingForReportlines.
    ''' </summary>
    Private ReadOnly _importExportColourer As FASTColourer
    ''' <summary>
    ''' One-based column for the row totals of sum-of-above lines; a value of 0 turns those row
    ''' totals off.
    ''' </summary>
    Private ReadOnly _FASTRowTotalsColumn As Integer
    Private ReadOnly _FASTBlockStructure As Boolean
    ''' <summary>
    ''' When set, placeholder variables get placeholder styling and bracketed static labels, and no
    ''' linking formulas are written for them.
    ''' </summary>
    Private ReadOnly _showLocalPlaceholder As Boolean
    Private ReadOnly _timeVariables As Dictionary(Of StandardNameEnum, String)

    ''' <summary>
    ''' Only functionTree is checked for Nothing; every other argument is stored exactly as given.
    ''' </summary>
    Public Sub New(NoOfPeriods As Integer, FASTLiveLabels As Boolean, FASTRowTotalsColumn As Integer, InputNameColumn As Integer, InputUnitsColumn As Integer,
                        SpacingBetweenFormulae As Integer, FASTSpacingBetweenArguments As Boolean,
                        TimeCompressionFunctions As Dictionary(Of TimeCompressionFactorPair, ISourceModelVariable), TimeVariables As Dictionary(Of StandardNameEnum, String),
                        FASTBlockStructure As Boolean, ShowLocalPlaceholders As Boolean, periodNumberVar As ISourceModelVariable, functionTree As SourceModelVariables, ImportExportColourer As FASTColourer)
        If functionTree Is Nothing Then Throw New ArgumentNullException("functionTree")
        _numberOfPeriods = NoOfPeriods
        _FASTLiveLabels = FASTLiveLabels
        _FASTSpacingBetweenArguments = FASTSpacingBetweenArguments
        _FASTBlockStructure = FASTBlockStructure
        _inputNameColumn = InputNameColumn
        _inputUnitsColumn = InputUnitsColumn
        _spacingBetweenFormulae = SpacingBetweenFormulae
        _timeCompressionFunctions = TimeCompressionFunctions
        _periodNumVar = periodNumberVar
        Me.functionTree = functionTree
        _importExportColourer = ImportExportColourer
        _FASTRowTotalsColumn = FASTRowTotalsColumn
        _showLocalPlaceholder = ShowLocalPlaceholders
        _timeVariables = TimeVariables
    End Sub

    ''' <summary>
    ''' Writes one line of an input sheet. A sum-of-above variable gets a linking formula and total
    ''' formatting; any other variable gets its input values typed in.
    ''' </summary>
    Friend Sub AddActualsLine(inputSheet As WorksheetExtended, inputVar As ISourceModelVariable, includePreviousTotal As Boolean, subscriptElements As MMElements,
                                 nameColumnZeroBase As Integer, constColZeroBase As Integer,
                                 lastSumLocation As IRange, itemsToSum As SumOfAboveRanges, primaryPeriod As TimePeriod,
                                   report As IReport, reportLine As IReportLine, blankLineAfterTotals As Boolean)
        ' Leaving here before SkipRows means a Nothing variable uses up no row on the sheet.
        If inputVar Is Nothing Then Exit Sub
        ' ReSharper disable once UnusedVariable
        Dim IsSumOfAbove = inputVar.IsSumOfAbove

        Dim insertionRow As Integer = inputSheet.StartOfNextRow.Row
        ' Number of period columns that the formatting step copies the first cell across; for
        ' example, 2 fills the anchor cell and its right-hand neighbour.
        Dim compressedCols As Integer = inputSheet.TimeCompressionForReports(primaryPeriod).NumberOfPeriods

        ' Both cells point at the same anchor cell on this row, the one just left of the first
        ' time column.
        Dim ufirstFormulaCell = inputSheet.Cells(insertionRow, inputSheet.FirstTimeColumn - 1)
        ' ReSharper disable once UnusedVariable
        Dim constantsCell = inputSheet.Cells(insertionRow, inputSheet.FirstTimeColumn - 1)

        ' With no report and a totals column of -1, any live label takes the uncompressed path,
        ' and no live-label row total is written.
        insertLabels(inputVar, ufirstFormulaCell, _FASTLiveLabels, False, inputSheet, subscriptElements, nameColumnZeroBase, _inputUnitsColumn, inputVar.Name,
                    Nothing, -1, 0)

        If IsSumOfAbove Then
            ' summedOnThisReport is False here, so the sum-of-above branch links to the variable's
            ' existing model location instead of building a SUM formula.
            insertFormulas(inputSheet, Nothing, ufirstFormulaCell, inputVar, False, IsSumOfAbove, includePreviousTotal, False, subscriptElements, lastSumLocation, itemsToSum, False,
                           False, primaryPeriod, report, reportLine)

            'Make totals bold
            inputSheet.Cells(insertionRow, _inputNameColumn - 1).Font.Bold = True

            ' An empty report format name means no named report format is applied; IsSumOfAbove is
            ' True in this branch, so total borders are drawn.
            applyFormatting(ufirstFormulaCell, inputVar, IsSumOfAbove, False, inputSheet, compressedCols, nameColumnZeroBase, constColZeroBase, "", blankLineAfterTotals)

        Else
            insertInputs(inputSheet, ufirstFormulaCell, inputVar, subscriptElements)
            applyInputFormatting(ufirstFormulaCell, inputVar, inputSheet, compressedCols)
        End If

        ' One row for this line plus the configured gap; with a spacing of 1, the next line lands
        ' two rows further down.
        inputSheet.SkipRows(_spacingBetweenFormulae + 1)
    End Sub

    ''' <summary>
    ''' Gives False both when the line has no parent report and when the parent is not a dashboard.
    ''' </summary>
    Private Shared Function parentIsDashboard(tLine As IReportLine) As Boolean
        Dim parent = tLine.ParentReport
        If parent Is Nothing Then Return False
        Return TypeOf parent Is IDashboard
    End Function


    ''' <summary>
    ''' Call this after every line has been placed, so that GetWhereInExcel with True can find each
    ''' target cell. The queue is not cleared here, so a second call writes the same cells again.
    ''' Returns each cell it wrote.
    ''' </summary>
    Public Function InsertSumOfAboveLinksIfNeeded() As List(Of IRange)

        Dim result As New List(Of IRange)
        For Each sum As SumToBeInserted In _sumOfAboveToBeInsertedLater

            Dim firstFormulaCell = sum.firstFormulaCell
            result.Add(firstFormulaCell)
            ' The address is built relative to the destination cell's workbook, so the link still
            ' works when the target is on another sheet.
            FormulaPutter.SetFormula(firstFormulaCell, "= " + ExcelLocationHelper.WorkbookLevelAddress(sum.calculatedVariable.GetWhereInExcel(sum.subscriptElements, True),
                                                                                                        firstFormulaCell))

        Next

        Return result

    End Function

    ''' <summary>
    ''' Filled by AddResultLine for lines whose link must wait until the target cell exists; read by
    ''' InsertSumOfAboveLinksIfNeeded.
    ''' </summary>
    Private ReadOnly _sumOfAboveToBeInsertedLater As New List(Of SumToBeInserted)

    ''' <summary>
    ''' Holds what a deferred link needs: the destination cell, plus the variable and subscript used
    ''' to look up where the target cell is.
    ''' </summary>
    Private Class SumToBeInserted
        Friend ReadOnly Property subscriptElements As MMElements
        Friend ReadOnly Property firstFormulaCell As SpreadsheetGear.IRange
        Friend ReadOnly Property calculatedVariable As ISourceModelVariable
        Public Sub New(subscriptElements As MMElements, firstFormulaCell As SpreadsheetGear.IRange, calculatedVariable As ISourceModelVariable)
            Me.subscriptElements = subscriptElements
            Me.firstFormulaCell = firstFormulaCell
            Me.calculatedVariable = calculatedVariable
        End Sub
    End Class

    ' ReSharper disable FunctionComplexityOverflow
    Friend Function AddResultLine(resultSheet As WorksheetExtended, calculatedVariable As ISourceModelVariable, tLineItem As IReportLine, includePreviousTotalInSum As Boolean,
                                    subscriptElements As MMElements, switchSign As Boolean,
                                    nameColumnZeroBase As Integer, constColZeroBase As Integer,
                                    lastSumOfAbove As SpreadsheetGear.IRange, itemsToSum As SumOfAboveRanges, itemsToSumAreAllBalances As Boolean,
                                  primaryPeriod As TimePeriod, compressedTimelineReport As IReport, blankLineAfterTotals As Boolean) As IRange
        ' ReSharper restore FunctionComplexityOverflow

        Dim insertionRow As Integer = resultSheet.StartOfNextRow.Row

        'This is the number of period columns. We call it compressed columns, but actually it is 1 for an average and 2 for a pure opening and closing.
        Dim compressedCols As Integer = resultSheet.TimeCompressionForReports(primaryPeriod).NumberOfPeriods

        ' Constants are written to this cell in the constants column, not to the time columns.
        Dim constantsCell As IRange = resultSheet.Cells(insertionRow, constColZeroBase)

        ' Set only for constant, non-header lines. It makes the method return the constants cell
        ' and suppresses the sum-of-above row total.
        Dim doNotPutReportCalculation As Boolean

        ' Taken from the report line, not from the variable; the variable's own IsSumOfAbove
        ' decides the deferral below.
        Dim IsSumOfAbove As Boolean = tLineItem.IsSumOfAbove

        Dim reportThisLineWillBeOn = tLineItem.ParentReport

        ' Marks the shared variable object itself, so every later formula, label and row-total
        ' decision treats it as a balance: it links to closing values and gets no row total.
        If (itemsToSumAreAllBalances AndAlso Not calculatedVariable.IsBalance AndAlso Not calculatedVariable.IsBalanceButNotCorkscrew) Then

            calculatedVariable.IsBalanceButNotCorkscrew = True
        End If

        ' Placeholder handling applies only when the option is on and this variable is a
        ' placeholder.
        Dim showLocalPlaceholder As Boolean = Me._showLocalPlaceholder AndAlso calculatedVariable.IsPlaceholder

        ' A placeholder that is displayed never gets live labels, so its bracketed name is written
        ' as static text.
        Dim FASTLiveLabels As Boolean = If(showLocalPlaceholder, False, Me._FASTLiveLabels)

        Dim ufirstFormulaCell = resultSheet.Cells(insertionRow, resultSheet.FirstTimeColumn - 1)
        ' A header line gets only its header text; no label or formula is written in the name
        ' column.
        If (TypeOf tLineItem Is IReportHeader) Then
            insertHeaders(tLineItem, ufirstFormulaCell, resultSheet)
        Else
            ' A report line's preferred name overrides the variable's name. A preferred name that
            ' differs from the variable's name always produces a static label.
            Dim nameToUse As String = If(tLineItem.HasPreferredName, tLineItem.PreferredName, calculatedVariable.Name)
            If calculatedVariable.IsConstant Then
                doNotPutReportCalculation = True
                ' Labels are sign-switched only for variables that are not inputs; inputs keep
                ' their original label link.
                insertConstantLabels(calculatedVariable, constantsCell, FASTLiveLabels, (switchSign AndAlso Not calculatedVariable.IsInput), resultSheet,
                                     subscriptElements, nameColumnZeroBase, nameToUse)
            Else
                ' The global totals column and the period count are passed on so that compressed
                ' live labels can write their own row total.
                insertLabels(calculatedVariable, resultSheet.Cells(insertionRow, resultSheet.FirstTimeColumn - 1), FASTLiveLabels,
                                               (switchSign AndAlso Not calculatedVariable.IsInput),
                                               resultSheet, subscriptElements, nameColumnZeroBase, _inputUnitsColumn, nameToUse, compressedTimelineReport,
                                               ModelMakerOptions.Instance.FastTotalsColumn, resultSheet.TimeCompressionForReports(primaryPeriod).NumberOfPeriods)
            End If

        End If

        'Add sum of above label in case we need it later
        If compressedTimelineReport Is Nothing AndAlso Not tLineItem.IsSumOfAbove AndAlso calculatedVariable.IsSumOfAbove Then
            ' The variable is summed somewhere but this line is not the sum; on an uncompressed
            ' sheet, the link waits because the total's cell may not exist yet.
            _sumOfAboveToBeInsertedLater.Add(New SumToBeInserted(subscriptElements, ufirstFormulaCell, calculatedVariable))
        ElseIf compressedTimelineReport Is Nothing AndAlso Not tLineItem.IsSumOfAbove AndAlso tLineItem.PutCalcOnReport AndAlso
        Not tLineItem.ReportCalculatedOn.Equals(reportThisLineWillBeOn) Then
            ' The calculation for this line is placed on a different report, so the line links to
            ' it later once it has been written.
            _sumOfAboveToBeInsertedLater.Add(New SumToBeInserted(subscriptElements, ufirstFormulaCell, calculatedVariable))
        Else
            ' Every other case writes formulas now; tLineItem.IsSumOfAbove is passed as
            ' summedOnThisReport, which decides between building a SUM and linking.
            insertFormulas(resultSheet, constantsCell, ufirstFormulaCell, calculatedVariable, switchSign, IsSumOfAbove, includePreviousTotalInSum, False, subscriptElements,
                           lastSumOfAbove, itemsToSum, itemsToSumAreAllBalances, tLineItem.IsSumOfAbove, primaryPeriod, reportThisLineWillBeOn, tLineItem)
        End If

        If tLineItem.IsSumOfAbove AndAlso compressedTimelineReport Is Nothing Then
            ' Records this sum cell as the variable's main-axis position, so that the deferred
            ' links and later lines can resolve it.
            calculatedVariable.InitialisePositionInExcel(ufirstFormulaCell, subscriptElements, TimeAxis.Main)
        End If

        ' A displayed placeholder has its position moved to this row on uncompressed sheets, and
        ' the whole row is placeholder-styled; number formats and row totals are skipped.
        If calculatedVariable.IsPlaceholder AndAlso showLocalPlaceholder Then
            If compressedTimelineReport Is Nothing Then
                calculatedVariable.UpdateWhereInExcel(ufirstFormulaCell, subscriptElements)
            End If
            StyleApplier.ApplyPlaceholderStyle(ufirstFormulaCell.EntireRow)
        Else
            ' Subtotals that are not sums still count as totals and get borders; a sum whose items
            ' are all constants keeps the value in its constants cell.
            applyFormatting(ufirstFormulaCell, calculatedVariable, IsSumOfAbove OrElse tLineItem.SubTotalNotSumOfAbove, IsSumOfAbove AndAlso itemsToSum.AllConstant,
                            resultSheet, compressedCols, nameColumnZeroBase, constColZeroBase, tLineItem.ReportFormatName, blankLineAfterTotals)

            If IsSumOfAbove AndAlso Not (calculatedVariable.IsPlaceholder AndAlso showLocalPlaceholder) Then
                ' A row total is written only for a sum-of-above line that is not a constant, in
                ' the totals column set in the constructor.
                If Not doNotPutReportCalculation Then insertRowTotalForSumOfAbove(ufirstFormulaCell, calculatedVariable, _FASTRowTotalsColumn, _FASTSpacingBetweenArguments, compressedCols)
            End If
        End If
        ' Records the cell against the report this line is on, alongside the main-axis position
        ' recorded above.
        calculatedVariable.InitialisePositionInExcel(ufirstFormulaCell, reportThisLineWillBeOn, subscriptElements, True)

        'Workout where our next line will go, to go below this. Means we can insert stuff on a sheet which doesn't flow down, without disturbing 
        '	the output.
        resultSheet.SkipRows(_spacingBetweenFormulae + 1)

        ' For a constant, the caller receives the constants cell because that cell holds the
        ' value.
        If doNotPutReportCalculation Then
            Return constantsCell
        Else
            Return ufirstFormulaCell
        End If

    End Function


    ''' <summary>
    ''' Writes only the header text on the next row. Callers must pass an IReportHeader, because
    ''' insertHeaders casts the line with DirectCast, which throws for any other type.
    ''' </summary>
    Friend Function AddHeaderLine(resultSheet As WorksheetExtended, tLineItem As IReportLine) As IRange
        Dim insertionRow = resultSheet.StartOfNextRow.Row

        Dim ufirstFormulaCell = resultSheet.Cells(insertionRow, (resultSheet.FirstTimeColumn - 1))
        insertHeaders(tLineItem, ufirstFormulaCell, resultSheet)
        resultSheet.SkipRows(_spacingBetweenFormulae + 1)
        Return ufirstFormulaCell
    End Function

    ''' <summary>
    ''' Writes a sum across the period columns into the totals column. It exits without writing when
    ''' the totals column is 0 or the variable counts as a balance.
    ''' </summary>
    Private Shared Sub insertRowTotalForSumOfAbove(pFirstFormulaCell As IRange, underlyingfunction As ISourceModelVariable, FASTTotalsColumn As Integer,
                                                   SpacingBetweenArguments As Boolean, numberOfPeriods As Integer)
        If FASTTotalsColumn = 0 OrElse underlyingfunction.IsBalance OrElse underlyingfunction.IsBalanceButNotCorkscrew Then Exit Sub

        ' Counts from column A of the row: a totals column of 9 gives zero-based column 8.
        Dim rowTotalCell = pFirstFormulaCell.EntireRow.Cells(0, 0).Offset(0, FASTTotalsColumn - 1)

        ' Spans numberOfPeriods cells to the right, starting at the first formula cell; with 2
        ' periods that is the first cell and its neighbour.
        Dim firstColumnToAddup = pFirstFormulaCell(0, 0, 0, numberOfPeriods - 1)

        Dim formula As String = FASTItems.RowTotalFormula(firstColumnToAddup, numberOfPeriods, SpacingBetweenArguments)
        FormulaPutter.SetFormula(rowTotalCell, formula)
        ' The total uses the same number format as the first period cell, so it matches the line's
        ' currency, percent or date style.
        rowTotalCell.NumberFormat = firstColumnToAddup.Cells(0, 0).NumberFormat
    End Sub

    ' ReSharper disable FunctionComplexityOverflow
    Private Sub applyFormatting(firstFormulaCell As SpreadsheetGear.IRange, calculatedVariable As ISourceModelVariable, isTotalOrSubTotal As Boolean, isConstantSubTotal As Boolean,
                                resultSheet As WorksheetExtended, columnsInOutputRow As Integer, nameColumnZeroBase As Integer, constColumnZeroBase As Integer,
                                reportFormatName As String, skipRowAfterTotal As Boolean)
        ' ReSharper restore FunctionComplexityOverflow
        Dim formulaCell = firstFormulaCell

        ' Styles are applied in order; each later style (placeholder, currency, date, percent,
        ' factor, then the override) can overwrite what came before.
        StyleApplier.ApplyResultStyle(firstFormulaCell)

        If calculatedVariable.IsPlaceholder AndAlso Me._showLocalPlaceholder Then StyleApplier.ApplyPlaceholderStyle(firstFormulaCell)

        If calculatedVariable.HasCurrencyUnits Then
            StyleApplier.ApplyResultCurrencyStyle(firstFormulaCell)
        End If

        If calculatedVariable.IsDate Then StyleApplier.ApplyResultDateStyle(firstFormulaCell)
        If calculatedVariable.IsPercent Then StyleApplier.ApplyResultPercentStyle(firstFormulaCell)
        If calculatedVariable.IsFactor Then StyleApplier.ApplyFASTFactor(firstFormulaCell)

        ' Without an override, StyleApplier decides whether a number format is needed; an override
        ' is first mapped from a named format to an Excel format.
        If String.IsNullOrEmpty(calculatedVariable.NumberFormatOverride) Then
            StyleApplier.OverrideNumberFormatIfNeeded(firstFormulaCell, calculatedVariable)
        Else
            tryApplyNumberFormatToCell(firstFormulaCell, numberFormatOverrideRespectingStandardNames(calculatedVariable.NumberFormatOverride))
        End If


        ' Totals get top and bottom borders. The optional blank row moves the next line down one
        ' extra row, on top of the caller's own SkipRows.
        If isTotalOrSubTotal Then
            applyBorders(firstFormulaCell, nameColumnZeroBase)
            If skipRowAfterTotal Then resultSheet.SkipRows(1)
        End If

        ' The report format is applied using the one-based input name column and the variable's
        ' name.
        If Not String.IsNullOrEmpty(reportFormatName) Then StyleApplier.ApplyReportFormat(firstFormulaCell, _inputNameColumn, reportFormatName, calculatedVariable.Name)

        If columnsInOutputRow > 1 Then
            ' Copies the styled first cell across the period columns. The link formulas keep their
            ' row absolute and their column relative, so each copy points at the matching period
            ' column.
            formulaCell.Copy(formulaCell.Cells(0, 0, 0, columnsInOutputRow - 1))
        End If

        ' Copies the formula cell's font and number format into every column from the name column
        ' up to it.
        applyFormatToCellsToLeft(firstFormulaCell, nameColumnZeroBase)

        formulaCell = Nothing

        ' Clears the constants cell of a total that is not a constant, so that it shows only
        ' period values.
        If isTotalOrSubTotal AndAlso Not calculatedVariable.IsConstant AndAlso Not isConstantSubTotal Then
            firstFormulaCell.EntireRow.Cells(0, constColumnZeroBase).ClearContents()
        End If

    End Sub

    ''' <summary>
    ''' If the cell rejects the format, the failure is reported through telemetry instead of being
    ''' thrown, and the cell keeps its previous format.
    ''' </summary>
    Private Shared Sub tryApplyNumberFormatToCell(firstFormulaCell As SpreadsheetGear.IRange, format As String)

        Try
            firstFormulaCell.NumberFormat = format
        Catch ex As Exception
            Telemetry.SubmitIssue("Could not apply the number format : " & format)
        End Try

    End Sub

    ''' <summary>
    ''' An empty result from the named-format lookup means the text is not a named format, so it is
    ''' used as the Excel format itself.
    ''' </summary>
    Private Shared Function numberFormatOverrideRespectingStandardNames(pFormat As String) As String
        Dim standardNumberFormatFromStandardName = StyleApplier.StandardExcelFormatForNamedNumberFormat(pFormat)
        If standardNumberFormatFromStandardName = "" Then
            Return pFormat
        Else
            Return standardNumberFormatFromStandardName
        End If
    End Function

    ''' <summary>
    ''' Draws thin mid-grey top and bottom borders over the span from the name column to the first
    ''' formula cell, and turns bold off there.
    ''' </summary>
    Private Shared Sub applyBorders(firstFormulaCell As SpreadsheetGear.IRange, nameColumnZeroBase As Integer)

        Dim firstFormulaColumnZeroBase = firstFormulaCell.Column

        ' The left most column to add a border to is the lesser of the cells
        Dim firstColumnZeroBase = If(nameColumnZeroBase > firstFormulaColumnZeroBase, firstFormulaCell, firstFormulaCell.Cells(0, nameColumnZeroBase - firstFormulaCell.Column, 0, 0))
        ' ReSharper disable once PossibleNullReferenceException
        Dim borderTopLineCollectionFirst As SpreadsheetGear.IRange = firstColumnZeroBase

        ' The rule for bottom lines is simpler - just go right to the end of the total
        Dim formattedBorder As IBorder = borderTopLineCollectionFirst.Borders(SpreadsheetGear.BordersIndex.EdgeTop)

        ' Top edge of the span.
        formattedBorder.Weight = SpreadsheetGear.BorderWeight.Thin
        formattedBorder.LineStyle = SpreadsheetGear.LineStyle.Continuous
        formattedBorder.Color = GlobalConstants.midGrey

        ' Bottom edge, with the same weight, style and colour.
        borderTopLineCollectionFirst.Borders(SpreadsheetGear.BordersIndex.EdgeBottom).Weight = SpreadsheetGear.BorderWeight.Thin
        borderTopLineCollectionFirst.Borders(SpreadsheetGear.BordersIndex.EdgeBottom).LineStyle = SpreadsheetGear.LineStyle.Continuous
        borderTopLineCollectionFirst.Borders(SpreadsheetGear.BordersIndex.EdgeBottom).Color = GlobalConstants.midGrey

        ' Total rows end up not bold across the bordered span, even if bold was set earlier on
        ' those cells.
        borderTopLineCollectionFirst.Font.Bold = False
    End Sub

    ''' <summary>
    ''' Live labels are used only when the displayed name equals the variable's own name; a
    ''' different preferred name always gets fixed text.
    ''' </summary>
    Private Sub insertConstantLabels(calculatedVariable As ISourceModelVariable, constCell As SpreadsheetGear.IRange,
                                     FASTLiveLabels As Boolean, switchSign As Boolean, resultSheet As WorksheetExtended, subscriptElements As MMElements,
                                     labelColumnZeroBased As Integer, preferredName As String)

        If preferredName = calculatedVariable.Name Then
            If FASTLiveLabels Then
                insertLiveLabelsForConstant(calculatedVariable, constCell, switchSign, subscriptElements, labelColumnZeroBased, _FASTSpacingBetweenArguments)
            Else
                insertFixedLabelsForConstant(calculatedVariable, constCell, resultSheet, _inputNameColumn, _inputUnitsColumn, calculatedVariable.Name)
            End If
        Else
            insertFixedLabelsForConstant(calculatedVariable, constCell, resultSheet, _inputNameColumn, _inputUnitsColumn, preferredName)
        End If
    End Sub

    ''' <summary>
    ''' The name and units columns are one-based here, hence the -1 to turn them into zero-based
    ''' cell indexes.
    ''' </summary>
    Private Shared Sub insertFixedLabelsForConstant(calculatedVariable As ISourceModelVariable, constCell As SpreadsheetGear.IRange, resultSheet As WorksheetExtended,
                                                    inputNameColumn As Integer, inputUnitsColumn As Integer, nameToUse As String)

        Dim constantsRow = constCell.Row

        With resultSheet
            .Cells(constantsRow, inputNameColumn - 1).Value = nameToUse
            .Cells(constantsRow, inputUnitsColumn - 1).Value = calculatedVariable.UnitsExcel
        End With
    End Sub

    ''' <summary>
    ''' Links the cell left of the constants cell to the cell left of the variable's model location
    ''' (its label), then copies that link leftwards and into the cell right of the constants cell.
    ''' </summary>
    Private Shared Sub insertLiveLabelsForConstant(calculatedVariable As ISourceModelVariable, ByRef constCell As SpreadsheetGear.IRange, switchSign As Boolean,
                                                   subscriptElements As MMElements, labelColumnZeroBased As Integer, fastSpacing As Boolean)

        Dim labelCell = constCell.Offset(0, -1)

        Dim mainSheetLine As IRange

        If switchSign Then
            mainSheetLine = calculatedVariable.GetWhereSwitchSign(subscriptElements, False)

        Else
            mainSheetLine = calculatedVariable.GetWhereInExcel(subscriptElements, False, TimeAxis.Primary)
        End If
        ' A missing location throws here, whereas the live labels of result lines report the
        ' problem and carry on.
        If mainSheetLine Is Nothing Then Throw New NullReferenceException("Could not find the location of " + calculatedVariable.Name)


        ' The label sits one column left of the model value cell.
        mainSheetLine = mainSheetLine.Offset(0, -1)

        ' Row absolute and column relative, so copying the formula leftwards shifts it to the
        ' label cells next to it in the source row.
        Dim mainSheetLineString = mainSheetLine.GetAddress(True, False, External:=True)


        If fastSpacing Then
            mainSheetLineString = "= " + mainSheetLineString
        Else
            mainSheetLineString = "=" + mainSheetLineString
        End If


        FormulaPutter.SetFormula(labelCell, mainSheetLineString)
        copyFormulasToLeft(labelCell, labelColumnZeroBased)
        ' Pastes formulas only, so the destination keeps its own formats.
        labelCell.Copy(constCell.Offset(0, 1), SpreadsheetGear.PasteType.Formulas, SpreadsheetGear.PasteOperation.None)

        ' Takes the number formats of columns 0 to one past the constants column from the source
        ' row, so linked labels display as they do in the model.
        For subCol = 0 To constCell.Column + 1
            constCell.EntireRow.Cells(0, subCol).NumberFormat = mainSheetLine.EntireRow.Cells(0, subCol).NumberFormat
        Next
    End Sub

    ' ReSharper disable FunctionComplexityOverflow
    Private Shared Sub insertLabels(calculatedVariable As ISourceModelVariable, firstFormulaCell As SpreadsheetGear.IRange,
                                    FASTLiveLabels As Boolean, switchSign As Boolean, resultSheet As WorksheetExtended, subscriptElements As MMElements,
                                    labelColumnZeroBased As Integer, inputUnitsColumn As Integer, preferredName As String, compressedReport As IReport,
                                    FASTTotalsColumn As Integer, colsAcrossForLiveLabels As Integer)
        ' ReSharper restore FunctionComplexityOverflow

        Dim isSumOfResult As Boolean = calculatedVariable.IsSumOfAbove AndAlso resultSheet.Type = MMSheetType.ResultsSheet

        ' Live labels are used only when no differing preferred name is given, and never for
        ' sum-of-above lines on a results sheet, which always get static text.
        If String.IsNullOrEmpty(preferredName) OrElse calculatedVariable.Name = preferredName Then
            If FASTLiveLabels AndAlso Not isSumOfResult Then
                insertLiveLabels(calculatedVariable, firstFormulaCell, switchSign, subscriptElements, labelColumnZeroBased, FASTTotalsColumn, compressedReport,
                                 colsAcrossForLiveLabels)
            Else
                ' The variable's own name is used here because the preferred name is either empty
                ' or equal to it.
                insertStaticLabels(calculatedVariable, switchSign, resultSheet, isSumOfResult, subscriptElements, firstFormulaCell.Row, labelColumnZeroBased,
                                   inputUnitsColumn,
                                    calculatedVariable.Name)
            End If
        Else
            ' A differing preferred name is written as static text, because a live link would show
            ' the variable's model label.
            insertStaticLabels(calculatedVariable, switchSign, resultSheet, isSumOfResult, subscriptElements, firstFormulaCell.Row, labelColumnZeroBased, inputUnitsColumn,
                               preferredName)
        End If
    End Sub

    ''' <summary>
    ''' The compressed path is taken only when a report is given and that report is compressed;
    ''' otherwise the label links to the uncompressed model line.
    ''' </summary>
    Private Shared Sub insertLiveLabels(calculatedVariable As ISourceModelVariable, firstFormulaCell As SpreadsheetGear.IRange, switchSign As Boolean,
                                        subscriptElements As MMElements, labelColumnZeroBased As Integer, FASTTotalsColumn As Integer, compressedReportDestination As IReport, colsAcross As Integer)
        If compressedReportDestination IsNot Nothing AndAlso compressedReportDestination.IsCompressed Then
            insertLiveLabelsCompressed(calculatedVariable, firstFormulaCell, switchSign, subscriptElements, labelColumnZeroBased, FASTTotalsColumn, compressedReportDestination, colsAcross)
        Else
            insertLiveLabelsUncompressed(calculatedVariable, firstFormulaCell, switchSign, subscriptElements, labelColumnZeroBased)
        End If
    End Sub

    Private Shared Sub insertLiveLabelsCompressed(calculatedVariable As ISourceModelVariable, firstFormulaCell As SpreadsheetGear.IRange, switchSign As Boolean,
                                                  subscriptElements As MMElements, labelColumnZeroBased As Integer, fASTTotalsColumn As Integer,
                                                  compressedReportDestination As IReport, colsAcross As Integer)

        ' When no location is found, the label is left blank and the problem is reported instead
        ' of thrown.
        Dim locationOutOnReport = getWhereToPutLiveLabel(calculatedVariable, subscriptElements, switchSign, compressedReportDestination)
        If locationOutOnReport Is Nothing Then
            Telemetry.SubmitIssue("Could not find where to put the label for " & calculatedVariable.Name)
            Exit Sub
        End If

        ' Totals column T is one-based. The row total sits at zero-based T-1 and the label just
        ' left of it at T-2. With the first formula in column 10 and T = 9, the label goes at 7
        ' and the total at 8. A T of 0 or below puts the label two columns left of the first formula.
        Dim offsetLabel = If(fASTTotalsColumn > 0, fASTTotalsColumn - firstFormulaCell.Column - 2, -2)

        ' The label is placed using the same column offset on this sheet and on the source row, so
        ' both line up by column.
        Dim firstCellForAdjustedLabel = firstFormulaCell.Offset(0, offsetLabel)

        ' The matching label cell on the source row of the compressed report.
        Dim UncompLine = locationOutOnReport.Offset(0, offsetLabel)

        ' A placeholder gets its source text in square brackets as a fixed value; no link is
        ' written and nothing is copied leftwards.
        If calculatedVariable.IsPlaceholder Then
            FormulaPutter.SetFormula(firstCellForAdjustedLabel, "[" & UncompLine.Text & "]", calculatedVariable)
        Else
            ' Row absolute and column relative, so the copies to the left pick up the neighbouring
            ' label cells of the source row.
            FormulaPutter.SetFormula(firstCellForAdjustedLabel, "= " & UncompLine.GetAddress(True, False, External:=True), calculatedVariable)
            copyFormulasToLeft(firstCellForAdjustedLabel, labelColumnZeroBased)
        End If

        ' With totals column T, the total is written at zero-based T-1 and sums colsAcross cells
        ' starting at the source location. The spacing comes from the global options, not from the
        ' constructor setting.
        If fASTTotalsColumn > 0 Then
            FormulaPutter.SetFormula(firstFormulaCell.Offset(0, fASTTotalsColumn - firstFormulaCell.Column - 1), FASTItems.RowTotalFormula(locationOutOnReport, colsAcross, _
            ModelMakerOptions.Instance.FastSpacesBetweenArguments))
        End If

        ' Goes over the source row from column 0 up to the column just left of the first formula
        ' cell.
        applyNumberFormat(UncompLine, 0, firstFormulaCell.Column - 1)

    End Sub

    ''' <summary>
    ''' Writes the live label into the cell just left of the first formula cell, linked to the label
    ''' cell next to the variable's model location.
    ''' </summary>
    Private Shared Sub insertLiveLabelsUncompressed(calculatedVariable As ISourceModelVariable, firstFormulaCell As SpreadsheetGear.IRange, switchSign As Boolean,
                                                    subscriptElements As MMElements, labelColumnZeroBased As Integer)
        Dim firstLabelCell = firstFormulaCell.Offset(0, -1)

        Dim whereToPutLiveLabel As IRange = getWhereToPutLiveLabel(calculatedVariable, subscriptElements, switchSign, Nothing)
        If whereToPutLiveLabel Is Nothing Then
            Telemetry.SubmitIssue("Could not find where to put the label for " & calculatedVariable.Name)
            Exit Sub
        End If

        ' A placeholder shows its source text in brackets instead of a link.
        If calculatedVariable.IsPlaceholder Then
            FormulaPutter.SetFormula(firstLabelCell, "[" & whereToPutLiveLabel.Text & "]", calculatedVariable)
        Else
            ' ReSharper disable once PossibleNullReferenceException
            FormulaPutter.SetFormula(firstLabelCell, "= " & whereToPutLiveLabel.GetAddress(True, False, External:=True), calculatedVariable)
            ' Spreads the link leftwards to the label column; with the column relative, each copy
            ' reads the matching source column.
            copyFormulasToLeft(firstLabelCell, labelColumnZeroBased)
        End If


        ' ReSharper disable once PossibleNullReferenceException
        applyNumberFormat(whereToPutLiveLabel, 0, firstFormulaCell.Column - 1)
    End Sub

    ''' <summary>
    ''' Pastes the cell's formula into every column from labelColumnZeroBased up to the column just
    ''' left of it. For example, a cell in column 8 with a label column of 3 gives offsets -5 to -1,
    ''' which are columns 3 to 7; it does nothing unless the label column lies to the left.
    ''' </summary>
    Private Shared Sub copyFormulasToLeft(firstCell As SpreadsheetGear.IRange, labelColumnZeroBased As Integer)

        Dim firstColZeroBased = firstCell.Column

        If labelColumnZeroBased >= firstColZeroBased Then Return

        firstCell.Copy(firstCell.Cells(0, labelColumnZeroBased - firstColZeroBased, 0, -1), SpreadsheetGear.PasteType.Formulas, SpreadsheetGear.PasteOperation.None)
    End Sub

    ''' <summary>
    ''' Assigns each cell's NumberFormat, read from the same row and column, from firstColZerobased
    ''' to lastCol0Based inclusive.
    ''' </summary>
    Private Shared Sub applyNumberFormat(firstFormulaCell As SpreadsheetGear.IRange, firstColZerobased As Integer, lastCol0Based As Integer)
        ' ReSharper disable once CollectionDoesNotImplementICollection
        For col = firstColZerobased To lastCol0Based
            firstFormulaCell.EntireRow.Cells(0, col).NumberFormat = firstFormulaCell.EntireRow.Cells(0, col).NumberFormat
        Next
    End Sub

    ''' <summary>
    ''' Without a compressed report, the model location is used; with one, the compressed inserter
    ''' finds either the sign-switched line or the flow line on that report.
    ''' </summary>
    Private Shared Function getWhereToPutLiveLabel(calculatedVariable As ISourceModelVariable, subscriptElements As MMElements, switchSign As Boolean,
                                                   compressedReportDestination As IReport) As IRange
        If compressedReportDestination Is Nothing Then
            Return getWhereToPutLiveLabelUnCompressed(calculatedVariable, subscriptElements, switchSign)
        ElseIf switchSign Then
            Return CompressedFormulaInserter.getWhereSignSwitch(calculatedVariable, subscriptElements, compressedReportDestination)
        Else
            Return CompressedFormulaInserter.getWhereFlow(calculatedVariable, subscriptElements, compressedReportDestination)
        End If
    End Function

    ''' <summary>
    ''' Finds the sign-switched line, the closing balance for balances, or the plain line. Balances
    ''' and plain lines try the primary axis first, then the variable's main axis. It returns the
    ''' cell just left of the result, or the result itself when it is already in column 0.
    ''' </summary>
    Private Shared Function getWhereToPutLiveLabelUnCompressed(calculatedVariable As ISourceModelVariable, subscriptElements As MMElements, switchSign As Boolean) As IRange
        Dim location As IRange

        If switchSign Then
            location = calculatedVariable.GetWhereSwitchSign(subscriptElements, False)
            ' The sign-switched lookup has no fallback to another axis; a miss is reported and
            ' Nothing is returned.
            If location Is Nothing Then Telemetry.SubmitIssue("Could not find the switched sign line for " & calculatedVariable.Name & ". It is on axis " & calculatedVariable.MainAxis)

        ElseIf calculatedVariable.IsBalance OrElse calculatedVariable.IsBalanceButNotCorkscrew Then
            location = calculatedVariable.GetWhereClosingInExcel(subscriptElements, False, TimeAxis.Primary)
            If location Is Nothing Then
                location = calculatedVariable.GetWhereClosingInExcel(subscriptElements, False, calculatedVariable.MainAxis)
                If location Is Nothing Then
                    Telemetry.SubmitIssue("Could not find the closing balance for " & calculatedVariable.Name & ". It is on axis " & calculatedVariable.MainAxis)
                End If
            End If
        Else
            location = calculatedVariable.GetWhereInExcel(subscriptElements, False, TimeAxis.Primary)
            If location Is Nothing Then
                location = calculatedVariable.GetWhereInExcel(subscriptElements, False, calculatedVariable.MainAxis)
                If location Is Nothing Then Telemetry.SubmitIssue("Could not find " & calculatedVariable.Name & ". It is on axis " & calculatedVariable.MainAxis)
            End If
        End If
        ' Nothing passes through, and callers then skip the label.
        If location Is Nothing Then
            Return Nothing
        ElseIf location.Column = 0 Then
            Return location
        Else
            Return location.Offset(0, -1)
        End If

    End Function

    ''' <summary>
    ''' Writes the name, in brackets for placeholders and followed by the subscript elements in
    ''' parentheses when there are any, and the units. For sum-of-above results, formats are copied
    ''' from the row above and the result style is then applied.
    ''' </summary>
    Private Shared Sub insertStaticLabels(calculatedVariable As ISourceModelVariable, switchSign As Boolean, resultSheet As WorksheetExtended, isSumOfResult As Boolean,
                                          subscriptElements As MMElements,
                                          rowToInsert As Integer, inputNameColumnZeroBased As Integer, inputUnitsColumn As Integer, nameToUse As String)

        With resultSheet
            ' The name column is passed zero-based, while the units column below is one-based.
            Dim nameCell As IRange = .Cells(rowToInsert, inputNameColumnZeroBased)
            Dim fullNameOnReport = If(calculatedVariable.IsPlaceholder, "[" & nameToUse & "]", nameToUse)
            If subscriptElements IsNot Nothing AndAlso subscriptElements.Any() Then
                fullNameOnReport &= " (" & subscriptElements.ToString & ")"
            End If
            nameCell.Value = fullNameOnReport
            If isSumOfResult Then
                ' Pastes formats only from the cell directly above, so the total's label matches
                ' the block above before result styling is applied.
                nameCell.Offset(-1, 0).Copy(nameCell, SpreadsheetGear.PasteType.Formats, SpreadsheetGear.PasteOperation.None)
                StyleApplier.ApplyResultStyle(nameCell)
            End If
            'Since we have replaced the name of the variable with the preferred name, we need to get the units from the variable
            Dim nUnitsCell As IRange = .Cells(rowToInsert, inputUnitsColumn - 1)
            ' Units always come from the variable, even when a preferred name replaced its name.
            nUnitsCell.Value = calculatedVariable.UnitsExcel
            If isSumOfResult Then
                nUnitsCell.Offset(-1, 0).Copy(nUnitsCell, SpreadsheetGear.PasteType.Formats, SpreadsheetGear.PasteOperation.None)
                StyleApplier.ApplyResultStyle(nUnitsCell)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Places the header text left of the one-based input name column: 3 columns back for a
    ''' sub-header, 4 for a header. With a name column of 6, a header goes to zero-based column 2
    ''' and a sub-header to column 3.
    ''' </summary>
    Private Sub insertHeaders(tLineItem As IReportLine, firstFormulaCell As SpreadsheetGear.IRange, resultSheet As WorksheetExtended)
        ' ReSharper disable once NotAccessedVariable
        Dim insertionRow As Integer = firstFormulaCell.Row
        ' Throws InvalidCastException if the line is not a header; AddResultLine checks the type
        ' before calling.
        Dim header = DirectCast(tLineItem, IReportHeader)
        ' ReSharper disable once  PossibleNullReferenceException
        Dim txt As String = tLineItem.PreferredName


        ' ReSharper disable once NotAccessedVariable
        With resultSheet
            Dim indentLevel As Integer
            If header.IsReportSubHeader Then
                indentLevel = 3
            Else
                indentLevel = 4
            End If


            Dim cell As IRange = .Cells(insertionRow, _inputNameColumn - indentLevel)
            cell.Value = txt

            ' The style depends on whether the line is a sub-header, so the two kinds look
            ' different as well as being indented differently.
            StyleApplier.ApplyReportHeaderStyle(cell, header.IsReportSubHeader)
        End With


    End Sub


    ''' <summary>
    ''' Without a previous location, builds a sum. includePreviousTotal adds the last sum's cell to
    ''' every item; otherwise only the items back to the last header are summed. With a previous
    ''' location, it only links to that location.
    ''' </summary>
    Private Shared Sub insertSumOfAbove(firstFormulaCell As SpreadsheetGear.IRange, includeConstants As Boolean, lastSumLocation As SpreadsheetGear.IRange,
                                        itemsToSum As SumOfAboveRanges, includePreviousTotal As Boolean, whereInsertedPreviously As IRange, fastSpacing As Boolean)
        'NOTE As we are not using the constants cell what follows is inaccurate...
        'The firstFormulaCell depends on whether or not we have a constant

        Dim sumFormulaResult As String
        If whereInsertedPreviously Is Nothing Then
            If includePreviousTotal Then
                sumFormulaResult = sumOfAboveFormula(lastSumLocation, itemsToSum, includeConstants)
            Else
                ' SumToLastHeader limits the sum to the current block, and no earlier total is
                ' included.
                sumFormulaResult = sumOfAboveFormula(Nothing, itemsToSum.SumToLastHeader, includeConstants)
            End If
            If fastSpacing Then
                sumFormulaResult = "= " + sumFormulaResult
            Else
                sumFormulaResult = "=" + sumFormulaResult
            End If
            FormulaPutter.SetFormula(firstFormulaCell, sumFormulaResult)
        Else
            ' Row absolute and column relative, so copying the formula across periods keeps the
            ' link on the matching column.
            sumFormulaResult = whereInsertedPreviously.GetAddress(True, False, External:=True)
            If fastSpacing Then
                sumFormulaResult = "= " + sumFormulaResult
            Else
                sumFormulaResult = "=" + sumFormulaResult
            End If
            FormulaPutter.SetFormula(firstFormulaCell, sumFormulaResult)
        End If
    End Sub

    ''' <summary>
    ''' Chooses the formula for one line. The checks run in order: displayed multi-value
    ''' placeholders, then sum-of-above on uncompressed sheets, then report calculations on
    ''' uncompressed sheets, then constants, then compressed or uncompressed flow links. Each branch
    ''' that writes a cell also records it in the line's ExcelReportLink, except the compressed
    ''' flow.
    ''' </summary>
    Private Sub insertFormulas(resultSheet As WorksheetExtended, constantCell As SpreadsheetGear.IRange, firstFormulaCell As SpreadsheetGear.IRange,
                               calculatedVariable As ISourceModelVariable, switchSign As Boolean, isSumOfAbove As Boolean,
                               includePreviousTotal As Boolean, constantsAcrossAllColumns As Boolean, subscriptElements As MMElements,
                               lastSumLocation As IRange, itemsToSum As SumOfAboveRanges, itemsToSumAreAllBalances As Boolean, summedOnThisReport As Boolean,
                               primaryPeriod As TimePeriod, ThisReport As IReport, tLineItem As IReportLine)

        Dim lineToCompressedFunction As ISourceModelVariable

        ' True when the sheet's report compression is coarser than the primary period; sums and
        ' report calculations are then skipped, and the compressed inserter is used.
        Dim IsThisCompressed As Boolean = resultSheet.TimeCompressionForReports(primaryPeriod).IsMoreCompressedThan(primaryPeriod)

        If calculatedVariable.IsPlaceholder AndAlso Me._showLocalPlaceholder AndAlso calculatedVariable.IsMultiValueInput Then
            ' A displayed placeholder with several input values gets its raw values typed into the
            ' row, and nothing else is written.
            InputItemInserter.InsertInputValues(firstFormulaCell, calculatedVariable.GetMultiValueInputs(subscriptElements), calculatedVariable.Name, switchSign)
            Exit Sub
        End If

        ' On compressed sheets a sum-of-above line skips this branch and is written as a
        ' compressed formula instead.
        If isSumOfAbove AndAlso Not IsThisCompressed Then
            'Sum of above is never scenario dependent - but year 4 of scenario a might be different to year 4 of scenario b.

            If summedOnThisReport Then
                ' If every summed item is a constant, the total goes to the constants cell and
                ' includes constants; otherwise it goes to the time row and leaves constant items
                ' out.
                If itemsToSum.AllConstant Then
                    insertSumOfAbove(constantCell, True, lastSumLocation, itemsToSum, includePreviousTotal, Nothing, Me._FASTSpacingBetweenArguments)
                    tLineItem.ExcelReportLink.Add(subscriptElements, constantCell)
                Else
                    insertSumOfAbove(firstFormulaCell, False, lastSumLocation, itemsToSum, includePreviousTotal, Nothing, Me._FASTSpacingBetweenArguments)
                    tLineItem.ExcelReportLink.Add(subscriptElements, firstFormulaCell)
                End If
            Else
                ' The sum belongs elsewhere, so the same cell choice is made but the cell links to
                ' the variable's existing location instead.
                If itemsToSum.AllConstant Then
                    insertSumOfAbove(constantCell, True, lastSumLocation, itemsToSum, includePreviousTotal, calculatedVariable.GetWhereInExcel(subscriptElements, False),
                                     Me._FASTSpacingBetweenArguments)
                    tLineItem.ExcelReportLink.Add(subscriptElements, constantCell)
                Else
                    insertSumOfAbove(firstFormulaCell, False, lastSumLocation, itemsToSum, includePreviousTotal, calculatedVariable.GetWhereInExcel(subscriptElements, False),
                                     Me._FASTSpacingBetweenArguments)
                    tLineItem.ExcelReportLink.Add(subscriptElements, firstFormulaCell)
                End If

            End If
            Exit Sub
        ElseIf calculatedVariable.PutCalculationOnReport AndAlso Not IsThisCompressed Then
            ' The first time a report calculation lands on its own report, the full calculation is
            ' written and its cell becomes the variable's location. Every later line links to that
            ' location. A non-constant line ends here; a constant one also gets its constants cell
            ' below.
            If calculatedVariable.ReportCalculatedOn.Equals(ThisReport) AndAlso calculatedVariable.GetWhereInExcel(subscriptElements, True) Is Nothing Then
                ' Builds the full calculation from the function tree; it runs only when this
                ' report owns the calculation and no location has been recorded yet.
                insertReportCalculation(calculatedVariable, functionTree, firstFormulaCell, subscriptElements, Nothing, ThisReport)

                ' Makes this cell the variable's location, so later lines on any report link here
                ' instead of recalculating.
                calculatedVariable.InitialisePositionInExcel(firstFormulaCell, subscriptElements)
            Else
                insertReportCalculation(calculatedVariable, functionTree, firstFormulaCell, subscriptElements, calculatedVariable.GetWhereInExcel(subscriptElements, False),
                                        ThisReport)
                ' The link is marked as an import when the source is on another sheet.
                If ModelMakerOptions.Instance.ApplyFASTImportFormatToReports Then _
                    applyExportFormattingForReportlines(firstFormulaCell, calculatedVariable.GetWhereInExcel(subscriptElements, False))
            End If
            tLineItem.ExcelReportLink.Add(subscriptElements, firstFormulaCell)
            ' A non-constant report calculation is finished; a constant one carries on and also
            ' gets its constants cell.
            If Not calculatedVariable.IsConstant Then Exit Sub
        End If

        If calculatedVariable.IsConstant Then
            ' Both calls to insertFormulas in this class pass False, so constants are written to
            ' the constants cell.
            If constantsAcrossAllColumns Then
                insertConstant(firstFormulaCell, calculatedVariable, subscriptElements, switchSign, Me._FASTSpacingBetweenArguments)
                If ModelMakerOptions.Instance.ApplyFASTImportFormatToReports Then _
                    applyExportFormattingForReportlines(firstFormulaCell, calculatedVariable.GetWhereInExcel(subscriptElements, False))
                tLineItem.ExcelReportLink.Add(subscriptElements, firstFormulaCell)
            Else
                insertConstant(constantCell, calculatedVariable, subscriptElements, switchSign, Me._FASTSpacingBetweenArguments)
                ' The colour check compares the row's formula cell with the source; it is on the
                ' same sheet as the constants cell.
                If ModelMakerOptions.Instance.ApplyFASTImportFormatToReports Then _
                    applyExportFormattingForReportlines(firstFormulaCell, calculatedVariable.GetWhereInExcel(subscriptElements, False))
                tLineItem.ExcelReportLink.Add(subscriptElements, constantCell)
            End If

        Else

            If IsThisCompressed Then
                ' The key combines the primary period, the sheet's compression, whether the
                ' variable counts as a balance, and the time variables; a missing key throws.
                lineToCompressedFunction = Me._timeCompressionFunctions(New TimeCompressionFactorPair(primaryPeriod, resultSheet.TimeCompressionForReports(primaryPeriod),
                                                                                                      calculatedVariable.IsBalance OrElse calculatedVariable.IsBalanceButNotCorkscrew, Me._timeVariables))

                ' A new inserter is created for each line, carrying the spacing, block structure,
                ' period count and period-number variable.
                Dim inserter As New CompressedFormulaInserter(Me._FASTSpacingBetweenArguments, Me._FASTBlockStructure, Me._numberOfPeriods, Me._periodNumVar)
                inserter.InsertCompressedFormula(firstFormulaCell, lineToCompressedFunction, calculatedVariable, subscriptElements, switchSign, resultSheet,
                                                 itemsToSumAreAllBalances, ThisReport)

                ' This path adds no ExcelReportLink entry for the line.
                If ModelMakerOptions.Instance.ApplyFASTImportFormatToReports Then applyExportFormattingForReportlines(firstFormulaCell, calculatedVariable.GetWhereInExcel(subscriptElements, False))
            Else
                ' Writes a direct link, or a sign-switched link, to the variable's model row.
                insertUncompressedFormula(firstFormulaCell, calculatedVariable, subscriptElements, switchSign, Me._FASTSpacingBetweenArguments)
                If ModelMakerOptions.Instance.ApplyFASTImportFormatToReports Then _
                    applyExportFormattingForReportlines(firstFormulaCell, calculatedVariable.GetWhereInExcel(subscriptElements, False))
                tLineItem.ExcelReportLink.Add(subscriptElements, firstFormulaCell)
            End If

        End If
    End Sub


    ''' <summary>
    ''' Both cells must exist; a cell is only added to the import colour list when its source is on
    ''' a different worksheet.
    ''' </summary>
    Private Sub applyExportFormattingForReportlines(destinationOnReport As IRange, sourceCell As IRange)
        If destinationOnReport Is Nothing Then Throw New ArgumentNullException("destinationOnReport")
        If sourceCell Is Nothing Then Throw New ArgumentNullException("sourceCell")
        If destinationOnReport.Worksheet IsNot sourceCell.Worksheet Then _importExportColourer.ImportsColoured.Add(destinationOnReport)
    End Sub

    ''' <summary>
    ''' With no previous location, writes the variable's full calculation built for this cell;
    ''' otherwise it writes a plain link to that location.
    ''' </summary>
    Private Sub insertReportCalculation(calculatedVariable As ISourceModelVariable, functionTree As SourceModelVariables, firstFormulaCell As SpreadsheetGear.IRange,
                                        elems As MMElements, whereInsertedPreviously As IRange, destReport As IReport)
        'We put down the calculation for the variable. However, we do not need the result - it is a formula/input. We just need the calculation

        If whereInsertedPreviously Is Nothing Then
            Dim reportFormula As String = FormulaPopulator.PopulateReportFormula(calculatedVariable, functionTree, firstFormulaCell, elems)
            FormulaPutter.SetFormula(firstFormulaCell, reportFormula)
        Else
            ' The link always starts with "= ", whatever the spacing setting.
            Dim reportFormula = "= " & whereInsertedPreviously.GetAddress(True, False, External:=True)
            FormulaPutter.SetFormula(firstFormulaCell, reportFormula)
        End If
    End Sub

    ''' <summary>
    ''' Joins the included item ranges and the last sum into one union. Each contiguous area becomes
    ''' a term: a single-cell area is written as its address, a larger one as SUM(area). For
    ''' example, cells at rows 10, 11 and 14 of one column give " SUM( rows 10 to 11 ) + row 14".
    ''' </summary>
    Private Shared Function sumOfAboveFormula(lastSumLocation As IRange, itemsToSum As SumOfAboveRanges, includeConstants As Boolean) As String
        ' No items gives "0", so the caller writes a formula that evaluates to zero.
        If Not itemsToSum.Any Then Return "0"
        Dim resultRange As IRange = Nothing, resultString As String = ""

        For i = 0 To itemsToSum.Count - 1
            Dim subRange = itemsToSum(i)
            ' Constant items are left out unless includeConstants is set, so a time-row total does
            ' not add the constant cells.
            If includeConstants OrElse Not subRange.IsConstant Then

                If resultRange Is Nothing Then
                    resultRange = subRange.Range
                Else
                    resultRange = resultRange.Union(subRange.Range)
                End If
            End If
        Next

        ' The earlier total joins the union, so a running total carries on from it.
        If lastSumLocation IsNot Nothing Then resultRange = resultRange.Union(lastSumLocation)


        ' Contiguous ranges merge into one area in the union, which keeps the formula short; the
        ' first term starts with a space, and the caller adds the "=".
        For Each subRange As IRange In resultRange.Areas
            If resultString = "" Then
                If subRange.CellCount = 1 Then
                    resultString = " " & subRange.GetAddress(External:=False)
                Else
                    resultString = " SUM( " & subRange.GetAddress(External:=False) & " )"
                End If
            Else
                If subRange.CellCount = 1 Then
                    resultString += " + " + subRange.GetAddress(External:=False)
                Else
                    resultString += " + SUM( " & subRange.GetAddress(External:=False) & " )"
                End If
            End If
        Next
        Return resultString
    End Function


    ''' <summary>
    ''' Throws for any variable that is not a constant. Both row and column are anchored, so every
    ''' copy of the cell points at the same model constant.
    ''' </summary>
    Private Sub insertConstant(constantCell As SpreadsheetGear.IRange, calculatedVariable As ISourceModelVariable, subscriptElements As MMElements, switchsign As Boolean, fastSpacing As Boolean)
        If Not calculatedVariable.IsConstant Then Throw New ArgumentException
        If calculatedVariable.IsPlaceholder And Me._showLocalPlaceholder Then Exit Sub

        Dim formula As String
        ' Only calculated constants are sign-switched; inputs and placeholders are linked as they
        ' are.
        If switchsign AndAlso Not calculatedVariable.IsInput AndAlso Not calculatedVariable.IsPlaceholder Then
            formula = signSwitch(calculatedVariable, subscriptElements, Me._FASTBlockStructure, False, True, fastSpacing)
        Else
            If fastSpacing Then
                formula = "= " & calculatedVariable.GetWhereInExcel(subscriptElements, False, TimeAxis.Primary).GetAddress(True, True, External:=True)
            Else
                formula = "=" & calculatedVariable.GetWhereInExcel(subscriptElements, False, TimeAxis.Primary).GetAddress(True, True, External:=True)
            End If
        End If
        FormulaPutter.SetFormula(constantCell, formula)
    End Sub

    ''' <summary>
    ''' Links the first period cell to the model row: to the closing balance for balances and to the
    ''' value row otherwise, sign-switched on request. Missing locations throw with the variable's
    ''' name.
    ''' </summary>
    Private Sub insertUncompressedFormula(firstFormulaCell As SpreadsheetGear.IRange, calculatedVariable As ISourceModelVariable,
                                          subscriptElements As MMElements, switchSign As Boolean, fastSpacing As Boolean)
        If calculatedVariable Is Nothing Then Throw New ArgumentNullException("calculatedVariable")
        If firstFormulaCell Is Nothing Then Throw New ArgumentNullException("firstFormulaCell")


        Dim formula As String

        ' Constants are handled by insertConstant, and passing one here throws.
        If calculatedVariable.IsConstant Then
            Throw New ArgumentException()
        End If

        ' A displayed placeholder gets no formula; the placeholder styling applied by the caller
        ' stands in its place.
        If calculatedVariable.IsPlaceholder AndAlso Me._showLocalPlaceholder Then Exit Sub


        'We need to be showing year4A rather than just year4 - to be (seen to be) directly linked to the scenario which will replace it with improved info.
        '	In contrast, if FASTLive scenarios is turned off we will show year4 (and put the scenario on the output sheet)

        If calculatedVariable.IsBalance OrElse calculatedVariable.IsBalanceButNotCorkscrew Then
            ' For balances, the closing value is linked, and a sign switch is built from the
            ' closing row.
            If switchSign Then
                'verify isBalanceButNotCorkscrew
                FormulaPutter.SetFormula(firstFormulaCell, signSwitch(calculatedVariable, subscriptElements, Me._FASTBlockStructure, True, False, fastSpacing))
            Else
                Dim workingFrom = calculatedVariable.GetWhereClosingInExcel(subscriptElements, False, TimeAxis.Primary)
                If workingFrom Is Nothing Then Throw New NullReferenceException("Could not find this variable in the model: " & calculatedVariable.Name)

                ' Row absolute and column relative, so the copy made by applyFormatting moves one
                ' period column per cell.
                formula = workingFrom.GetAddress(True, False, External:=True)
                If Me._FASTSpacingBetweenArguments Then
                    formula = "= " & formula
                Else
                    formula = "=" & formula
                End If
                FormulaPutter.SetFormula(firstFormulaCell, formula)
            End If
        Else

            If switchSign Then
                ' Inputs, and variables without a sign-switched line, are negated in place with -1
                ' times the reference.
                If calculatedVariable.IsInput OrElse calculatedVariable.GetWhereSwitchSign(subscriptElements, False) Is Nothing Then
                    Dim workingFrom = calculatedVariable.GetWhereInExcel(subscriptElements, False, TimeAxis.Primary)
                    If workingFrom Is Nothing Then Throw New NullReferenceException("Could not find this variable in the model: " & calculatedVariable.Name)

                    formula = "-1 * " & workingFrom.GetAddress(True, False, External:=True)
                    If Me._FASTSpacingBetweenArguments Then
                        formula = "= " & formula
                    Else
                        formula = "=" & formula
                    End If
                    FormulaPutter.SetFormula(firstFormulaCell, formula)
                Else
                    ' Uses the sign-switched line, or a negated reference, through signSwitch.
                    FormulaPutter.SetFormula(firstFormulaCell, signSwitch(calculatedVariable, subscriptElements, Me._FASTBlockStructure, False, False, fastSpacing))
                End If

            Else
                Dim workingFrom = calculatedVariable.GetWhereInExcel(subscriptElements, False, TimeAxis.Primary)
                If workingFrom Is Nothing Then Throw New NullReferenceException("Could not find this variable in the model: " & calculatedVariable.Name)
                formula = workingFrom.GetAddress(True, False, External:=True)
                If Me._FASTSpacingBetweenArguments Then
                    formula = "= " & formula
                Else
                    formula = "=" & formula
                End If
                FormulaPutter.SetFormula(firstFormulaCell, formula)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With block structure on and a sign-switched line available, it links to that line; otherwise
    ''' it negates the closing or value reference as -1*(...). anchorColumn makes the column
    ''' absolute as well, which constants use. A failure on the non-balance path gives =NA() and is
    ''' reported through telemetry.
    ''' </summary>
    Private Function signSwitch(calculatedVariable As ISourceModelVariable, subscriptElements As MMElements, FASTBlock As Boolean, balance As Boolean, anchorColumn As Boolean,
                                fastSpacing As Boolean) As String
        ' WE NO LONGER DO THIS!
        'if a balance or if need be - we check if we should be switching the sign (make it negative if it was positive previously etc.).
        '	This only applies to inputs where the sign can vary (as in flowsQ) or variables which our customer has asked us to change the sign to
        '	be opposite of how we normally display it (as opposed to our model which is designed to be logged for programming rather than
        '	ease of understanding). We will produce a double positive if we switch the sign when we should not.

        Dim mainSheetLine As IRange = calculatedVariable.GetWhereSwitchSign(subscriptElements, False)

        Dim formulaInb As String
        ' The balance path has no catch, so a failed lookup here goes up to the caller.
        If balance Then
            If FASTBlock AndAlso mainSheetLine IsNot Nothing Then
                formulaInb = mainSheetLine.GetAddress(True, anchorColumn, External:=True)
            Else
                formulaInb = "-1*(" & calculatedVariable.GetWhereClosingInExcel(subscriptElements, False, TimeAxis.Primary).GetAddress(True, anchorColumn, External:=True) & ")"
            End If
            If fastSpacing Then
                formulaInb = "= " & formulaInb
            Else
                formulaInb = "=" & formulaInb
            End If
        Else
            ' Any exception while building the non-balance formula is caught below.
            Try
                If FASTBlock AndAlso mainSheetLine IsNot Nothing Then
                    formulaInb = mainSheetLine.GetAddress(True, anchorColumn, External:=True)
                Else
                    formulaInb = "-1*(" & calculatedVariable.GetWhereInExcel(subscriptElements, False, TimeAxis.Primary).GetAddress(True, anchorColumn, External:=True) & ")"
                End If
                If fastSpacing Then
                    formulaInb = "= " & formulaInb
                Else
                    formulaInb = "=" & formulaInb
                End If
            Catch ex As Exception
                Telemetry.SubmitException(ex, calculatedVariable)
                ' The cell shows #N/A instead of a wrong number, and the line is still written.
                formulaInb = "=NA()"

            End Try

        End If
        Return formulaInb
    End Function

    ''' <summary>
    ''' Copies the formats of one cell, meaning its font and number format, into every column from
    ''' leftMostColumnToApplyTo up to the column just left of it. For example, a cell in column 9
    ''' with a leftmost column of 3 fills columns 3 to 8.
    ''' </summary>
    Private Sub applyFormatToCellsToLeft(formulaCell As SpreadsheetGear.IRange, leftMostColumnToApplyTo As Integer)
        If formulaCell Is Nothing Then
            Telemetry.SubmitIssue("Tried to apply font and number format to null range")
            Exit Sub
        End If
        ' Only a single source cell is allowed; a larger range is reported and skipped.
        If formulaCell.CellCount > 1 Then
            Telemetry.SubmitIssue("Tried to apply font and number format from multiple cells at once")
            Exit Sub
        End If
        ' A negative column is clamped to column 0 and reported, then the copy goes ahead.
        If leftMostColumnToApplyTo < 0 Then
            leftMostColumnToApplyTo = 0

            Telemetry.SubmitIssue("Tried to apply to a negative colummn")
        End If

        ' Counts down from the furthest offset to 1, so the cells are filled from left to right,
        ' ending next to the source cell.
        For sourceCamparisonColOffset = formulaCell.Column - leftMostColumnToApplyTo To 1 Step -1
            'Does both - copies the number format - copies the font
            formulaCell.Copy(formulaCell.Offset(0, -sourceCamparisonColOffset), SpreadsheetGear.PasteType.Formats, SpreadsheetGear.PasteOperation.None)
        Next sourceCamparisonColOffset
    End Sub

End Class
