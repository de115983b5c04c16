''' <summary>
''' Builds time-axis headers for a workbook's sheets and fills them with cross-references to shared
''' time variables. The constructor fixes the per-axis column counts, time row, first time column,
''' spacing flag and time function names, and passes them unchanged into every SheetHeader it
''' creates. AddTimeAxisAndHeadings makes one header per sheet, keyed by the sheet's full name.
''' AddPointersInHeader then walks the time-axis sheets by type: non-constant variables go to input
''' and calculation sheets, constant variables to table sheets, and the report variable sets to
''' results sheets.
''' </summary>
Friend Class TimeStructure

    Private _myBook As IWorkbookExtended
    ''' <summary>
    ''' Column count per time axis. When AllAxesSameNumberOfColumns is set, every axis gets the
    ''' largest count: primary 40 periods and secondary 10 give both axes 40.
    ''' </summary>
    Private _numberOfPeriods As Dictionary(Of TimeAxis, Integer)
    Private _timeDetails As Dictionary(Of TimeAxis, TimePeriod)
    Private _timeRow As Integer
    Private _firstTimeColumn As Integer
    Private _FASTSpacesBetweenArguments As Boolean
    Private _standardTimeFunctions As Dictionary(Of StandardNameEnum, String)

    Public Sub New(ByVal Book As IWorkbookExtended,
                   timeDetails As Dictionary(Of TimeAxis, TimePeriod),
                   timeRow As Integer,
                   firstTimeColumn As Integer,
                   FASTSpacesBetweenArguments As Boolean,
                   AllAxesSameNumberOfColumns As Boolean,
                   timeFunctionNames As Dictionary(Of StandardNameEnum, String))

        _myBook = Book
        _numberOfPeriods = New Dictionary(Of TimeAxis, Integer)
        If AllAxesSameNumberOfColumns Then
            ' Starting at Integer.MinValue lets any real period count win. With an empty
            ' timeDetails the second loop adds nothing, so this start value never reaches the
            ' dictionary.
            Dim numberOfColumns As Integer = Integer.MinValue
            For Each kvp As KeyValuePair(Of TimeAxis, TimePeriod) In timeDetails
                If kvp.Value.NumberOfPeriods > numberOfColumns Then
                    numberOfColumns = kvp.Value.NumberOfPeriods
                End If
            Next
            For Each kvp As KeyValuePair(Of TimeAxis, TimePeriod) In timeDetails
                _numberOfPeriods.Add(kvp.Key, numberOfColumns)
            Next
        Else
            For Each kvp As KeyValuePair(Of TimeAxis, TimePeriod) In timeDetails
                _numberOfPeriods.Add(kvp.Key, kvp.Value.NumberOfPeriods)
            Next
        End If
        _timeDetails = timeDetails
        _timeRow = timeRow
        _firstTimeColumn = firstTimeColumn
        _FASTSpacesBetweenArguments = FASTSpacesBetweenArguments
        _standardTimeFunctions = timeFunctionNames

    End Sub

    Public Sub AddPointersInHeader(primaryHeaderVars As List(Of ISourceModelVariable),
                                   secondaryHeaderVars As List(Of ISourceModelVariable),
                                   reportHeaderVars As Dictionary(Of TimeCompressionFactorPair, IEnumerable(Of ISourceModelVariable)),
                                   primaryPeriod As TimePeriod,
                                   allInputsConstant As Boolean)
        ' add formulas to points to allocate to the various sheets

        ' Sep 2018: IMPORTANT:
        ' if allInputs are Constants: only report sheets are changed (this will include results sheets).
        ' Don't change the inputSheet, as this will force regeneration of the time structure for all sheets impacting this one.

        If primaryHeaderVars Is Nothing OrElse primaryHeaderVars.Count = 0 Then
            Exit Sub
        End If

        ' Workbook events are turned off only while screen updating is on, so the cell writes
        ' below do not fire event handlers. They are turned back on at the end.
        If Globals.ScreenUpdating Then
            _myBook.EnableEvents = False
        End If

        Dim reportHeader As IEnumerable(Of ISourceModelVariable) = reportHeaderVars(New TimeCompressionFactorPair(primaryPeriod, primaryPeriod, True, _standardTimeFunctions))
        reportHeader = From x In reportHeader Order By x.YCoordinate ' don't try to get key vars in a row of their own.
        Dim nonConstantsPrimary As List(Of ISourceModelVariable) = (From x In primaryHeaderVars Where x.IsConstant = False).ToList
        ' Stays Nothing when no secondary list is given. It is read only for sheets on the
        ' secondary axis.
        Dim nonConstantsSecondary As List(Of ISourceModelVariable) = secondaryHeaderVars?.Where(Function(x) x.IsConstant = False).ToList

        Dim constantsPrimary As List(Of ISourceModelVariable) = (From x In primaryHeaderVars Where x.IsConstant).ToList

        ' Only sheets flagged as needing a time axis are touched. Other sheet types fall through
        ' the Select without any change.
        For Each sh As WorksheetExtended In _myBook.WorksheetsExtended
            If sh.NeedsTimeAxis = False Then Continue For
            Select Case sh.Type
                Case MMSheetType.InputSheet, MMSheetType.CalculationSheet
                    If allInputsConstant Then Continue For
                    Me.addHeaderToInputOrCalcSheet(sh, nonConstantsPrimary, nonConstantsSecondary)
                Case MMSheetType.CalculationSheetTable, MMSheetType.InputSheetTable
                    ' Table sheets receive only the constant variables, unlike input and
                    ' calculation sheets, which get the non-constant ones.
                    Me.addHeaderToTableSheet(sh, constantsPrimary)
                Case MMSheetType.ResultsSheet
                    ' The primary period passed here comes from _timeDetails, not from the
                    ' primaryPeriod argument of this method.
                    Me.addPointersInHeaderReport(sh, reportHeaderVars, _timeDetails(TimeAxis.Primary))
            End Select
        Next

        If Globals.ScreenUpdating Then
            _myBook.EnableEvents = True
        End If

    End Sub


    ''' <summary>
    ''' Places one constant variable per row, starting at the option values rather than this
    ''' instance's fields. Cells takes zero-based indices: with TimeRow 5 and FirstTimeColumn 4,
    ''' variable 0 goes to Cells(4, 3) and variable 1 to Cells(5, 3). Formulas are written only on
    ''' calculation table sheets, so input table sheets are left unchanged.
    ''' </summary>
    Private Sub addHeaderToTableSheet(tSheet As WorksheetExtended, primaryHeaderVars As List(Of ISourceModelVariable))

        ' contains constants only

        For i As Integer = 0 To primaryHeaderVars.Count - 1
            Dim row As Integer = ModelMakerOptions.Instance.TimeRow + i - 1
            Dim column As Integer = ModelMakerOptions.Instance.FirstTimeColumn - 1
            Dim cell As SpreadsheetGear.IRange = tSheet.Cells(row, column)
            Dim var As ISourceModelVariable = primaryHeaderVars(i)
            If tSheet.Type = MMSheetType.CalculationSheetTable Then
                ' insert dimension lines in column before formla defining first time period. hence we need to insert 1 column prior to the formula defining the time column
                Dim primaryTimeDimension As MMDimensions = tSheet.AssociatedTopLevelGroup?.DimensionsAcross
                ' A formula is written only when the sheet's top-level group has a non-empty
                ' across dimension and the variable is dimensioned by it.
                If primaryTimeDimension Is Nothing OrElse primaryTimeDimension.Any = False OrElse var.HasDimensions = False OrElse var.Dimensions.Contains(primaryTimeDimension) = False Then
                    ' do nothing
                Else
                    ' Writes one formula per element combination, each pointing at the
                    ' workbook-level address of the variable's location for that element. Each
                    ' step moves one column to the right.
                    For Each el As MMElements In primaryTimeDimension.AllCombinations
                        cell.Formula = "= " & ExcelLocationHelper.WorkbookLevelAddress(var.GetWhereInExcel(el, True, TimeAxis.Main), cell, True, var.IsConstant)
                        cell = cell.Offset(0, 1)
                    Next
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Chooses the variable set by building a TimeCompressionFactorPair key. If the sheet's report
    ''' compression is coarser than the primary period, the key pairs primary with that compression
    ''' and the variables keep dictionary order. Otherwise the key pairs primary with itself and the
    ''' variables are sorted by YCoordinate. A key that is absent from headerVars makes the indexer
    ''' throw KeyNotFoundException.
    ''' </summary>
    Private Sub addPointersInHeaderReport(tSheet As WorksheetExtended, headerVars As Dictionary(Of TimeCompressionFactorPair, IEnumerable(Of ISourceModelVariable)), primaryPeriod As TimePeriod)

        If headerVars Is Nothing OrElse headerVars.Count = 0 Then
            Exit Sub
        End If

        ' The cross-refs go onto the sheet's existing header, so a results sheet without one is
        ' skipped.
        If tSheet.Header Is Nothing Then Exit Sub
        Dim tPair As TimeCompressionFactorPair
        If tSheet.TimeCompressionForReports(_timeDetails(TimeAxis.Primary)).IsMoreCompressedThan(_timeDetails(TimeAxis.Primary)) Then
            tPair = New TimeCompressionFactorPair(primaryPeriod, tSheet.TimeCompressionForReports(primaryPeriod.StartDate, primaryPeriod.EndTimeValue), True, _standardTimeFunctions)
            addHeaderCrossRefsToReport(tSheet, headerVars(tPair))
        Else
            tPair = New TimeCompressionFactorPair(primaryPeriod, primaryPeriod, True, _standardTimeFunctions)
            Dim primaryVars As IOrderedEnumerable(Of ISourceModelVariable) = From x In headerVars(tPair) Order By x.YCoordinate
            addHeaderCrossRefsToReport(tSheet, primaryVars)
        End If
    End Sub

    Private Shared Sub addHeaderCrossRefsToReport(tSheet As WorksheetExtended, newHeaders As IEnumerable(Of ISourceModelVariable))

        For Each var As ISourceModelVariable In newHeaders
            ' Passes True here, while input and calculation sheets pass False for the same
            ' argument.
            tSheet.Header.AddCrossRefInHeader(var, True)
        Next

    End Sub


    ''' <summary>
    ''' Builds a fresh header and attaches it to the sheet before any cross-refs are added. An
    ''' unknown axis therefore throws after the empty header is already attached.
    ''' </summary>
    Private Sub addHeaderToInputOrCalcSheet(tSheet As WorksheetExtended, primaryHeaderVars As List(Of ISourceModelVariable), secondaryHeaderVars As List(Of ISourceModelVariable))
        Dim tHeading As SheetHeader = New SheetHeader(_timeRow, _firstTimeColumn, _FASTSpacesBetweenArguments, _numberOfPeriods, tSheet)
        tSheet.AddHeader(tHeading)
        Dim var As ISourceModelVariable
        Select Case tSheet.TimeAxis
            Case TimeAxis.Primary
                For i As Integer = 0 To primaryHeaderVars.Count - 1
                    var = primaryHeaderVars(i)
                    tHeading.AddCrossRefInHeader(var, False)
                Next
            Case TimeAxis.Secondary
                For i As Integer = 0 To secondaryHeaderVars.Count - 1
                    var = secondaryHeaderVars(i)
                    tHeading.AddCrossRefInHeader(var, False)
                Next
            Case Else
                Throw New InvalidOperationException("unknown timeline " & tSheet.TimeAxis.ToString)
        End Select

    End Sub

    Public Function AddTimeAxisAndHeadingsOneSheet(whichSheet As WorksheetExtended, timeCompressionFactorPair As TimeCompressionFactorPair) As SheetHeader

        If whichSheet.Type = MMSheetType.composite Then
            Return Nothing
        End If

        ' Composite sheets get Nothing. Every other sheet gets a new header with the shared
        ' settings and the given compression pair. The header is returned without being attached
        ' through AddHeader.
        Dim returnValue As New SheetHeader(_timeRow, _firstTimeColumn, _FASTSpacesBetweenArguments, _numberOfPeriods, timeCompressionFactorPair, whichSheet)
        Return returnValue

    End Function

    Public Function AddTimeAxisAndHeadingsOneSheet(whichSheet As WorksheetExtended) As SheetHeader

        If whichSheet.Type = MMSheetType.composite Then
            Return Nothing
        End If

        ' Same as the overload above, but with no compression pair.
        Dim returnValue As New SheetHeader(_timeRow, _firstTimeColumn, _FASTSpacesBetweenArguments, _numberOfPeriods, Nothing, whichSheet)
        Return returnValue

    End Function

    Public Function AddTimeAxisAndHeadings() As Dictionary(Of String, SheetHeader)

        Dim returnvalue As New Dictionary(Of String, SheetHeader)

        For Each tSheet As WorksheetExtended In _myBook.WorksheetsExtended

            Dim tHeader As SheetHeader = AddTimeAxisAndHeadingsOneSheet(tSheet)
            ' Keys are sheet full names, so a duplicate name makes Add throw ArgumentException.
            ' Composite sheets are stored with a Nothing header.
            returnvalue.Add(tSheet.FullName, tHeader)

        Next

        Return returnvalue

    End Function

End Class
