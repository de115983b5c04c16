''' <summary>
''' Writes a SUMIFS formula into a report cell that compresses one model variable's per-period row
''' into a coarser period. InsertCompressedFormula rejects constants and sends the call down the
''' FAST or non-FAST path, according to the flag fixed in the constructor. Each path picks a source
''' row: the closing balance, the sign-switch line, or the flow line. It then hands that row to
''' SUMIFSToCompress, which builds the formula text, and FormulaPutter writes it into the cell. In
''' the FAST path the get* helpers first look for the line in the destination's "base" report. If
''' that finds nothing, they use the variable's own cells on the main axis.
''' </summary>
Friend Class CompressedFormulaInserter
    Private _numberOfPeriods As Integer
    Private _periodNumVar As ISourceModelVariable
    Private _FASTSpacingBetweenArguments As Boolean
    Private _FASTStructure As Boolean
    ''' <summary>
    ''' The period count sets how many columns every SUMIFS range spans. PeriodNumVar supplies the
    ''' criterion cell. Both flags stay fixed for every formula this instance builds.
    ''' </summary>
    Friend Sub New(ByVal FASTSpacingBetweenArguments As Boolean, ByVal FASTStructure As Boolean, ByVal NoOfPeriods As Integer, ByVal PeriodNumVar As ISourceModelVariable)
        _FASTSpacingBetweenArguments = FASTSpacingBetweenArguments
        _numberOfPeriods = NoOfPeriods
        _periodNumVar = PeriodNumVar
        _FASTStructure = FASTStructure
    End Sub
    ''' <summary>
    ''' Only the FAST path receives compressedReportDestination. The non-FAST path always reads the
    ''' variable's own cells.
    ''' </summary>
    Friend Sub InsertCompressedFormula(ByVal firstFormulaCell As SpreadsheetGear.IRange,
                                       ByVal compressionFormula As ISourceModelVariable,
                                       ByVal calculatedVariable As ISourceModelVariable,
                                       ByVal subscriptElements As MMElements,
                                       ByVal switchSign As Boolean,
                                       ByVal targetSheet As WorksheetExtended,
                                       ByVal itemsToSumAreAllBalances As Boolean,
                                       ByVal compressedReportDestination As IReport)
        'Checks

        If calculatedVariable.IsConstant Then Throw New ArgumentException("calculatedVariable")

        ' The FAST path can redirect to a base-report line. The non-FAST path cannot.
        If _FASTStructure Then
            InsertCompressedFormulaFAST(firstFormulaCell, compressionFormula, calculatedVariable, subscriptElements, switchSign, targetSheet, itemsToSumAreAllBalances, compressedReportDestination)
        Else
            InsertCompressedFormulaNotFAST(firstFormulaCell, compressionFormula, calculatedVariable, subscriptElements, switchSign, targetSheet, itemsToSumAreAllBalances)
        End If

    End Sub
    ''' <summary>
    ''' A variable is treated as a balance when the caller says all summed items are balances, or
    ''' when the variable has either balance flag. Non-input flows with switchSign use the
    ''' sign-switch line with no multiplier. Inputs with switchSign use their flow line with " * -1"
    ''' appended.
    ''' </summary>
    Friend Sub InsertCompressedFormulaFAST(ByVal firstFormulaCell As SpreadsheetGear.IRange,
                                       ByVal compressionFormula As ISourceModelVariable,
                                       ByVal calculatedVariable As ISourceModelVariable,
                                       ByVal subscriptElements As MMElements,
                                       ByVal switchSign As Boolean,
                                       ByVal targetSheet As WorksheetExtended,
                                       ByVal itemsToSumAreAllBalances As Boolean,
                                       ByVal compressedReportDestination As IReport)

        'The place to compress from is the place on the main time axis (ie does not include calendar alignment effects for periods <1yr)
        'if the flag needs applying before a calendar aligned cfc of <1yr - the reportline contains an adjust factor.
        'ditto if we are compressing from a uncalendar-aligned cfc to something else.

        If compressionFormula Is Nothing Then Throw New ArgumentNullException("compressionFormula", ":" & calculatedVariable.SourceFormula)
        ' Any one of the three conditions sends the variable down the balance branch.
        If itemsToSumAreAllBalances OrElse calculatedVariable.IsBalance OrElse calculatedVariable.IsBalanceButNotCorkscrew Then
            ' An input or placeholder balance with switchSign falls through to the closing-balance
            ' branch, so no sign change is applied to it here.
            If switchSign AndAlso Not calculatedVariable.IsInput AndAlso Not calculatedVariable.IsPlaceholder Then
                'switching sign of a negative, which is what a balance is (many balances are positive)

                Dim whereSignSwitchExcel As SpreadsheetGear.IRange
                ' This may return a line from the base report instead of the model's own
                ' sign-switch row.
                whereSignSwitchExcel = getWhereSignSwitch(calculatedVariable, subscriptElements, compressedReportDestination)
                If whereSignSwitchExcel Is Nothing Then Throw New CalmetoFormulaException(calculatedVariable, "Could not find the sign switch line for the balance " & calculatedVariable.Name & " in the model")

                ' No " * -1" is appended here: the sign comes only from the row being summed.
                FormulaPutter.SetFormula(firstFormulaCell, SUMIFSToCompress(whereSignSwitchExcel, targetSheet, _periodNumVar, _numberOfPeriods, compressionFormula))
            Else
                'looking for closing
                Dim whereClosing As SpreadsheetGear.IRange
                ' With no destination this is the closing balance on TimeAxis.Main. Otherwise a
                ' matching base-report line takes precedence.
                whereClosing = getWhereClosing(calculatedVariable, subscriptElements, compressedReportDestination)
                If whereClosing Is Nothing Then Throw New CalmetoFormulaException(calculatedVariable, "Could not find the closing balance for " & calculatedVariable.Name & " in the model")

                FormulaPutter.SetFormula(firstFormulaCell, SUMIFSToCompress(whereClosing, targetSheet, _periodNumVar, _numberOfPeriods, compressionFormula))
            End If
        Else
            If switchSign Then
                If calculatedVariable.IsInput Then
                    'switching sign of an input - flows are always positive - invert
                    Dim whereInputsStored As SpreadsheetGear.IRange
                    whereInputsStored = getWhereFlow(calculatedVariable, subscriptElements, compressedReportDestination)
                    If whereInputsStored Is Nothing Then Throw New CalmetoFormulaException(calculatedVariable, "Could not find " & calculatedVariable.Name & " in the model on its main axis")
                    ' The multiplier follows the closing parenthesis, giving "=SUMIFS(...) * -1",
                    ' so the whole compressed sum is negated.
                    FormulaPutter.SetFormula(firstFormulaCell, SUMIFSToCompress(whereInputsStored, targetSheet, _periodNumVar, _numberOfPeriods, compressionFormula) & " * -1")
                Else
                    'switching sign of a negative - flows are always positive
                    Dim whereSwitchSignExcel As SpreadsheetGear.IRange
                    whereSwitchSignExcel = getWhereSignSwitch(calculatedVariable, subscriptElements, compressedReportDestination)
                    If whereSwitchSignExcel Is Nothing Then Throw New CalmetoFormulaException(calculatedVariable, "Could not find the sign switch line for " & calculatedVariable.Name & " in the model")
                    FormulaPutter.SetFormula(firstFormulaCell, SUMIFSToCompress(whereSwitchSignExcel, targetSheet, _periodNumVar, _numberOfPeriods, compressionFormula))
                End If
            Else
                'Not a balance, not switching sign - just taking from the input line - flows are always positive
                Dim whereFlow As SpreadsheetGear.IRange
                whereFlow = getWhereFlow(calculatedVariable, subscriptElements, compressedReportDestination)
                If whereFlow Is Nothing Then Throw New CalmetoFormulaException(calculatedVariable, "Could not find " & calculatedVariable.Name & " in the model")
                FormulaPutter.SetFormula(firstFormulaCell, SUMIFSToCompress(whereFlow, targetSheet, _periodNumVar, _numberOfPeriods, compressionFormula))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Without a destination this returns the variable's closing-balance cells on the main axis.
    ''' With one, it prefers the base-report line. If there is none, it calls itself with Nothing,
    ''' which takes the first branch, so the recursion goes at most one level deep.
    ''' </summary>
    Friend Shared Function getWhereClosing(calculatedVariable As ISourceModelVariable, subscriptElements As MMElements,
                                           compressedReportDestination As IReport) As SpreadsheetGear.IRange
        If compressedReportDestination Is Nothing Then
            Return calculatedVariable.GetWhereClosingInExcel(subscriptElements, True, TimeAxis.Main)
        Else
            Dim reportHasBase = getBaseReportLine(calculatedVariable, subscriptElements, compressedReportDestination)
            If reportHasBase Is Nothing Then
                Return getWhereClosing(calculatedVariable, subscriptElements, Nothing)
            Else
                Return reportHasBase
            End If
        End If
    End Function

    ''' <summary>
    ''' Works the same way as getWhereClosing, but the fallback is the variable's ordinary row on
    ''' the main axis (GetWhereInExcel).
    ''' </summary>
    Friend Shared Function getWhereFlow(calculatedVariable As ISourceModelVariable, subscriptElements As MMElements,
                                         compressedReportDestination As IReport) As SpreadsheetGear.IRange
        If compressedReportDestination Is Nothing Then
            Return calculatedVariable.GetWhereInExcel(subscriptElements, True, TimeAxis.Main)
        Else
            Dim reportHasBase = getBaseReportLine(calculatedVariable, subscriptElements, compressedReportDestination)
            If reportHasBase Is Nothing Then
                Return getWhereFlow(calculatedVariable, subscriptElements, Nothing)
            Else
                Return reportHasBase
            End If
        End If
    End Function

    ''' <summary>
    ''' The base report is the first report under the same parent whose title is BaseReportTitle
    ''' plus " base"; for example "Income" gives "Income base". The line is the first one whose
    ''' UnNegatedName equals the variable's name. compressedReportDestination must not be Nothing,
    ''' because it is dereferenced immediately.
    ''' </summary>
    Friend Shared Function getBaseReportLine(calculatedVariable As ISourceModelVariable, subscriptElements As MMElements,
                                      compressedReportDestination As IReport) As SpreadsheetGear.IRange
        Dim baseReportName = compressedReportDestination.BaseReportTitle
        Dim baseReport = compressedReportDestination.Parent.Reports.FirstOrDefault(Function(x) x.Title = baseReportName & " base")
        If baseReport Is Nothing Then Return Nothing

        Dim baseReportLine = baseReport.ReportLines.FirstOrDefault(Function(x) x.UnNegatedName = calculatedVariable.Name)
        ' A header line holds no values, so it is treated the same as no match.
        If baseReportLine Is Nothing OrElse TypeOf baseReportLine Is IReportHeader Then Return Nothing

        ' Only the exact subscript combination counts. If that key is missing, the callers fall
        ' back to the model row.
        If baseReportLine.ExcelReportLink.ContainsKey(subscriptElements) Then
            Return baseReportLine.ExcelReportLink(subscriptElements)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Works the same way as the other lookups, but the fallback is the variable's sign-switch row,
    ''' asked for without a time axis.
    ''' </summary>
    Friend Shared Function getWhereSignSwitch(calculatedVariable As ISourceModelVariable,
                                              subscriptElements As MMElements,
                                              compressedReportDestination As IReport) As SpreadsheetGear.IRange
        If compressedReportDestination Is Nothing Then
            Return calculatedVariable.GetWhereSwitchSign(subscriptElements, True)
        Else
            Dim reportHasBase = getBaseReportLine(calculatedVariable, subscriptElements, compressedReportDestination)
            If reportHasBase Is Nothing Then
                Return getWhereSignSwitch(calculatedVariable, subscriptElements, Nothing)
            Else
                Return reportHasBase
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads only the variable's own cells. Every switchSign case appends " * -1". A balance with
    ''' switchSign sums its ordinary row rather than its closing row, and the switchSign calls pass
    ''' no time axis.
    ''' </summary>
    Friend Sub InsertCompressedFormulaNotFAST(ByVal firstFormulaCell As SpreadsheetGear.IRange,
                                      ByVal compressionFormula As ISourceModelVariable,
                                      ByVal calculatedVariable As ISourceModelVariable,
                                      ByVal subscriptElements As MMElements,
                                      ByVal switchSign As Boolean,
                                      ByVal targetSheet As WorksheetExtended,
                                      ByVal itemsToSumAreAllBalances As Boolean)
        If itemsToSumAreAllBalances OrElse calculatedVariable.IsBalance OrElse calculatedVariable.IsBalanceButNotCorkscrew Then
            If switchSign Then
                'switching sign of a negative, which is what a balance is
                FormulaPutter.SetFormula(firstFormulaCell, SUMIFSToCompress(calculatedVariable.GetWhereInExcel(subscriptElements, True), targetSheet, _periodNumVar, _numberOfPeriods, compressionFormula) & " * -1")
            Else
                FormulaPutter.SetFormula(firstFormulaCell, SUMIFSToCompress(calculatedVariable.GetWhereClosingInExcel(subscriptElements, True, TimeAxis.Main), targetSheet, _periodNumVar, _numberOfPeriods, compressionFormula))
            End If
        Else
            If switchSign Then
                'switching sign of a negative - flows are always positive
                FormulaPutter.SetFormula(firstFormulaCell, SUMIFSToCompress(calculatedVariable.GetWhereInExcel(subscriptElements, True), targetSheet, _periodNumVar, _numberOfPeriods, compressionFormula) & " * -1")
            Else
                'Not a balance, not switching sign - just taking from the input line - flows are always positive
                FormulaPutter.SetFormula(firstFormulaCell, SUMIFSToCompress(calculatedVariable.GetWhereInExcel(subscriptElements, True, TimeAxis.Main), targetSheet, _periodNumVar, _numberOfPeriods, compressionFormula))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds "=SUMIFS(sumRange,flagRange,periodCell)". Both ranges are trimmed to the first row
    ''' and the first numberOfColumns columns, so SUMIFS sees two ranges of equal shape. The
    ''' criterion is the period-index cell on the primary axis. With spacing on, the text reads "=
    ''' SUMIFS( a, b, c)".
    ''' </summary>
    Private Function SUMIFSToCompress(ByVal locationOfExisting As SpreadsheetGear.IRange,
                ByVal targetSheet As WorksheetExtended, ByVal periodIndex As ISourceModelVariable,
                 ByVal numberOfColumns As Integer, ByVal compressionFlag As ISourceModelVariable) As String
        If periodIndex Is Nothing Then Throw New ArgumentNullException("periodIndex")
        If targetSheet Is Nothing Then Throw New ArgumentNullException("targetSheet")
        If locationOfExisting Is Nothing Then Throw New ArgumentNullException("locationOfExisting")
        If compressionFlag Is Nothing Then Throw New ArgumentNullException("compressionFlag")

        ' SPACE goes after "=", after "SUMIFS(" and after each comma, never before the closing
        ' parenthesis.
        Dim SPACE As String = ""

        If _FASTSpacingBetweenArguments = True Then SPACE = " "
        ' The flag row is looked up with no subscripts. If it is not found, an exception is thrown
        ' rather than an incomplete formula being built.
        Dim compressionVariableBoundRange = compressionFlag.GetWhereInExcel(Nothing, False)
        If compressionVariableBoundRange Is Nothing Then Throw New InvalidOperationException("Could not find compression flag called " & compressionFlag.Name)

        ' Cells(0, 0, 0, n - 1) takes the first row and n columns from the range's top-left cell.
        ' For example, numberOfColumns 12 gives columns 0 to 11.
        Dim locationOfCompression = ExcelLocationHelper.WorkbookLevelAddress(compressionVariableBoundRange.Cells(0, 0, 0, numberOfColumns - 1), Nothing, False, True)
        Dim locationOfCorrectPeriod = ExcelLocationHelper.WorkbookLevelAddress(periodIndex.GetWhereInExcel(Nothing, True, TimeAxis.Primary), Nothing, True, False)
        ' The summed range uses the same width and address flags as the flag range, so the two
        ' line up column for column.
        Dim locationOfToBeSummed = ExcelLocationHelper.WorkbookLevelAddress(locationOfExisting.Cells(0, 0, 0, numberOfColumns - 1), Nothing, False, True)

        Return "=" & SPACE & "SUMIFS(" & SPACE & locationOfToBeSummed & "," & SPACE & locationOfCompression & "," & SPACE & locationOfCorrectPeriod & ")"
    End Function

End Class
