' Writes reports into a SpreadsheetGear workbook as formatted blocks of lines: for every report
' that has lines, each destination sheet gets a time axis, an optional title, an entry on the
' contents page, then one row per header and per variable (or per matching dimension combination)
' written through a single ResultLine instance. AddReportsToWorkBook is the entry point and must
' be called after construction. It writes uncompressed reports before compressed ones, then asks
' ResultLine for the sum-of-above links, which callers read from SumOfAboveToBeCopiedAcross. While
' lines are written, _itemsToSum holds, per sheet, the ranges collected since the last header or
' total, so that each total knows what it sums. Where a line lands on a sheet with the primary
' time basis, storeOrUpdate also records that cell as the Excel position of the variable's
' standard-time counterpart.
Imports CoreCode
Imports Newtonsoft.Json.Linq
Imports ScenarioDictionary = System.Collections.Generic.Dictionary(Of FenbeRo.VariableNameAndType, FenbeRo.ISourceModelVariable)
Imports ScenarioOutputs = System.Collections.Generic.Dictionary(Of FenbeRo.ISourceModelVariable, FenbeRo.OutputDictionariesForTimeSlicesAndScenario)
Imports SheetElemsAndIReportLine = System.Collections.Generic.KeyValuePair(Of FenbeRo.MMElements, FenbeRo.IReportLine)
Imports SpreadsheetGear

