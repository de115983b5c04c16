Imports System.Text.RegularExpressions
Imports SpreadsheetGear
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports ModelMaker.undo

''' <summary>Adds a contents page to a SpreadsheetGear workbook.</summary>
Public NotInheritable Class ContentsPageHandler
    ''' <summary>The prefix used for storing data on the first row of a contents line. We chose one
    ''' that wasn't likely to go too far down the linker's list</summary>
    Private Const TOCPrefix As String = "TOCobx"
    ''' <summary>
    ''' This is kept apart from TOCPrefix so report names and group names are built under different
    ''' prefixes.
    ''' </summary>
    Private Const TOCPrefixReport As String = "TOCrepobx"
    ''' <summary>
    ''' The workbook-level name of the first contents cell. Its existence is the only test used to
    ''' find the navigation sheet.
    ''' </summary>
    Private Const TOCFirstLine As String = "TOCFirstLine"
    ''' <summary>
    ''' The named row whose formatting is copied into every section bar. Without it
    ''' AddNavigationSheet returns Nothing.
    ''' </summary>
    Private Const reportBarFormatName As String = "ReportBarFormat"
    ''' <summary>
    ''' This is instance state. It is reset for each AddNavigationSheet and raised by
    ''' insertOneGroupAndChildren.
    ''' </summary>
    Private lastColUsedOnNavSheet As Integer

    ''' <summary>
    ''' This has no Equals or GetHashCode override, so each instance is a distinct dictionary key.
    ''' insertToCForReport matches entries by Report reference instead.
    ''' </summary>
    Private Class ReportElems
        Friend ReadOnly Report As IReport
        Friend ReadOnly Elems As MMElements

        Public Sub New(report As IReport, elems As MMElements)
            Me.Report = report
            Me.Elems = elems
        End Sub
    End Class
    ''' <summary>Used to ensure that each time a report is asked for by the same set of group names
    ''' (unsorted), the same IName is returned.</summary>
    Private reportNamedRanges As New Dictionary(Of ReportElems, IName)

    ''' <summary>Removes the navigation sheet if it exists already. (Presumably we assume that all
    ''' the named ranges will disappear along with the sheet.)</summary>
    ''' <returns>True unless an exception was thrown, in which case we return false</returns>
    Public Function RemoveNavigationSheetIfExists(ssBook As SpreadsheetStructureAdder) As Boolean
        Dim wsNavigation = getNavigationSheet(ssBook.Workbook)
        ' With no navigation sheet there is nothing to remove, and that counts as success.
        If wsNavigation Is Nothing Then Return True
        Try
            wsNavigation.Delete()
            Return True
        Catch ex As Exception
            ' The exception is reported and not rethrown; the caller sees False.
            Telemetry.SubmitException(ex, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>Creates a navigation sheet</summary>
    ''' <param name="ssBook"></param>
    ''' <param name="reports">Report objects to include in the navigation list, this is only used if
    ''' reports are being inserted into the flat smodel list to start</param>
    ''' <param name="groups">groups</param>
    ''' <param name="reportsFirst">If True, the report list will be at the top of the navigation
    ''' list, otherwise it will be at the bottom</param>
    ''' <returns>The new navigation sheet. Returns nothing if there is an error</returns>
    Public Function AddNavigationSheet(ssBook As SpreadsheetStructureAdder, reports As IList(Of IReport), groups As MMGroups, reportsFirst As Boolean, maxColumns As Integer, Optional numberItems As Boolean = False) As IWorksheet
        If ssBook Is Nothing Then Throw New ArgumentNullException("ssBook")
        If groups Is Nothing Then Throw New ArgumentNullException("groups")

        ' This is a lazy query of top-level groups only; child groups are reached recursively.
        ' Count and the indexed access below evaluate it again over groups each time.
        Dim groupsEnumerated As IEnumerable(Of MMGroup) = From x In groups Where x.Parent Is Nothing

        Dim wsNavigation = getNavigationSheet(ssBook.Workbook)
        ' The navigation sheet is the worksheet holding TOCFirstLine; without that name nothing is
        ' built.
        If wsNavigation Is Nothing Then Return Nothing
        Dim nameOfNavSheet As String = wsNavigation.Name
        Dim firstCell = firstNavCell(wsNavigation.Workbook)
        If firstCell Is Nothing Then Return Nothing
        Dim currentRow As Integer = firstCell.Row           'First line of contents page

        Dim formatter = tryGetRangeOfName(ssBook.Workbook, reportBarFormatName)
        If formatter Is Nothing Then Return Nothing

        ' Captured before the template row is cleared below, so every section bar written later
        ' still gets the template's row values.
        Dim formatValueForSectionBar As Object = formatter.EntireRow.Value    'Formats for bars
        Dim workbook As IWorkbookExtended = ssBook.Workbook

        'For now, we put the reports first, if we put them at all
        If reportsFirst AndAlso reports IsNot Nothing Then       'Reports
            ' This clears only the template row's contents; formatValueForSectionBar already holds
            ' the captured values.
            formatter.EntireRow.ClearContents()     'Just so we can test whether this is actually a fetch from Excel
            currentRow = addReports(reports, currentRow, wsNavigation, workbook, formatValueForSectionBar, firstCell)
        End If

        lastColUsedOnNavSheet = 0 'used to tell us the max column filled (or partially filled) in
        Dim sheetIndex As Integer = 1
        ' The format name was checked above, so a bar comes back here. Row + 2 leaves a blank row
        ' under the heading. With the heading at row 10, the plain bar goes at 12 and the first
        ' input line at 14.
        currentRow = addSectionBar(workbook, wsNavigation, currentRow, New List(Of String) From {"INPUTS/ ASSUMPTIONS"}).Row + 2 'NOTE: This is where the start of the contents list is if there is no report list.
        Dim isr1 As IRange = addSectionBar(workbook, wsNavigation, currentRow)
        currentRow += 1
        isr1.EntireRow.Value = formatValueForSectionBar 'Formats for section bars
        currentRow += 1         'first line that can be written to

        ' Without an inputs group among the top-level groups, no input sheets are listed.
        Dim inputsGroup = (From x In groupsEnumerated Where x.IsInputsGroup).FirstOrDefault
        If inputsGroup IsNot Nothing Then        'First load inputs.
            For Each tSheet As WorksheetExtended In ssBook.Workbook.WorksheetsExtended
                ' Input and InpC sheets are written at ContentsOffset columns in; calculation
                ' groups use an offset of 1.
                If tSheet.Type = MMSheetType.InputSheet OrElse tSheet.IsInpCSheet Then
                    addContentsForOneSheet(ssBook, maxColumns, numberItems, wsNavigation, firstCell.Offset(0, ModelMakerOptions.ContentsOffset), currentRow, sheetIndex, inputsGroup, Nothing, tSheet)
                    sheetIndex += 1
                End If
            Next
        End If

        currentRow += 1
        ' The calculation section uses the same heading and bar, but its first group line goes
        ' directly under the bar, one row higher than in the inputs section.
        currentRow = addSectionBar(workbook, wsNavigation, currentRow, New List(Of String) From {"ENGINE/ CALCULATIONS"}).Row + 2
        addSectionBar(workbook, wsNavigation, currentRow).EntireRow.Value = formatValueForSectionBar
        currentRow += 1 'set row to print group name

        For groupIndex = 0 To groupsEnumerated.Count - 1
            Dim tGroup As MMGroup = groupsEnumerated(groupIndex)
            If tGroup.IsInputsGroup = False Then 'we do not add for inputs group since we did that above.
                For Each elemComb In tGroup.SheetRepeatsForElemsOf.AllCombinations     'Single value or null if not repeats, set of one group or all groups
                    Dim tSheet As WorksheetExtended = ssBook.Workbook.SheetAssociatedWithGroup(tGroup, elemComb, groups) 'href to group sheet - is group Name in case of Input Group
                    ' Disposed sheets are skipped and do not use up an index number.
                    If tSheet.IsDisposed Then
                        Continue For
                    End If
                    addContentsForOneSheet(ssBook, maxColumns, numberItems, wsNavigation, firstCell.Offset(0, 1), currentRow, sheetIndex, tGroup, elemComb, tSheet)
                    sheetIndex += 1
                Next
                ' A blank row follows each top-level group, even one whose sheets produced no
                ' lines.
                currentRow += 1             'send a line down - group spacing
            End If

        Next

        currentRow += 1         'extra line down - single
        If Not reportsFirst AndAlso reports IsNot Nothing Then       'Reports
            ' The returned bar is not used; it only closes the calculation section.
            addSectionBar(ssBook.Workbook, wsNavigation, currentRow)        'Bottom border to section
            currentRow += 1         'Again send line down - since done with groups
            currentRow = addReportLinesToNavigationSheet(wsNavigation, currentRow, reports, firstCell, False, 0)
        End If
        If lastColUsedOnNavSheet > 0 Then       'hide all unused columns on nav sheet
            ' This is fetched again by name because wsNavigation is typed as IWorksheet.
            Dim navSheet As WorksheetExtended = ssBook.Workbook.WorksheetsExtended(nameOfNavSheet)
            navSheet.Cells(0, lastColUsedOnNavSheet + 1).EntireColumn.ClearContents()
            navSheet.HideUnusedColumnsSSGear(lastColUsedOnNavSheet, True)
        End If

        Return wsNavigation
    End Function

    ''' <summary>Adds a contents name for a group that refers to the given cell</summary>
    Public Shared Function AddName(parent As IWorkbookExtended, group As MMGroup, destCell As IRange) As IName
        If parent Is Nothing Then Throw New ArgumentNullException("parent")
        If destCell Is Nothing Then Throw New ArgumentNullException("destCell")
        If group Is Nothing Then Throw New ArgumentNullException("group")
        If group.IsInputsGroup Then
            ' One inputs group spans several sheets, so its name is qualified by the sheet name to
            ' keep one name per input sheet.
            Return parent.Names.Add(TOCPrefix & fullyQualifiedNameRangeName(group, destCell.Worksheet.Name), "=" & ExcelLocationHelper.WorkbookLevelAddress(destCell, Nothing, True, True))
        Else
            Return parent.Names.Add(TOCPrefix & group.FullyQualfiedNameAsValidNamedRange, "=" & ExcelLocationHelper.WorkbookLevelAddress(destCell, Nothing, True, True))
        End If
    End Function

    Public Function AddReportName(parent As IWorkbookExtended, report As IReport, sheetElems As MMElements, destCell As IRange) As IName
        If parent Is Nothing Then Throw New ArgumentNullException("parent")
        If destCell Is Nothing Then Throw New ArgumentNullException("destCell")
        If report Is Nothing Then Throw New ArgumentNullException("report")
        Dim key As ReportElems = New ReportElems(report, sheetElems)
        Dim existing = reportNamedRanges.FirstOrDefault(Function(x) x.Key.Report Is report AndAlso Object.Equals(x.Key.Elems, sheetElems))
        If existing.Value IsNot Nothing Then Return existing.Value
        ' The key is recorded against the report so insertToCForReport can later find every
        ' element set of this report.
        Dim found As IName = parent.Names.Add(TOCPrefixReport & reportRangeName(report, sheetElems), "=" & ExcelLocationHelper.WorkbookLevelAddress(destCell, Nothing, True, True))
        reportNamedRanges.Add(key, found)
        Return found
    End Function

    'Add the series of entries for one sheet in Contents Sheet
    Private Sub addContentsForOneSheet(ssBook As SpreadsheetStructureAdder, maxColumns As Integer, numberItems As Boolean, navSheet As IWorksheet, firstNavCell As IRange, ByRef rowInNavSheet As Integer, ByRef index As Integer, thisGroup As MMGroup, tElemComb As MMElements, tSheet As WorksheetExtended)

        ' The top-of-sheet name is added for every sheet, but a contents line is written only if
        ' the group holds calculations.
        addNameToTopOfSheet(ssBook.Workbook, thisGroup, tSheet)
        If thisGroup.ContainsCalculations(includeChildGroups:=True) Then
            Dim prefix As String
            If numberItems Then
                ' An index of 3 gives the prefix "3.".
                prefix = index.ToString(System.Globalization.CultureInfo.InvariantCulture) & "."
            Else
                prefix = ""
            End If

            ' The top link uses the sheet name, so it targets the name made by
            ' addNameToTopOfSheet. Both come from namedRangeNameForContents and must stay in step.
            ' Child groups are inserted with numbering off.
            rowInNavSheet = insertOneGroupAndChildren(navSheet:=navSheet, thisGroup:=thisGroup, elemComb:=tElemComb, rowInNavSheet:=rowInNavSheet, colInNavSheet:=firstNavCell.Column, prefix:=prefix, maxColumns:=maxColumns, numberItems:=False, sheetName:=tSheet.Name)
        End If
    End Sub

    Private Shared Function addSectionBar(workbook As IWorkbookExtended, navSheet As IWorksheet, rowInNavSheet As Integer,
                                          Optional value As List(Of String) = Nothing) As IRange
    'put in line into nav sheet (use named range to find which actual sheet - should only be one "space" sheet)
        Dim sectionBarFormat As IRange = tryGetRangeOfName(workbook, reportBarFormatName)
        If sectionBarFormat Is Nothing Then Return Nothing
        ' The bar covers columns 0 to 100 of the row. Copy brings in the template's contents too,
        ' so they are cleared before text is written from column 0.
        Dim sectionBar As IRange = navSheet.Cells(rowInNavSheet, 0).Cells(0, 0, 0, 100)   'Just once on each sheet - no subheads
        sectionBarFormat.Copy(sectionBar)
        sectionBar.ClearContents()
        If value IsNot Nothing Then
            For i = 0 To value.Count - 1
                sectionBar.Cells(0, i).Value = value(i)
            Next
        End If
        Return sectionBar
    End Function

    ''' <returns>The last row used</returns>
    Private Function addReports(reports As IList(Of IReport), currentRow As Integer, navSheet As IWorksheet, workbook As IWorkbookExtended,
                                sheetHeadingText As Object, firstNavCell As IRange) As Integer
        'now put the report categories in
        navSheet.Cells(currentRow - 1, 0).Formula = "REPORTS"
        currentRow += 1
        ' Report groups are sorted by time step, descending. With a single time step the list is
        ' flat; with mixed steps each step gets its own bar with its name in column 1.
        Dim groupedForCompression = reports.GroupBy(Function(x) x.TimeStep)
        Dim listForCompression = groupedForCompression.OrderByDescending(Function(y) y.Key).ToList
        If listForCompression.Count = 1 Then      'only repeat the full timestep name if mixed time steps
            currentRow = addReportLinesToNavigationSheet(navSheet, currentRow, reports, firstNavCell, False, ModelMakerOptions.ContentsOffset)
            currentRow += 1
        Else
            For Each tGrouping In listForCompression
                currentRow = addSectionBar(workbook, navSheet, currentRow, New List(Of String) From {"", TimeIntervalHelper.AsString(tGrouping.Key, True)}).Row
                currentRow += 1
                currentRow = addReportLinesToNavigationSheet(navSheet, currentRow, tGrouping.ToList, firstNavCell, False, 1)   'add report links
            Next
        End If

        Return currentRow
    End Function

    ''' <param name="initialRowInNavSheet">Row from which to start adding reports</param>
    ''' <param name="firstNavCell">top left of navigation sheet, in terms of ...</param>
    Private Function addReportLinesToNavigationSheet(navSheet As IWorksheet, initialRowInNavSheet As Integer, reports As ICollection(Of IReport), firstNavCell As IRange, numberContents As Boolean, columnOffset As Integer) As Integer
        Dim rowInNavSheet = initialRowInNavSheet
        Dim indexOfReportInContentsPage As Integer = 1
        Dim prefix As String = ""
        For Each report In reports
            If numberContents Then
                prefix = indexOfReportInContentsPage.ToString(CultureInfo.InvariantCulture) & "."
            End If
            rowInNavSheet = insertToCForReport(navSheet, report, rowInNavSheet, firstNavCell.Column + columnOffset, prefix)
            indexOfReportInContentsPage += 1
            ' The extra row leaves a blank line after each report's links.
            rowInNavSheet += 1
        Next
        Return rowInNavSheet
    End Function

    Private Shared Function tryGetRangeOfName(workbook As IWorkbookExtended, v As String) As IRange
        Try
            ' Any failure, such as a missing name or a name that is not a range, gives Nothing.
            Return workbook.Names.Item(v).RefersToRange
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    'Insert A Line
    Private Function insertOneGroupAndChildren(navSheet As IWorksheet, thisGroup As MMGroup, elemComb As MMElements, rowInNavSheet As Integer,
                                               colInNavSheet As Integer, prefix As String, maxColumns As Integer,
                                               numberItems As Boolean, Optional sheetName As String = "") As Integer
        ' Tracks the widest column written; AddNavigationSheet hides every column to the right of
        ' it.
        If (lastColUsedOnNavSheet < colInNavSheet) Then lastColUsedOnNavSheet = colInNavSheet
        Dim newColumn As Integer
        Dim advanceColumn As Boolean
        Dim newRow As Integer = insertHyperLinkToGroupStart(navSheet, rowInNavSheet, colInNavSheet, thisGroup, prefix, sheetName)

        Dim groupIndex = 1
        If thisGroup.HasChildGroups Then        'recursively do children
            For Each tChild As MMGroup In thisGroup.Children.OfType(Of MMGroup)().OrderBy(Function(x) x.PositionInParent)
                If needsContentsEntry(tChild, sheetName:=sheetName) Then
                    ' Once maxColumns is reached, children stay in the same column and a blank row
                    ' follows each child's block. With maxColumns 3, children of a group in column
                    ' 3 also go in column 3.
                    If colInNavSheet >= maxColumns Then
                        newColumn = colInNavSheet
                        advanceColumn = True
                    Else
                        newColumn = colInNavSheet + 1
                        advanceColumn = False
                    End If
                    Dim newPrefix As String
                    If numberItems Then
                        ' With prefix "2.", the first included child gets "2.1.". groupIndex
                        ' counts only included children, so the numbering has no gaps.
                        newPrefix = prefix & groupIndex.ToString(CultureInfo.CurrentCulture) & "."
                    Else
                        newPrefix = ""
                    End If

                    ' Children get an empty sheet name, so their links use the fully qualified
                    ' group name and the "InpC" rule in needsContentsEntry applies only one level
                    ' down.
                    newRow = insertOneGroupAndChildren(navSheet, tChild, elemComb, newRow, newColumn, newPrefix, maxColumns, numberItems, "")
                    If advanceColumn Then
                        newRow += 1
                    End If
                    groupIndex += 1
                End If
            Next

        End If
        Return newRow
    End Function

    Private Shared Function needsContentsEntry(tGroup As MMGroup, sheetName As String) As Boolean
        Dim ultimateParent As MMGroup = tGroup.UltimateParent
        ' A group with no ultimate parent never gets an entry.
        If ultimateParent Is Nothing Then Return False
        If ultimateParent.IsInputsGroup Then
            If sheetName = "InpC" Then
                Return tGroup.HasInputOrPlaceholderAsChild(True, True, False, TimeAxis.Primary)
            Else
                If ModelMakerOptions.Instance.InputSheetLayout = LayoutOption.OneSheetPerElementKeyDimension Then
                    Return tGroup.HasInputOrPlaceholderAsChild(True, True, True, TimeAxis.Primary)
                Else
                    Return tGroup.HasInputOrPlaceholderAsChild(True, False, True, TimeAxis.Primary)
                End If
            End If

        Else            'this is a calculations group. Include it if it contains any calculations
            Return tGroup.ContainsCalculations(includeChildGroups:=True)
        End If

    End Function

    ''' <returns>Next row to be used</returns>
    Private Function insertToCForReport(navSheet As IWorksheet, report As IReport, rowInNavSheet As Integer, columnInNavSheet As Integer, numberPrefix As String) As Integer
        If navSheet Is Nothing Then Throw New ArgumentNullException("navSheet")
        If report Is Nothing Then Throw New ArgumentNullException("report")
        ' One line is written for each element set recorded for this report in AddReportName.
        Dim reportNamed As List(Of KeyValuePair(Of ReportElems, IName)) = reportNamedRanges.Where(Function(x) x.Key.Report Is report).ToList
        For Each kvp In reportNamed
            Dim reportNamedCell As IRange = navSheet.Cells(rowInNavSheet, columnInNavSheet)
            Dim reportName As IName = Nothing
            ' A name whose RefersToRange throws is skipped, and the row does not advance for it.
            Try
                reportName = kvp.Value
                Dim aa = reportName.RefersToRange
            Catch ex As Exception       'does not refer to any range, so skip it
                reportName = Nothing
            End Try
            If reportName IsNot Nothing Then
                Dim textPrefix As String
                ' Elems that is Nothing or empty gives just the title. Otherwise the result reads
                ' like "Title (a, b)".
                If (kvp.Key.Elems Is Nothing) OrElse (kvp.Key.Elems.Any = False) Then
                    textPrefix = numberPrefix & friendlyReportTitle(report)
                Else
                    textPrefix = numberPrefix & friendlyReportTitle(report) & " (" & kvp.Key.Elems.AsCommaSeparatedList & ")"
                End If
                reportNamedCell.Formula = "=HYPERLINK(""#" + reportName.Name & """,""" & textPrefix.Replace("""", """""") & """)"
                rowInNavSheet += 1
            End If
        Next
        Return rowInNavSheet

    End Function

    Private Shared Function friendlyReportTitle(report As IReport) As String
        Dim lowerCasedTitle As String = report.Title
        ' The " base" suffix is matched case-insensitively and its 5 characters are cut. For
        ' example, "Cash flow Base" becomes "Cash flow". A base title never gets the time step
        ' added.
        If lowerCasedTitle.ToLowerInvariant.EndsWith(" base") Then
            Return lowerCasedTitle.Remove(lowerCasedTitle.Length - 5)
        ElseIf report.IsCompressed Then
            Return lowerCasedTitle & " (" & TimeIntervalHelper.AsString(report.TimeStep, True) & ")"
        Else
            Return lowerCasedTitle
        End If
    End Function

    Private Shared Function insertHyperLinkToGroupStart(navSheet As IWorksheet, rowInNavSheet As Integer, colInNavSheet As Integer, thisGroup As MMGroup, numberPrefix As String, sheetNameOverride As String) As Integer
        If navSheet Is Nothing Then Throw New ArgumentNullException("navSheet")
        If thisGroup Is Nothing Then Throw New ArgumentNullException("thisGroup")
        Dim thisCell = navSheet.Cells(rowInNavSheet, colInNavSheet)
        Dim displayName As String
        If String.IsNullOrEmpty(sheetNameOverride) Then
            displayName = thisGroup.Name
        Else
            displayName = sheetNameOverride
        End If
        ' Without a source variable, an invalid formula is only reported and the cell is left as
        ' it was.
        FormulaPutter.SetFormula(thisCell, "=HYPERLINK(""#" + namedRangeNameForContents(thisGroup, sheetNameOverride) + """, """ & numberPrefix & displayName & """)")
        Return rowInNavSheet + 1
    End Function

    Private Shared Function namedRangeNameForContents(thisGroup As MMGroup, groupSheetName As String) As String
        Return TOCPrefix & fullyQualifiedNameRangeName(thisGroup, groupSheetName)
    End Function

    Private Shared Function fullyQualifiedNameRangeName(thisGroup As MMGroup, groupSheetName As String) As String
        If String.IsNullOrEmpty(groupSheetName) Then
            Return thisGroup.FullyQualfiedNameAsValidNamedRange
        ElseIf thisGroup.Parent Is Nothing Then
            Return namedRangeHelper.ReplaceInvalidNameCharsWithUnderscore(groupSheetName)
        Else
            ' This recurses up to the top group, which is replaced by the sheet name. For sheet
            ' "InpC" and groups Top > A, the result is "InpC.A".
            Return fullyQualifiedNameRangeName(thisGroup.Parent, groupSheetName) + "." & thisGroup.Name
        End If
    End Function


    Private Shared Function addNameToTopOfSheet(parent As IWorkbookExtended, group As MMGroup, destSheet As IWorksheet) As IName
        If parent Is Nothing Then Throw New ArgumentNullException("parent")
        If destSheet Is Nothing Then Throw New ArgumentNullException("destSheet")
        If group Is Nothing Then Throw New ArgumentNullException("group")
        Dim namedRangeName As String = namedRangeNameForContents(group, destSheet.Name)
        ' The sheet name is quoted so names with spaces still resolve; the link lands on A1.
        Dim expectedRefersTo As String = "='" & destSheet.Name & "'!$A$1"
        Try
            ' If the name already exists, this returns Nothing after reporting; callers ignore the
            ' result.
            Return parent.Names.Add(namedRangeName, expectedRefersTo)
        Catch ex As Exception
            'We get an exception if the name already exists (it perhaps differs only in case)
            Telemetry.SubmitException(ex, Nothing)
            Return Nothing
        End Try
    End Function

    Private Shared Function reportRangeName(pReport As IReport, sheetElems As MMElements) As String
        If sheetElems Is Nothing Then
            Return asValidNamedRange(pReport.Title & "_" & pReport.TimeStep.ToString)
        Else
            Return asValidNamedRange(pReport.Title & "_" & pReport.TimeStep.ToString & "_" & sheetElems.AsCommaSeparatedList)
        End If
    End Function

    Private Shared Function asValidNamedRange(pString As String) As String
        ' Every character other than a word character or a dot becomes "_", so "Cash flow" becomes
        ' "Cash_flow".
        Return Regex.Replace(pString, "[^\w\.]", "_")
    End Function

    ''' <summary>The first navigation cell on the navigation sheet - its existence is used as a test for whether or not this is a navigation sheet</summary>
    Private Shared Function getNavigationSheet(wbk As IWorkbook) As IWorksheet
        Dim firstCell As IRange = firstNavCell(wbk)
        If firstCell Is Nothing Then Return Nothing
        Return firstCell.Worksheet
    End Function

    ''' <summary>The first contentsObx name in the workbook, it's location gives us the location of the navigation sheet
    ''' which marks the beginning of the TOC</summary>
    Private Shared Function firstNavCell(wbk As IWorkbook) As IRange
        If wbk Is Nothing Then Throw New ArgumentNullException("wbk")
        Try
            ' Any failure, including a missing name, means there is no navigation sheet.
            Return wbk.Names.Item(TOCFirstLine).RefersToRange
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
