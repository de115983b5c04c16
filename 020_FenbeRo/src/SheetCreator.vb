' Builds the calculation-sheet layer of a generated workbook and reports which sheet serves which
' group. CreateInputAndCalcSheets sets up input links first, then adds duplicated time sheets if
' that option is on, then adds calculation sheets chosen by the layout option. It merges each
' sheet's name, axis and element combination into one map to its MMGroup. In the per-group layout,
' each top-level group gets one sheet per element combination it repeats over, and the sheets
' generated for the groups named "Calculations" and "Calculations Table" then replace the existing
' sheets of those names. The single-sheet layout reuses the existing "Calculations" sheet and adds
' nothing to the map. Report sheets are built separately through CreateReportSheets.
Imports SpreadsheetGear

Public Class SheetCreator
    ReadOnly _ssbook As SpreadsheetStructureAdder
    ReadOnly _myOptions As ModelMakerOptions
    ReadOnly _myGroups As MMGroups
    ReadOnly _myReports As ICollection(Of IReport)
    ''' <summary>
    ''' Time period for each axis, handed unchanged to the time-sheet builder.
    ''' </summary>
    ReadOnly _timeLines As Dictionary(Of TimeAxis, TimePeriod)
    Public Sub New(Book As SpreadsheetStructureAdder, Options As ModelMakerOptions, Groups As MMGroups, Reports As ICollection(Of IReport), timeLines As Dictionary(Of TimeAxis, TimePeriod))
        _ssbook = Book
        _myOptions = Options
        _myGroups = Groups
        _myReports = Reports
        _timeLines = timeLines
    End Sub

    ''' <summary>
    ''' Creates the input and calculation sheets
    ''' </summary>
    ''' <returns>Returns a dictionary that maps calculation sheet names and axes to their respective group.</returns>
    Public Function CreateInputAndCalcSheets(numberOfPeriods As Dictionary(Of TimeAxis, Int32), noOfInputCases As Int32, noOfInputScenarios As Int32) As Dictionary(Of SheetNameAxisElements, MMGroup)

        ' Entries from up to two builders land in one dictionary, and Add throws ArgumentException
        ' on an equal key, so name, axis and elements together must stay unique across the time
        ' and calculation sheets.
        Dim calcSheets = New Dictionary(Of SheetNameAxisElements, MMGroup)

        InputSheetCreator.InputSheetLinks(_ssbook, _myOptions, noOfInputCases, noOfInputScenarios)
        ' DuplicateTimeSheets is a shared option, read from the type rather than from _myOptions.
        ' When it is off, no time-sheet entries reach the map.
        If ModelMakerOptions.DuplicateTimeSheets Then
            For Each tKvp In createTimeSheets(numberOfPeriods, _timeLines)
                calcSheets.Add(tKvp.Key, tKvp.Value)
            Next
        End If
        For Each tKvp In createCalcSheetsExcludingTime(_myOptions.CalcSheetLayout)
            calcSheets.Add(tKvp.Key, tKvp.Value)
        Next

        Return calcSheets
    End Function

    ''' <summary>
    ''' Builds the report pages from _myReports. reportsAtStart is passed through to
    ''' ReportSheetCreator unchanged, and the links it produces are returned.
    ''' </summary>
    Public Function CreateReportSheets(functionTree As SourceModelVariables, reportsAtStart As Boolean) As ReportSheets

        ' create a page for each report
        Return (New ReportSheetCreator(_myReports, functionTree, _myOptions, _ssbook, reportsAtStart)).ReportSheetLinks

    End Function

    ''' <summary>
    ''' Selects the builder for the calculation sheets. Any LayoutOption other than the two handled
    ''' values throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Function createCalcSheetsExcludingTime(calcSheetLayout As LayoutOption) As Dictionary(Of SheetNameAxisElements, MMGroup)
        ' then create the calculation page
        Select Case calcSheetLayout
            Case LayoutOption.OneSheet
                Return createSingleCalcSheet()

            Case LayoutOption.OneSheetPerGroup
                Return createOneSheetPerGroup()

            Case Else
                Throw New ArgumentOutOfRangeException()
        End Select
    End Function


    ''' <summary>
    ''' Walks top-level groups in PositionInParent order, so sheets are added in that order, one per
    ''' element combination in SheetRepeatsForElemsOf. A Nothing key from newSheetAxisGroup means
    ''' the group gets no sheet here, and it is skipped.
    ''' </summary>
    Private Function createOneSheetPerGroup() As Dictionary(Of SheetNameAxisElements, MMGroup)
        Dim sheetsAndAxes = New Dictionary(Of SheetNameAxisElements, MMGroup)

        ' Generated tab names of the sheets that will take over the fixed names "Calculations" and
        ' "Calculations Table". An empty value means no such group produced a sheet, and no rename
        ' happens.
        Dim renamedSheetForTimeAxis = ""
        Dim renamedSheetForTableAxis = ""

        For Each tGroup In _myGroups.TopLevelGroups.OrderBy(Function(x) x.PositionInParent)
            Dim axis = tGroup.GroupXAxisType
            For Each ss In tGroup.SheetRepeatsForElemsOf.AllCombinations
                Select Case axis
                    Case SheetXAxisType.Table
                        Dim tSheetAndAxis = newSheetAxisGroup(tGroup, ss)
                        If tSheetAndAxis.Key Is Nothing Then          ' if the group is the inputs page then no 'sheet links required'
                            Continue For
                        End If
                        ' If this group repeats over several combinations, each pass overwrites
                        ' the stored name, so only the last combination's sheet is renamed.
                        If tGroup.Name = "Calculations Table" Then
                            renamedSheetForTableAxis = tSheetAndAxis.Key.NameOnTab
                        End If
                        sheetsAndAxes.Add(tSheetAndAxis.Key, tSheetAndAxis.Value)
                    Case SheetXAxisType.Time
                        Dim tSheetAndAxis = newSheetAxisGroup(tGroup, ss)
                        If tSheetAndAxis.Key Is Nothing Then          ' if the group is the inputs page then no 'sheet links required'
                            Continue For
                        End If
                        If tGroup.Name = "Calculations" Then
                            renamedSheetForTimeAxis = tSheetAndAxis.Key.NameOnTab
                        End If
                        sheetsAndAxes.Add(tSheetAndAxis.Key, tSheetAndAxis.Value)
                    Case Else
                        Throw New InvalidOperationException()
                End Select
            Next

        Next

        ' The fixed-name sheets are removed before renaming, so the renames below don't collide
        ' with them.
        _ssbook.Worksheets.Remove("Calculations")
        If _ssbook.ContainsSheet("Calculations Table") Then
            _ssbook.Worksheets.Remove("Calculations Table")
        End If

        If Not String.IsNullOrEmpty(renamedSheetForTimeAxis) Then
            ' Renaming uses the underlying workbook, looked up by the generated tab name. The
            ' sheet's key is renamed with it, keeping its axis, elements and group.
            _ssbook.Workbook.UnderlyingBook.Worksheets(renamedSheetForTimeAxis).Name = "Calculations"
            ' SheetNameAxisElements holds the tab name, so the entry must be re-keyed: a new key
            ' with the fixed name keeps the old axis, elements and group, and then the old key is
            ' dropped.
            Dim oldKey = sheetsAndAxes.Keys.First(Function(x) x.NameOnTab = renamedSheetForTimeAxis)
            sheetsAndAxes.Add(New SheetNameAxisElements("Calculations", oldKey.Axis, oldKey.Elements), sheetsAndAxes(oldKey))
            sheetsAndAxes.Remove(oldKey)
        End If
        If Not String.IsNullOrEmpty(renamedSheetForTableAxis) Then
            _ssbook.Workbook.UnderlyingBook.Worksheets(renamedSheetForTableAxis).Name = "Calculations Table"
            Dim oldKey = sheetsAndAxes.Keys.First(Function(x) x.NameOnTab = renamedSheetForTableAxis)
            sheetsAndAxes.Add(New SheetNameAxisElements("Calculations Table", oldKey.Axis, oldKey.Elements), sheetsAndAxes(oldKey))
            sheetsAndAxes.Remove(oldKey)
        End If

        Return sheetsAndAxes
    End Function

    ''' <summary>
    ''' Dispatches on the group's x-axis type. Each branch may add a worksheet to the book as a side
    ''' effect, and any other axis type throws.
    ''' </summary>
    Private Function newSheetAxisGroup(tGroup As MMGroup, elemComb As MMElements) As KeyValuePair(Of SheetNameAxisElements, MMGroup)
        Select Case tGroup.GroupXAxisType
            Case SheetXAxisType.Table
                Return newSheetAxisGroupTableSheet(tGroup, elemComb)
            Case SheetXAxisType.Time
                Return newSheetAxisGroupTimeBasedSheet(tGroup, elemComb)
            Case Else
                Throw New InvalidOperationException()
        End Select
    End Function

    ''' <summary>
    ''' Adds a table-layout sheet for one element combination. The sheet has no time axis
    ''' (TimeAxis.Unknown) and gets the group's across-dimension combinations as headings. The key
    ''' uses the name the book gave the sheet, which need not match the group name.
    ''' </summary>
    Private Function newSheetAxisGroupTableSheet(tGroup As MMGroup, elemComb As MMElements) As KeyValuePair(Of SheetNameAxisElements, MMGroup)

        Dim addedSheet As WorksheetExtended
        addedSheet = _ssbook.AddSheet(MMSheetType.CalculationSheetTable, tGroup, elemComb)
        addedSheet.TimeAxis = TimeAxis.Unknown
        addedSheet.Elements = elemComb

        ' add the dimensions across at the top of each column
        InsertDimensionsAcross(addedSheet, _myOptions.FirstInputFunctionRow - 1, _myOptions.FirstTimeColumn - 1, tGroup.DimensionsAcross)
        Return New KeyValuePair(Of SheetNameAxisElements, MMGroup)(New SheetNameAxisElements(addedSheet.Name, addedSheet.TimeAxis, elemComb), tGroup)
    End Function

    ''' <summary>
    ''' Writes the text of each across-dimension combination into consecutive cells going right from
    ''' the zero-based (row, col). Example: with col 4 and three combinations, headings land in
    ''' columns 4, 5 and 6. Returns only the first cell, not the written span; with no combinations
    ''' nothing is written.
    ''' </summary>
    Friend Shared Function InsertDimensionsAcross(addedSheet As WorksheetExtended, row As Int32, col As Int32, dimensionsAcross As MMDimensions) As IRange
        Dim startRange = addedSheet.Cells(row, col)
        Dim newRange = startRange

        For Each tComb In dimensionsAcross.AllCombinations
            newRange.Formula = tComb.ToString
            newRange = newRange.Offset(0, 1)
        Next

        Return startRange
    End Function

    ''' <summary>
    ''' A calculation sheet is made only when the group's top ancestor is neither the time group nor
    ''' the inputs group, and it takes the group's own TimeAxis. Otherwise an empty pair, with
    ''' Nothing as both key and value, tells the caller to skip.
    ''' </summary>
    Private Function newSheetAxisGroupTimeBasedSheet(tGroup As MMGroup, elemComb As MMElements) As KeyValuePair(Of SheetNameAxisElements, MMGroup)
        Dim ultimateAncestor = tGroup.UltimateParent

        Dim addedSheet As WorksheetExtended
        Dim namesLink As SheetNameAxisElements
        If Not ultimateAncestor.IsTimeGroup AndAlso Not ultimateAncestor.IsInputsGroup Then
            addedSheet = _ssbook.AddSheet(MMSheetType.CalculationSheet, tGroup, elemComb)
            addedSheet.TimeAxis = tGroup.TimeAxis
            addedSheet.Elements = elemComb

            namesLink = New SheetNameAxisElements(addedSheet.Name, addedSheet.TimeAxis, elemComb)
            Return New KeyValuePair(Of SheetNameAxisElements, MMGroup)(namesLink, tGroup)
        Else
            Return New KeyValuePair(Of SheetNameAxisElements, MMGroup)(Nothing, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Any table-axis group aborts the build before the sheet is touched, because this layout has
    ''' only the one "Calculations" sheet. That sheet is then marked as a calculation sheet on the
    ''' primary axis. The caller's result then holds only time-sheet entries, if any.
    ''' </summary>
    Private Function createSingleCalcSheet() As Dictionary(Of SheetNameAxisElements, MMGroup)
        ' this function sets up the single calc sheet and returns an empty dictionary

        For Each tGroup In _myGroups
            If tGroup.GroupXAxisType = SheetXAxisType.Table Then
                Throw New InvalidOperationException("The section '" & tGroup.Name & "' uses a table axis, which the single-calculation-sheet layout cannot place. Use the one-sheet-per-group layout instead.")
            End If
        Next

        ' The sheet is looked up by name, so a "Calculations" sheet must already exist in the
        ' book.
        Dim pSht = _ssbook.Worksheets()("Calculations")
        pSht.Type = MMSheetType.CalculationSheet
        pSht.TimeAxis = TimeAxis.Primary

        Return New Dictionary(Of SheetNameAxisElements, MMGroup)
    End Function

    Private Function createTimeSheets(numberOfPeriods As Dictionary(Of TimeAxis, Int32), timeLines As Dictionary(Of TimeAxis, TimePeriod)) As Dictionary(Of SheetNameAxisElements, MMGroup)
        ' create a page for each time line
        Return TimeSheetCreator.TimeSheetLinks(_myGroups, _ssbook, numberOfPeriods, timeLines)
    End Function

End Class