Friend Class ReportCreator

    ''' <summary>
    ''' Builds the map from standard time names to variable names on the primary axis and hands it,
    ''' with the layout options, to ResultLine. _importExportColourer is passed in already created,
    ''' because VB field initialisers run before the constructor body.
    ''' </summary>
    Public Sub New(populator As SpreadsheetStructureAdder, contentsPageHandler As ContentsPageHandler, functions As SourceModelVariables, options As ModelMakerOptions, timePeriod As TimePeriod, timeCompressionFunctions As Dictionary(Of TimeCompressionFactorPair, ISourceModelVariable), primaryTimePeriod As TimePeriod)
        _ssPopulator = populator
        _contentsPageHandler = contentsPageHandler
        _functionTree = functions
        Dim standardTimeVariables = _functionTree.StandardTimeVariables(TimeAxis.Primary)
        _standardTimeFunctions = New Dictionary(Of StandardNameEnum, String)
        For Each keyValuePair In standardTimeVariables
            _standardTimeFunctions.Add(keyValuePair.Key, keyValuePair.Value.Name)
        Next

        _resultLineInserter = New ResultLine(timePeriod.NumberOfPeriods, options.FastLiveLabels, options.FastTotalsColumn,
                                             options.InputNameColumn, options.InputUnitsColumn, options.SpacingBetweenFormulae,
                                             options.FastSpacesBetweenArguments,
                                             timeCompressionFunctions, _standardTimeFunctions, options.FastBlockStructure,
                                             ModelMakerOptions.ShowPlaceholdersInPlace, getPeriodNumber(_functionTree), _functionTree, _importExportColourer)
        ' Options hold 1-based column numbers while cell indexing is zero-based, so
        ' InputNameColumn 3 becomes index 2.
        _nameColumnZeroBase = options.InputNameColumn - 1
        _constColumnZeroBase = options.ConstantsColumn - 1
        _primaryTimePeriod = primaryTimePeriod
        _calcsOnReports = ModelMakerOptions.AllowSimpleCalcsReports
        _blankLineAfterTotals = options.BlankLineAfterTotalsOnReports
    End Sub

    ''' <summary>
    ''' Prefers a variable tagged with the PeriodNumber standard name and only falls back to a
    ''' lookup by the standard node name when none is tagged, so the result can still be Nothing if
    ''' neither exists.
    ''' </summary>
    Friend Shared Function getPeriodNumber(functionTree As SourceModelVariables) As ISourceModelVariable
        Dim result = functionTree.Values.Where(Function(x) x.StandardName = StandardNameEnum.PeriodNumber).FirstOrDefault()
        If result Is Nothing Then
            result = functionTree.ItemByName(StandardNodeNames.StandardNameForNode(StandardNameEnum.PeriodNumber), False)
        End If
        Return result
    End Function

    Public Sub AddReportsToWorkBook(ByVal reportList As ReportSheets, baseTimePeriod As TimePeriod)
        addReportsOrActualsInReportFormat(reportList, baseTimePeriod, False)

        ' Colouring runs once, after every report is written, and only when both options are on.
        If ModelMakerOptions.Instance.ApplyFASTImportFormatToReports AndAlso ModelMakerOptions.Instance.FastImportColour Then
            _importExportColourer.ApplyImportColours()
        End If
    End Sub


    ''' <summary>
    ''' Returns, for each worksheet, how many reports will be written onto it (despite the variable
    ''' name). Every sheet known to _ssPopulator starts at zero so the increments below can index
    ''' it. For example, two reports that both target sheet S give S a count of 2, which later makes
    ''' each of them print its own title. Returns Nothing when no report is marked
    ''' ShowOnReportSheet, and the caller then writes nothing.
    ''' </summary>
    Private Function getNoOfSheetsPerReport(reportSheets As ReportSheets, actuals As Boolean) As Dictionary(Of WorksheetExtended, Integer)
        Dim relevantReports = reportSheets.Keys.Where(Function(x) x.ShowOnReportSheet).ToList
        If relevantReports Is Nothing OrElse relevantReports.Any = False Then
            Return Nothing
        End If
        ' In actuals mode the list is rebuilt from all uncompressed reports, without the
        ' ShowOnReportSheet filter used above.
        If actuals Then relevantReports = reportSheets.Keys.Where(Function(x) x.IsCompressed = False).ToList

        Dim noOfSheetsPerReport As Dictionary(Of WorksheetExtended, Integer) =
                New Dictionary(Of WorksheetExtended, Integer)
        For Each sheet As WorksheetExtended In _ssPopulator.Worksheets
            noOfSheetsPerReport.Add(sheet, 0)
        Next
        Dim destSheet As WorksheetExtended
        For Each tReport In relevantReports

            ' Actuals go to one input sheet per report, while normal reports may spread over
            ' several sheets (one per element set).
            If actuals Then
                destSheet = _ssPopulator.InputSheetAssociatedWithReport(tReport)
                noOfSheetsPerReport(destSheet) += 1
            Else
                Dim Sheets = _ssPopulator.SheetsAssociatedWithReport(tReport)
                If Sheets IsNot Nothing Then
                    For Each destSheet In Sheets
                        noOfSheetsPerReport(destSheet) += 1
                    Next
                End If
            End If
        Next
        Return noOfSheetsPerReport
    End Function

    Private Sub addReportsOrActualsInReportFormat(reportSheets As ReportSheets,
                                                  baseTimePeriod As TimePeriod, actuals As Boolean)


        ' A Nothing result means no report is shown on a report sheet, so the whole pass,
        ' including the sum-of-above collection, is skipped.
        Dim noOfSheetsPerReport As Dictionary(Of WorksheetExtended, Integer) = getNoOfSheetsPerReport(reportSheets, actuals)

        If noOfSheetsPerReport IsNot Nothing Then

            'first the uncompressed reports
            Dim uncompressedReports = (reportSheets.Where(Function(x) x.Key.ShowOnReportSheet AndAlso Not x.Key.IsCompressed))
            ' Rows advance on each shared sheet as reports are written, so this two-pass order
            ' puts every uncompressed report above the compressed ones on the same sheet.
            For Each entry In uncompressedReports
                insertReport(entry, actuals, baseTimePeriod, noOfSheetsPerReport)
            Next
            'then the compressed reports
            Dim compressedReports = (reportSheets.Where(Function(x) x.Key.ShowOnReportSheet AndAlso x.Key.IsCompressed))
            For Each entry In compressedReports
                insertReport(entry, actuals, baseTimePeriod, noOfSheetsPerReport)
            Next
            ' Collected only after all reports are written, so the list covers every total on
            ' every sheet; each call replaces the previous list.
            _sumOfAboveToBeCopiedAcross = _resultLineInserter.InsertSumOfAboveLinksIfNeeded()
        End If
    End Sub

    ReadOnly _ssPopulator As SpreadsheetStructureAdder
    ReadOnly _contentsPageHandler As ContentsPageHandler
    Dim _functionTree As SourceModelVariables
    Private _resultLineInserter As ResultLine
    Private _nameColumnZeroBase As Integer
    Dim _constColumnZeroBase As Integer
    Private _primaryTimePeriod As TimePeriod
    Private _blankLineAfterTotals As Boolean
    Private _standardTimeFunctions As Dictionary(Of StandardNameEnum, String)
    ''' <summary>
    ''' Stays Nothing until addReportsOrActualsInReportFormat has run with at least one shown
    ''' report.
    ''' </summary>
    Private _sumOfAboveToBeCopiedAcross As List(Of SpreadsheetGear.IRange)
    ReadOnly Friend Property SumOfAboveToBeCopiedAcross As List(Of SpreadsheetGear.IRange)
        Get
            Return _sumOfAboveToBeCopiedAcross
        End Get
    End Property

    ''' <summary>
    ''' Per-sheet running collection of the ranges a following total would sum. It is replaced with
    ''' a fresh SumOfAboveRanges at the start of each report and after each total or subtotal line.
    ''' </summary>
    Private _itemsToSum As Dictionary(Of WorksheetExtended, SumOfAboveRanges) = New Dictionary(Of WorksheetExtended, SumOfAboveRanges)()

    Private _calcsOnReports As Boolean
    ''' <summary>
    ''' Shared with ResultLine through the constructor, then used by AddReportsToWorkBook to apply
    ''' import colours at the end.
    ''' </summary>
    ReadOnly _importExportColourer As New FASTColourer
    Private Sub insertReport(reportAndWorksheets As KeyValuePair(Of IReport, Dictionary(Of MMElements, WorksheetExtended)), actuals As Boolean, baseTimePeriod As TimePeriod,
                             noOfReportsPerSheet As Dictionary(Of WorksheetExtended, Integer))
        Dim tReport As IReport = reportAndWorksheets.Key
        Dim worksheets As Dictionary(Of MMElements, WorksheetExtended) = reportAndWorksheets.Value

        ' A missing report or sheet map is treated as a caller error, whereas a report with no
        ' lines is silently skipped below.
        If tReport Is Nothing OrElse worksheets Is Nothing Then Throw New ArgumentNullException("reportAndWorksheets")

        If tReport.ReportLines Is Nothing OrElse Not tReport.ReportLines.Any Then Return
        If actuals Then
            insertOneActualsSheet(baseTimePeriod, noOfReportsPerSheet, tReport)
            Return
        End If
        insertSheetsForOneReport(tReport, worksheets, baseTimePeriod, noOfReportsPerSheet)
    End Sub

    ''' <summary>
    ''' Each dictionary entry pairs an element set with the sheet that shows the report for those
    ''' elements, so one report can be written several times.
    ''' </summary>
    Private Sub insertSheetsForOneReport(tReport As IReport, worksheets As Dictionary(Of MMElements, WorksheetExtended),
                                         baseTimePeriod As TimePeriod, noOfReportsPerSheet As Dictionary(Of WorksheetExtended, Integer))
        Dim base As String
        If worksheets Is Nothing Then Return
        ' Builds the suffix " BASE" that is stripped from titles below.
        base = " " & "base".ToUpper
        For Each sheetsAndElemsEntry In worksheets
            Dim resultSheet = sheetsAndElemsEntry.Value
            ' Reset per sheet so ranges left over from an earlier report cannot feed totals in
            ' this one.
            _itemsToSum(resultSheet) = New SumOfAboveRanges

            Dim titleCell As SpreadsheetGear.IRange
            ' A compressed report gets its own period with the same start and end as the base
            ' period but the report's TimeStep and YearEndBasis. Its first time cell must be
            ' located before the axis is written.
            If tReport.IsCompressed Then
                Dim reportTimeCompressionPair = New TimeCompressionFactorPair(_primaryTimePeriod,
                                     New TimePeriod(baseTimePeriod.StartDate, tReport.TimeStep, tReport.YearEndBasis,
                                                    baseTimePeriod.EndTimeValue), False, _standardTimeFunctions)

                insertAlternativeStartDate(tReport, reportTimeCompressionPair)
                _ssPopulator.AddTimeAxisAndHeadingsOneSheet(resultSheet, reportTimeCompressionPair)

            Else
                Dim reportTimeCompressionPair = New TimeCompressionFactorPair(_primaryTimePeriod, _primaryTimePeriod, False, _standardTimeFunctions)
                ' Uncompressed reports use the base period directly for their axis.
                _ssPopulator.AddTimeAxisAndHeadingsOneSheet(resultSheet, baseTimePeriod)
            End If
            titleCell = Nothing
            'display the title first if there are two sheets for this report
            If noOfReportsPerSheet(resultSheet) > 1 Then
                Dim compressedName As String = tReport.Title.ToUpper()
                If compressedName.EndsWith(base) Then compressedName = compressedName.Replace(base, "")
                titleCell = resultSheet.Cells(resultSheet.CurrentRowZeroBased, 0)
                titleCell.Value = compressedName
                With titleCell
                    .Font.Bold = True
                    .Font.Underline = UnderlineStyle.None
                End With
                ' Moves the current row past the title so the report lines start beneath it.
                resultSheet.SkipRows(1)
            End If
            addOneReportToSheet(tReport, sheetsAndElemsEntry.Key, resultSheet, False, titleCell)
            ' Leaves one blank row before the next report on the same sheet.
            resultSheet.SkipRows(1)
        Next
    End Sub

    ''' <summary>
    ''' Same layout steps as insertSheetsForOneReport, but for the single input sheet tied to the
    ''' report, with no element set, and with actuals passed as True.
    ''' </summary>
    Private Sub insertOneActualsSheet(baseTimePeriod As TimePeriod, noOfReportsPerSheet As Dictionary(Of WorksheetExtended, Integer), tReport As IReport)
        Dim resultSheet = _ssPopulator.InputSheetAssociatedWithReport(tReport)
        _itemsToSum(resultSheet) = New SumOfAboveRanges
        Dim titleCell As SpreadsheetGear.IRange
        If tReport.IsCompressed Then
            Dim reportTimeCompressionPair = New TimeCompressionFactorPair(_primaryTimePeriod,
                                                                          New TimePeriod(baseTimePeriod.StartDate,
                                                                                         tReport.TimeStep,
                                                                                         tReport.YearEndBasis,
                                                                                         baseTimePeriod.EndTimeValue),
                                                                                         False, _standardTimeFunctions)

            insertAlternativeStartDate(tReport, reportTimeCompressionPair)
            _ssPopulator.AddTimeAxisAndHeadingsOneSheet(resultSheet, reportTimeCompressionPair)
        Else
            Dim reportTimeCompressionPair = New TimeCompressionFactorPair(_primaryTimePeriod, _primaryTimePeriod,
                                                                          False, _standardTimeFunctions)
            _ssPopulator.AddTimeAxisAndHeadingsOneSheet(resultSheet, baseTimePeriod)
        End If
        titleCell = Nothing
        'display the title first if there are two sheets for this report
        If noOfReportsPerSheet(resultSheet) > 1 Then
            Dim compressedName As String = tReport.Title.ToUpper()
            If compressedName.EndsWith(" BASE") Then compressedName = compressedName.Replace(" BASE", "")
            titleCell = resultSheet.Cells(resultSheet.CurrentRowZeroBased, 0)
            titleCell.Value = compressedName
            With titleCell
                .Font.Bold = True
                .Font.Underline = UnderlineStyle.None
            End With
            resultSheet.SkipRows(1)
        End If
        addOneReportToSheet(tReport, Nothing, resultSheet, True, titleCell)
        resultSheet.SkipRows(1)

    End Sub


    ''' <summary>
    ''' Finds the start-date variable for the compressed report's time basis and stores its Excel
    ''' location in FirstTimeCell. Throws CalmetoReportException, naming the report title, time step
    ''' and basis, when that variable has no location on the primary axis yet.
    ''' </summary>
    Private Sub insertAlternativeStartDate(tReport As IReport, reportTimeCompressionPair As TimeCompressionFactorPair)
        Dim AlternativeStartdate = TimePeriod.GetAlternateStartDate(reportTimeCompressionPair,
                                                                    _functionTree)
        Dim startDateRange = AlternativeStartdate.GetWhereInExcel(Nothing, True, TimeAxis.Primary)
        If startDateRange Is Nothing Then _
            Throw New CalmetoReportException("Could not find the start date for " & tReport.Title & " which is a compressed report on this basis " &
                                             tReport.TimeStep & " and basis " & tReport.YearEndBasis)

        tReport.FirstTimeCell = startDateRange
    End Sub

    Private Sub addOneReportToSheet(tReport As IReport, sheetElems As MMElements, resultSheet As WorksheetExtended,
                                    actuals As Boolean,
                                    titleCell As SpreadsheetGear.IRange, Optional OneReportPerDimension As Boolean = False)
        ' With no title written, the contents page entry points at the row where the report's
        ' first line will go.
        If titleCell Is Nothing Then titleCell = resultSheet.Cells(resultSheet.CurrentRowZeroBased, 0)
        _contentsPageHandler.AddReportName(resultSheet.Parent, tReport, sheetElems, titleCell)

        ' Old Excel links are cleared so only locations from this write remain on the report.
        tReport.ClearExcelLinks()
        _itemsToSum(resultSheet) = New SumOfAboveRanges
        ' standardTime is True when the sheet's reporting time compression is not more compressed
        ' than the primary period. Only in that case are report cells recorded as calculation
        ' positions of the standard-time variables.
        Dim standardTime = Not resultSheet.TimeCompressionForReports(_primaryTimePeriod.StartDate, _primaryTimePeriod.EndTimeValue).IsMoreCompressedThan(_primaryTimePeriod)
        addOneReportToSheetRepeatForSomeDimensions(tReport, sheetElems, resultSheet, actuals, standardTime)

    End Sub

    ''' <summary>
    ''' Walks the report lines in order. Headers start a new block, variable lines are written and
    ''' collected into the running sum set, and total lines close the block. lastSumOfAboveLocation
    ''' carries the most recent total forward so ResultLine can include it when
    ''' SumOfAboveIncludesPreviousTotal is set.
    ''' </summary>
    Private Sub addOneReportToSheetRepeatForSomeDimensions(tReport As IReport, sheetElems As MMElements, resultSheet As WorksheetExtended, actuals As Boolean, standardTime As Boolean)
        Dim thisLineRange As SpreadsheetGear.IRange = Nothing
        Dim lastSumOfAboveLocation As SpreadsheetGear.IRange = Nothing

        Dim noOfBalancesInSOA As Integer
        Dim noOfPlaceholdersInSOA As Integer
        Dim noOfInputsInSOA As Integer

        For lineNumber = 0 To tReport.ReportLines.Count - 1
            Dim tReportLine As IReportLine = tReport.ReportLines(lineNumber)
            If TypeOf tReportLine Is IReportHeader Then
                Dim variable As ISourceModelVariable = Nothing
                thisLineRange = _resultLineInserter.AddHeaderLine(resultSheet, tReportLine)
                ' The header becomes the boundary that a later sum-of-above sums down from.
                _itemsToSum(resultSheet).LastHeader = New RangeAndIsConstant(thisLineRange, True)
            Else
                ' Looked up by the name without negation, with the flag False. Calls below use the
                ' flag True for the standard-time counterpart of the same name.
                Dim variable As ISourceModelVariable = _functionTree.Item(New VariableNameAndType(tReportLine.UnNegatedName, False, TimeAxis.Primary))
                If variable.HasDimensions Then
                    ' Only combinations where one element set contains all of the other are
                    ' written, so each sheet shows just the rows that belong to its elements. A
                    ' variable with no such combination produces no rows on that sheet.
                    For Each elements In variable.Dimensions.AllCombinations.Where(Function(z) z.ContainsAll(sheetElems) OrElse sheetElems.ContainsAll(z))
                        If actuals Then Throw New NotImplementedException
                        ' Here the sign is switched only when the line also has a switch-sign
                        ' line; the undimensioned branch below uses SwitchSignForReport alone.
                        thisLineRange = _resultLineInserter.AddResultLine(resultSheet, variable, tReportLine,
                                                                          tReportLine.SumOfAboveIncludesPreviousTotal, elements,
                                                                          tReportLine.SwitchSignForReport AndAlso tReportLine.HasSwitchSignLine,
                                                                          _nameColumnZeroBase, _constColumnZeroBase, lastSumOfAboveLocation,
                                                                          _itemsToSum(resultSheet),
                                                                          allItemsAreBalancesPlaceholdersOrInputs(noOfBalancesInSOA,
                                                                                                                  noOfPlaceholdersInSOA,
                                                                                                                  noOfInputsInSOA, _itemsToSum(resultSheet)), _primaryTimePeriod,
                                                                          tReport, _blankLineAfterTotals)

                        ' A total closes the current block: later totals point back to it, and the
                        ' collection and balance count start again.
                        If tReportLine.IsSumOfAbove OrElse tReportLine.SubTotalNotSumOfAbove Then
                            lastSumOfAboveLocation = thisLineRange
                            _itemsToSum(resultSheet) = New SumOfAboveRanges 'the first item in the list of items to sum 
                            noOfBalancesInSOA = 0
                        End If

                        ' The report cell becomes the calculation position only when the variable
                        ' has no Excel location yet for these elements. Unlike the undimensioned
                        ' branch, this condition does not consult _calcsOnReports.
                        If standardTime AndAlso tReportLine.PutCalcOnReport AndAlso _
                            variable.GetWhereInExcel(elements, False) Is Nothing Then
                            storeOrUpdate(_functionTree.Item(New VariableNameAndType(variable.Name, True,
                                                                                     TimeAxis.Primary)),
                                          thisLineRange,
                                          elements)

                        End If
                        If tReportLine.IsSumOfAbove Then
                            'we have a 'sumOfAbove' line calculation on the report lines to the most recent header or 'sumOfAbove'
                            'see we also want a calculation on the standard time line 
                            If standardTime Then storeOrUpdate(_functionTree.Item(
                            New VariableNameAndType(variable.Name, True, TimeAxis.Primary)), thisLineRange, elements)
                        Else
                            ' A SubTotalNotSumOfAbove line reaches this point after the reset
                            ' above, so it becomes the first item of the next block; a
                            ' sum-of-above line is never added itself.
                            _itemsToSum(resultSheet).Add(New RangeAndIsConstant(thisLineRange, variable.IsConstant))
                            ' Balances are counted so allItemsAreBalancesPlaceholdersOrInputs can
                            ' tell ResultLine whether every summed item is of that kind.
                            If variable.IsBalance OrElse variable.IsBalanceButNotCorkscrew Then
                                noOfBalancesInSOA += 1
                            End If

                        End If

                    Next
                Else
                    ' Same sequence as the dimensioned branch but for a single row with no element
                    ' set.
                    If actuals Then Throw New NotImplementedException
                    thisLineRange = _resultLineInserter.AddResultLine(resultSheet, variable, tReportLine,
                                                                      tReportLine.SumOfAboveIncludesPreviousTotal, Nothing,
                                                                      tReportLine.SwitchSignForReport, _nameColumnZeroBase,
                                                                      _constColumnZeroBase, lastSumOfAboveLocation, _itemsToSum(resultSheet),
                                                                             allItemsAreBalancesPlaceholdersOrInputs(noOfBalancesInSOA,
                                                                                                        noOfPlaceholdersInSOA,
                                                                                                        noOfInputsInSOA, _itemsToSum(resultSheet)), _primaryTimePeriod, tReport, _blankLineAfterTotals)

                    If tReportLine.IsSumOfAbove OrElse tReportLine.SubTotalNotSumOfAbove Then
                        lastSumOfAboveLocation = thisLineRange
                        _itemsToSum(resultSheet) = New SumOfAboveRanges
                        noOfBalancesInSOA = 0
                    End If

                    ' In this branch the calculation position is recorded only when simple
                    ' calculations on reports are allowed.
                    If standardTime AndAlso _calcsOnReports AndAlso tReportLine.PutCalcOnReport AndAlso _
                        variable.GetWhereInExcel(Nothing, False) Is Nothing Then
                        storeOrUpdate(_functionTree.Item(New VariableNameAndType(variable.Name, True, TimeAxis.Primary)),
                                      thisLineRange, Nothing)

                    End If
                    If tReportLine.IsSumOfAbove Then
                        'we have a 'sumOfAbove' line calculation on the report lines to the most recent header or 'sumOfAbove'
                        'see we also want a calculation on the standard time line 
                        If standardTime Then storeOrUpdate(_functionTree.Item(
                            New VariableNameAndType(variable.Name, True, TimeAxis.Primary)), thisLineRange,
                                                           Nothing)

                    Else
                        _itemsToSum(resultSheet).Add(New RangeAndIsConstant(thisLineRange, variable.IsConstant))
                        If variable.IsBalance OrElse variable.IsBalanceButNotCorkscrew Then
                            noOfBalancesInSOA += 1
                        End If
                    End If
                End If


            End If
        Next
    End Sub


    ''' <summary>
    ''' True only when there is at least one balance and the counted balances, inputs and
    ''' placeholders together equal the number of ranges being summed. For example, 2 balances with
    ''' 2 summed ranges gives True, 2 balances with 3 ranges gives False, and 0 balances always
    ''' gives False.
    ''' </summary>
    Private Shared Function allItemsAreBalancesPlaceholdersOrInputs(noOfBalances As Integer, noOfPlaceholders As Integer,
                                                                    noOfInputs As Integer,
                                                                    itemsBeingSummed As List(Of RangeAndIsConstant)) As Boolean
        If noOfBalances = 0 Then Return False
        Dim totalNo = noOfBalances + noOfInputs + noOfPlaceholders
        If totalNo = 0 Then Return False
        Return totalNo = itemsBeingSummed.Count
    End Function

    ''' <summary>
    ''' Creates the variable's primary-axis Excel position for these elements on first use and moves
    ''' it on later calls, so the last report cell written wins.
    ''' </summary>
    Private Sub storeOrUpdate(varToUpdate As ISourceModelVariable, location As SpreadsheetGear.IRange, elems As MMElements)
        If varToUpdate.GetWhereInExcel(elems, False, TimeAxis.Primary) Is Nothing Then
            varToUpdate.InitialisePositionInExcel(location, elems, TimeAxis.Primary)
        Else
            varToUpdate.UpdateWhereInExcel(location, elems, TimeAxis.Primary)
        End If
    End Sub


    ''' <summary>
    ''' Gathers the distinct dimensions, by name, used by the non-header lines; when two lines share
    ''' a dimension name, the first one found is kept. With alternativesOnly set, only
    ''' Alternatives-type dimensions count. Returns Nothing rather than an empty set when there are
    ''' none.
    ''' </summary>
    Public Shared Function unionOfDimensions(reportLines As IList(Of IReportLine), fnTree As SourceModelVariables, alternativesOnly As Boolean) As MMDimensions
        Dim result = New MMDimensions
        Dim realReportDims As ISourceModelVariable
        For Each line In reportLines.Where(Function(x) Not TypeOf x Is IReportHeader)
            realReportDims = fnTree.Item(New VariableNameAndType(line.UnNegatedName, False, TimeAxis.Primary))
            If realReportDims.HasDimensions Then
                For Each dim1 In realReportDims.Dimensions
                    If dim1.AlternativesOrSegments = SubscriptTreatmentType.Alternatives OrElse Not alternativesOnly Then
                        If Not result.Contains(dim1.Name) Then result.Add(dim1)
                    End If
                Next
            End If
        Next
        If result.Count = 0 Then Return Nothing
        Return result
    End Function
End Class
