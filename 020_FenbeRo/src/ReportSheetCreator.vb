'Deals with how reports are sheeted (format/sheet dimensions, units etc)
''' <summary>Creates the sheet structure of the Reports in the Spreadsheet.</summary>
Friend Class ReportSheetCreator

    ''' <summary>
    ''' Reports are processed in this collection's order, and any report titled exactly "Dashboard"
    ''' gets no sheet.
    ''' </summary>
    Private ReadOnly _myReports As ICollection(Of IReport)
    Private ReadOnly functionTree As SourceModelVariables
    Private ReadOnly _myOptions As ModelMakerOptions
    Private ReadOnly _ssBook As SpreadsheetStructureAdder
    Private ReadOnly reportsAtStart As Boolean
    ''' <summary>
    ''' Reset to False at the start of each layout pass. It is set True when a generated sheet is
    ''' named "Results", which keeps that name from being removed at the end of the pass.
    ''' </summary>
    Private _preserveTemplateSheet As Boolean = False

    ''' <summary>
    ''' Only stores references. No sheets are created until ReportSheetLinks runs.
    ''' </summary>
    Public Sub New(ByVal myReports As ICollection(Of IReport), ByVal functionTree As SourceModelVariables, ByVal options As ModelMakerOptions,
                   ByVal sourceBook As SpreadsheetStructureAdder, ByVal reportsAtStart As Boolean)
        _myReports = myReports
        Me.functionTree = functionTree
        _myOptions = options
        _ssBook = sourceBook
        Me.reportsAtStart = reportsAtStart
    End Sub
    ''' <summary>
    ''' Creates the structure of the Report sheets - defines colums etc
    ''' </summary>
    ''' <returns>A dictionary of report sheets</returns>
    ''' <remarks></remarks>
    Public Function ReportSheetLinks() As ReportSheets
        ' Steps run in this order: create all sheets, optionally move them to the front, then drop
        ' the "Results Table" sheet if it is not needed.
        Dim returnSheets As ReportSheets
        ' Any layout other than OneSheet gets one sheet per report.
        Select Case _myOptions.ResultSheetLayout
            Case LayoutOption.OneSheet
                returnSheets = reportSheetLinksOneSheetAllReports()
            Case Else
                returnSheets = reportSheetLinksOneSheetPerReport()
        End Select

        ' Moving happens only after every sheet exists, so the moved sheets keep the dictionary's
        ' order.
        If reportsAtStart Then
            moveReportSheetsToStart(_ssBook, returnSheets)
        End If

        ' The keys exclude Dashboard reports, because those were never added.
        deleteReportTableSheetIfNotNeeded(_ssBook, returnSheets.Keys.ToList)

        Return returnSheets

    End Function

    ''' <summary>
    ''' "Results Table" survives only when some report has the exact title "Results".
    ''' </summary>
    Private Shared Sub deleteReportTableSheetIfNotNeeded(ssBook As SpreadsheetStructureAdder, keys As List(Of IReport))
        If ssBook.ContainsSheet("Results Table") Then
            Dim resultsSheet As WorksheetExtended = ssBook.Worksheets()("Results Table")
            If Not keys.Any(Function(x) x.Title = "Results") Then
                resultsSheet.Delete()
            End If
        End If

    End Sub

    ''' <summary>
    ''' The anchor is "InpC", then the single-input-sheet name, then the first worksheet. Each
    ''' lookup moves on to the next when it yields Nothing.
    ''' </summary>
    Private Sub moveReportSheetsToStart(ByVal ssBook As SpreadsheetStructureAdder, ByVal reportSheets As ReportSheets)
        Dim inputSheet As WorksheetExtended = ssBook.Worksheets()("InpC") 'new
        If inputSheet Is Nothing Then inputSheet = ssBook.Worksheets()(GlobalConstants.SingleInputSheetName) 'used for single sheet
        If inputSheet Is Nothing Then inputSheet = ssBook.Worksheets()(0) 'probably never used

        ' Each sheet is placed directly before the anchor, so the earlier ones stay ahead. For
        ' example, moving A and then B gives A, B, InpC.
        For Each tReportSheet In reportSheets
            moveReportSheetBefore(tReportSheet, inputSheet)
        Next
    End Sub

    Private Sub moveReportSheetBefore(ByVal tReportSheet As KeyValuePair(Of IReport, Dictionary(Of MMElements, WorksheetExtended)), ByVal whereInputSheet As WorksheetExtended)
        For Each s In tReportSheet.Value.Values
            s.UnderlyingSheet.MoveBefore(whereInputSheet.UnderlyingSheet)
        Next
    End Sub

    ''' <summary>
    ''' Always adds a new sheet per report and element combination, even if another sheet already
    ''' has that name.
    ''' </summary>
    Private Function addOneSheetWhereReportHasOwnSheet(ByVal tReport As IReport, ByVal elems As MMElements) As WorksheetExtended
        Dim sheetName As String = getReportTitleWhereOneReportPerSheet(tReport, elems)
        If sheetName = "Results" Then _preserveTemplateSheet = True
        Dim ws = _ssBook.AddSheet(MMSheetType.ResultsSheet, Nothing, Nothing, sheetName, TimeAxis.Main)
        ws.AssociatedReports.Add(tReport)
        Return ws
    End Function

    ''' <summary>
    ''' Sheets are shared by name. When a sheet with this name already exists, it is reused and the
    ''' report is appended to its AssociatedReports.
    ''' </summary>
    Private Function addOneSheetWhereAllReportsOnOneSheet(ByVal tReport As IReport, ByVal elems As MMElements) As WorksheetExtended
        Dim sheetName As String
        If (tReport.IsCompressed) Then
            sheetName = getReportTitleWhereOneSheetAllReports(elems, tReport.TimeStep)
        Else
            ' All non-compressed reports with the same elements get the same name, so they share
            ' one sheet.
            sheetName = getReportTitleWhereOneSheetAllReports(tReport.Parent.Reports, elems)
        End If

        If sheetName = "Results" Then _preserveTemplateSheet = True


        Dim bSheet As WorksheetExtended
        If _ssBook.ContainsSheet(sheetName) Then
            bSheet = _ssBook.Worksheets()(sheetName)
        Else
            bSheet = _ssBook.AddSheet(MMSheetType.ResultsSheet, Nothing, Nothing, sheetName, TimeAxis.Main)
        End If
        bSheet.AssociatedReports.Add(tReport)
        Return bSheet
    End Function

    Private Function reportSheetLinksOneSheetAllReports() As ReportSheets
        Dim returnSheets As New ReportSheets()
        _preserveTemplateSheet = False

        For Each tReport In _myReports
            If tReport.Title <> "Dashboard" Then
                returnSheets.Add(tReport, New Dictionary(Of MMElements, WorksheetExtended)())
                Dim tDimensions As MMDimensions

                ' Nothing means the report lines have no dimensions. Otherwise each element
                ' combination gets its own dictionary entry.
                tDimensions = ReportCreator.unionOfDimensions(tReport.ReportLines, functionTree, True)
                If tDimensions Is Nothing Then
                    ' The key is an empty MMElements, while Nothing is passed for naming; the
                    ' title helpers treat the two alike.
                    returnSheets(tReport).Add(New MMElements, addOneSheetWhereAllReportsOnOneSheet(tReport, Nothing))
                Else
                    For Each tElementComb In tDimensions.AllCombinations
                        returnSheets(tReport).Add(tElementComb, addOneSheetWhereAllReportsOnOneSheet(tReport, tElementComb))
                    Next
                End If
            End If
        Next

        ' The template "Results" sheet is removed unless a generated sheet reused that name.
        If _preserveTemplateSheet = False Then
            _ssBook.Worksheets.Remove("Results")
        End If
        Return returnSheets
    End Function

    Private Function reportSheetLinksOneSheetPerReport() As ReportSheets
        Dim returnSheets As New ReportSheets()
        _preserveTemplateSheet = False
        For Each tReport In _myReports
            If tReport.Title <> "Dashboard" Then
                returnSheets.Add(tReport, New Dictionary(Of MMElements, WorksheetExtended)())
                Dim tDimensions As MMDimensions

                tDimensions = ReportCreator.unionOfDimensions(tReport.ReportLines, functionTree, True)


                If tDimensions Is Nothing Then
                    returnSheets(tReport).Add(New MMElements, addOneSheetWhereReportHasOwnSheet(tReport, Nothing))
                Else
                    ' Each combination gets a separate sheet named after the report and that
                    ' combination.
                    For Each tElementComb In tDimensions.AllCombinations
                        returnSheets(tReport).Add(tElementComb, addOneSheetWhereReportHasOwnSheet(tReport, tElementComb))
                    Next
                End If
            End If
        Next
        If _preserveTemplateSheet = False Then
            _ssBook.Worksheets.Remove("Results")
        End If
        Return returnSheets



    End Function

    ''' <summary>
    ''' A compressed report is named from its base title and time step. For a title ending in
    ''' "base", only those four letters are cut, so "Income base" becomes "Income " with its
    ''' trailing space. Elements are appended in parentheses.
    ''' </summary>
    Private Shared Function getReportTitleWhereOneReportPerSheet(ByVal report As IReport, ByVal elems As MMElements) As String
        Dim Title As String = report.Title
        Dim firstPartName As String
        If report.IsCompressed Then
            firstPartName = report.BaseReportTitle & " " & TimeIntervalHelper.AsString(report.TimeStep, True)
        ElseIf Title.EndsWith("base") Then
            firstPartName = Microsoft.VisualBasic.Left(Title, Len(Title) - Len("base"))
        Else
            firstPartName = Title
        End If

        If elems Is Nothing OrElse Not elems.Any Then
            Return firstPartName
        Else
            Return firstPartName & " (" & elems.ToString & ")"
        End If
    End Function

    ''' <summary>
    ''' Uses the only report's title when the parent holds exactly one report; otherwise it uses
    ''' "Report".
    ''' </summary>
    Private Function getReportTitleWhereOneSheetAllReports(ByVal reports As IEnumerable(Of IReport), ByVal tElementComb As MMElements) As String
        Dim titlePart1 As String
        If reports.Count = 1 Then
            titlePart1 = reports.First.Title
        Else
            titlePart1 = "Report"
        End If

        If tElementComb Is Nothing OrElse Not tElementComb.Any Then
            Return titlePart1
        Else
            Return titlePart1 & " (" & tElementComb.ToString & ")"
        End If
    End Function

    ''' <summary>
    ''' Always begins with "Report (". The time step is always included, so compressed reports with
    ''' different steps never share a sheet.
    ''' </summary>
    Private Function getReportTitleWhereOneSheetAllReports(ByVal tElementComb As MMElements, ByVal pTimeStep As timeStep) As String
        If tElementComb Is Nothing OrElse Not tElementComb.Any Then
            Return "Report (" & TimeIntervalHelper.AsString(pTimeStep, True) & ")"
        Else
            Return "Report (" & tElementComb.ToString & ", " & TimeIntervalHelper.AsString(pTimeStep, True) & ")"
        End If
    End Function

    ''' <summary>
    ''' Every report gets a pair built from the primary period and a period with the same start and
    ''' end value but the report's own time step and year-end basis. Reports land in one list
    ''' exactly when their pairs are equal as dictionary keys. The order within each list follows
    ''' pReportList.
    ''' </summary>
    Friend Shared Function GetReportTimeGroupings(ByVal pReportList As ICollection(Of IReport),
                                                  ByVal primaryperiod As TimePeriod,
                                                  ByVal standardTimeFunctionNames As Dictionary(Of StandardNameEnum, String)) As Dictionary(Of TimeCompressionFactorPair, List(Of IReport))
        Dim LocalReportGroups As New Dictionary(Of TimeCompressionFactorPair, List(Of IReport))
        For Each report In pReportList
            Dim newFactor = New TimeCompressionFactorPair(primaryperiod, _
                                                          New TimePeriod(primaryperiod.StartDate, report.TimeStep, _
                                                                         report.YearEndBasis, primaryperiod.EndTimeValue), False, standardTimeFunctionNames)
            If LocalReportGroups.ContainsKey(newFactor) Then
                LocalReportGroups(newFactor).Add(report)
            Else
                Dim listForNewKey As List(Of IReport) = New List(Of IReport) From {report}
                LocalReportGroups.Add(newFactor, listForNewKey)
            End If
        Next
        Return LocalReportGroups
    End Function
End Class
