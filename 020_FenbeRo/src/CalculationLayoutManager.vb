' Lays calculation formulas out onto worksheets, group by group, and afterwards draws dotted
' borders around corkscrew balance blocks. The constructor captures layout options and the
' variable tree. InsertCalculations then places the non-primary axes first, then primary
' time-series groups, then the inputs group, then table groups. Each pass recurses through a
' group's children, writing headings and optional collapsible sections, and hands each eligible
' variable to the populator's PlaceFormula, which returns the cell where the next block starts.
' ApplyBordersForBalances reads the rows each variable was given in Excel, so it relies on
' placement having already assigned them.
Imports SpreadsheetGear

Class CalculationLayoutManager
    Private _ssPopulator As SpreadsheetStructureAdder
    Private _functionTree As SourceModelVariables
    Private _myGroups As MMGroups
    Private _formulasNotReportLines As SourceModelVariables
    Private _timeCompressionVars As Dictionary(Of TimeCompressionFactorPair, ISourceModelVariable)
    Private ReadOnly _allowSimpleCalcsOnReportSheets As Boolean
    ''' <summary>
    ''' Only assigned when the FAST block structure is off; in FAST mode it stays Nothing.
    ''' </summary>
    Private _localClonesAtTop As Dictionary(Of MMGroup, List(Of ISourceModelVariable))
    Private _options As ModelMakerOptions
    Private _groupSections As Boolean
    ''' <summary>
    ''' When True, row-total variables are skipped during placement.
    ''' </summary>
    Private rowTotalFunctionsBeside As Boolean

    ''' <summary>
    ''' Blank rows to leave above a heading, indexed by heading depth: slot 0 is before a section,
    ''' slot 1 before a sub-section, and slot 2 is left at 0.
    ''' </summary>
    Private _rowsToSkip As Integer()
    ''' <summary>
    ''' Any depth past the end of the array yields 0, so only the two shallowest heading levels get
    ''' spacing. For example, depth 1 returns BlankRowsBeforeSubSection, and depth 4 returns 0.
    ''' </summary>
    Private Function rowsToSkip(depth As Integer) As Integer
        If depth < _rowsToSkip.Length Then
            Return _rowsToSkip(depth)
        Else
            Return 0
        End If
    End Function

    Friend Sub InsertCalculations(timelines As Dictionary(Of TimeAxis, TimePeriod))
        If timelines Is Nothing Then Throw New ArgumentNullException(NameOf(timelines))

        ' Local clones held by the function tree are cleared before any placement starts.
        _functionTree.ClearLocalClones()
        populateBookOneSheetPerGroupCalcs(timelines)
    End Sub

    ''' <summary>
    ''' The FAST block structure and the local-clones dictionary are mutually exclusive. With FAST
    ''' on, passing the dictionary throws; with FAST off, omitting it throws.
    ''' </summary>
    Public Sub New(populator As SpreadsheetStructureAdder, functionTree As SourceModelVariables, groups As MMGroups, options As ModelMakerOptions, TimeCompressionVars As Dictionary(Of TimeCompressionFactorPair, ISourceModelVariable), LocalClonesAtTopOfSheet As Dictionary(Of MMGroup, List(Of ISourceModelVariable)), AllowSimpleCalcsOnReportSheets As Boolean)
        _ssPopulator = populator
        _functionTree = functionTree
        _myGroups = groups
        _options = options
        _groupSections = options.GroupSections
        ' New Integer(2) gives three slots, indexes 0 to 2.
        _rowsToSkip = New Integer(2) {}
        _rowsToSkip(0) = options.BlankRowsBeforeSection
        _rowsToSkip(1) = options.BlankRowsBeforeSubSection

        If options.FastBlockStructure Then
            If LocalClonesAtTopOfSheet IsNot Nothing Then
                Throw New ArgumentException("LocalClonesAtTopOfSheet should not be set if producing a FAST model")
            End If
        Else
            If LocalClonesAtTopOfSheet Is Nothing Then
                Throw New ArgumentException("LocalClonesAtTopOfSheet is not set")
            Else
                _localClonesAtTop = LocalClonesAtTopOfSheet
            End If
        End If


        _formulasNotReportLines = New SourceModelVariables  'save time by only checking these vars with parents
        ' Keeps formulas that are not report lines, not internal, not sum-of-above and not
        ' optimisation variables; opening-balance pointers are added by the second test whatever
        ' the first test decided.
        For Each kvp In functionTree
            If Not kvp.Key.IsReportLine AndAlso Not kvp.Value.SourceModelInternal AndAlso Not kvp.Value.IsSumOfAbove AndAlso Not kvp.Value.IsOptimisationVariable Then
                _formulasNotReportLines.Add(kvp.Key, kvp.Value)
            End If
            If kvp.Value.IsOpeningBalancePointer Then _formulasNotReportLines.Add(kvp.Key, kvp.Value)
        Next
        _timeCompressionVars = TimeCompressionVars
        _allowSimpleCalcsOnReportSheets = AllowSimpleCalcsOnReportSheets
        ' Read from the shared ModelMakerOptions setting, not from the options argument.
        Me.rowTotalFunctionsBeside = ModelMakerOptions.RowTotalsBelowNotSeparateBlock
    End Sub

    ''' <summary>
    ''' Non-primary axes are laid out before the primary one. Because each sheet continues from its
    ''' next free row, this order decides which blocks sit higher on a shared sheet.
    ''' </summary>
    Private Sub populateBookOneSheetPerGroupCalcs(timelines As Dictionary(Of TimeAxis, TimePeriod))
        For Each axis In timelines.Keys
            If axis = TimeAxis.Primary Then Continue For
            privPopulateBookOneSheetPerGroupCalcs(axis, _myGroups, MMSheetType.CalculationSheet)
        Next

        Dim groupsToDisplayAsTimeSeries As IEnumerable(Of MMGroup)

        ' With duplicated time sheets, time groups on other axes also get a primary-axis layout
        ' pass.
        If ModelMakerOptions.DuplicateTimeSheets Then
            groupsToDisplayAsTimeSeries = _myGroups.Where(Function(x) x.TimeAxis = TimeAxis.Primary OrElse x.IsTimeGroup)
        Else
            groupsToDisplayAsTimeSeries = _myGroups.Where(Function(x) x.TimeAxis = TimeAxis.Primary)
        End If
        privPopulateBookOneSheetPerGroupCalcs(TimeAxis.Primary, groupsToDisplayAsTimeSeries, MMSheetType.CalculationSheet)

        ' The inputs group is written onto its input sheet one row below the sheet's current row,
        ' in column 0. It runs with seriesOnly True, so its constant variables are left out.
        Dim inputsGroup = _myGroups.Where(Function(x) x.IsInputsGroup).FirstOrDefault
        If inputsGroup IsNot Nothing Then
            Dim inputs = destinationSheet(New GroupAxis(inputsGroup, TimeAxis.Primary, Nothing), MMSheetType.InputSheet)
            If inputs IsNot Nothing Then
                Dim targetRange = inputs.Cells(inputs.CurrentRowZeroBased + 1, 0)
                privPopulateBookOneSheetPerGroupCalcs(TimeAxis.Primary, inputsGroup, targetRange, inputs, Nothing, True)
            End If
        End If

        ' Groups whose x-axis is a table go through the same walk, targeting the table calculation
        ' sheet type.
        privPopulateBookOneSheetPerGroupCalcs(-3, _myGroups.Where(Function(x) x.GroupXAxisType = SheetXAxisType.Table), MMSheetType.CalculationSheetTable)

    End Sub

    ''' <summary>
    ''' Tries the exact group, axis and sheet type first. For a primary-axis request it retries as
    ''' secondary with the same elements, and for groups under the inputs group it finally falls
    ''' back to the input sheet. It returns Nothing if every lookup fails.
    ''' </summary>
    Private Function destinationSheet(pGroup As GroupAxis, sheetType As MMSheetType) As WorksheetExtended
        Dim destSheet = _ssPopulator.SheetAssociatedWithGroup(pGroup, sheetType, _myGroups)
        If destSheet Is Nothing AndAlso pGroup.Axis = TimeAxis.Primary Then
            destSheet = _ssPopulator.SheetAssociatedWithGroup(New GroupAxis(pGroup.Group, TimeAxis.Secondary, pGroup.Elements), sheetType, _myGroups)                    'try again
        End If
        If destSheet Is Nothing AndAlso pGroup.Group.UltimateParent.IsInputsGroup AndAlso pGroup.Axis = TimeAxis.Primary Then destSheet = _ssPopulator.SheetAssociatedWithGroup(pGroup, MMSheetType.InputSheet, _myGroups)
        Return destSheet
    End Function

    Private Function privPopulateBookOneSheetPerGroupCalcs(pAxis As TimeAxis, topLevelGroups As IEnumerable(Of MMGroup), calcSheetType As MMSheetType) As IRange
        ' Runs once per non-inputs group and once per combination of the elements that group's
        ' sheets repeat for, each combination getting its own destination sheet.
        For Each tGroup In topLevelGroups.Where(Function(x) Not x.IsInputsGroup)
            For Each elemComb In tGroup.SheetRepeatsForElemsOf.AllCombinations
                Dim tRange As IRange = Nothing
                Dim destSheet = destinationSheet(New GroupAxis(tGroup, pAxis, elemComb), calcSheetType)
                If destSheet Is Nothing Then
                    ' A missing sheet is only an error for a time-axis group on its own axis;
                    ' every other miss is skipped silently.
                    If tGroup.GroupXAxisType = SheetXAxisType.Time AndAlso tGroup.TimeAxis = pAxis Then Throw New InvalidOperationException("Cannot find the place for this group: " & tGroup.Name)
                    Continue For
                End If
                Dim startCell As IRange
                If destSheet.IsBlank Then
                    ' A blank sheet starts at the configured first function row, column 0;
                    ' otherwise placement appends after existing content.
                    startCell = destSheet.Cells(_options.FirstInputFunctionRow, 0)
                Else
                    startCell = destSheet.StartOfNextRow
                End If

                tRange = privPopulateBookOneSheetPerGroupCalcs(pAxis, tGroup, startCell, destSheet, elemComb, False)
                ' A secondary-axis calculation group with qualifying children gets a second pass
                ' on the primary axis, continuing from the cell the first pass ended at.
                If needsPrimaryEquivs(calcSheetType, pAxis, tGroup) Then tRange = privPopulateBookOneSheetPerGroupCalcs(TimeAxis.Primary, tGroup, tRange, destSheet, elemComb, False)

                destSheet.CheckLastRowUpToDate(tRange)
            Next
        Next

        Return Nothing          'never used
    End Function

    ''' <summary>
    ''' Primary equivalents are only added on calculation sheets, for non-primary axes and for
    ''' groups that are not time groups; the child test decides the rest.
    ''' </summary>
    Private Function needsPrimaryEquivs(calcSheetType As MMSheetType, pAxis As TimeAxis, thisGroup As MMGroup) As Boolean
        If calcSheetType <> MMSheetType.CalculationSheet Then Return False
        If pAxis = TimeAxis.Primary Then Return False
        If thisGroup.IsTimeGroup Then Return False
        Return thisGroup.HasVariableAsChild(True, True, False, True, False, Nothing)
    End Function

    Private Function privPopulateBookOneSheetPerGroupCalcs(pAxis As TimeAxis, tGroup As MMGroup, startCell As IRange, destSheet As WorksheetExtended, elemComb As MMElements, seriesOnly As Boolean) As IRange
        Dim nextCell As IRange = startCell
        ' When the group has no qualifying variable for this combination, nothing is written and
        ' the start cell comes back unchanged, so callers continue from the same place.
        If tGroup.HasVariableAsChild(True, True, True, elemComb) = False Then Return startCell
        Dim hasGroupSection As Boolean

        ' Top-level groups get a heading only in the one-sheet layout, where they share a sheet. Depth 0 titles are
        ' upper-cased.
        If tGroup.Parent IsNot Nothing OrElse ModelMakerOptions.Instance.CalcSheetLayout = LayoutOption.OneSheet Then
            ' Heading depth is the nesting depth minus one, which chooses both the blank rows
            ' above and whether the title is upper-cased.
            nextCell = addGroupHeading(destSheet, tGroup, tGroup.NestingDepth - 1, 0)

            If _groupSections Then
                hasGroupSection = True
                ' The collapsible section opens at the row just below the heading.
                SectionGrouper.StartGrouping(destSheet, nextCell.Row)
            End If
        End If

        Dim sheetRepeatElemments As List(Of MMElements)
        ' Variables receive the sheet-repeat element combinations only when the group repeats
        ' sheets; otherwise an empty list is passed.
        If tGroup.SheetRepeatsForElems Then
            sheetRepeatElemments = tGroup.SheetRepeatsForElemsOf.AllCombinations()
        Else
            sheetRepeatElemments = New List(Of MMElements)
        End If

        For i = 0 To tGroup.Children.Count - 1
            Dim tChild = tGroup.Children(i)
            Dim aGroup = TryCast(tChild, MMGroup)
            If aGroup IsNot Nothing Then
                ' Sub-groups recurse with the same axis, sheet and combination, and placement
                ' resumes at the cell they return, keeping nested blocks contiguous.
                nextCell = privPopulateBookOneSheetPerGroupCalcs(pAxis, aGroup, nextCell, destSheet, elemComb, seriesOnly)
            Else
                Dim itemAsVar = TryCast(tChild, ISourceModelVariable)
                ' Children must be groups or variables; anything else stops the layout.
                If itemAsVar Is Nothing Then Throw New InvalidOperationException("Don't know how to populate an item of type " & tChild.GetType.ToString)
                If seriesOnly AndAlso itemAsVar.IsConstant Then Continue For
                ' Calculations placed on a report sheet are not repeated here.
                If itemAsVar.PutCalculationOnReport Then
                    Continue For
                End If
                If rowTotalFunctionsBeside AndAlso itemAsVar.IsRowTotal Then
                    Continue For
                End If
                nextCell = privPopulateBookOneSheetPerGroupOneCalc(pAxis, tGroup, nextCell, itemAsVar, sheetRepeatElemments, elemComb)
                ' The sheet's current row is advanced after each block, so a later pass appending
                ' to this sheet starts below it.
                destSheet.SetRow(nextCell.Row)
            End If
        Next
        If hasGroupSection Then
            SectionGrouper.StopGrouping(destSheet, nextCell.Row - 2, tGroup.IsCollapsedByDefault)
        End If
        ' Leaves the sheet's row on the line just above the returned next cell.
        destSheet.SetRow(nextCell.Row - 1)
        Return nextCell
    End Function

    Private Function privPopulateBookOneSheetPerGroupOneCalc(pAxis As TimeAxis, tGroup As MMGroup, nextCell As IRange, childAsVar As ISourceModelVariable, sheetRepeatElements As List(Of MMElements), Optional elemComb As MMElements = Nothing) As IRange
        ' The branch is chosen from the top-level group's axis type, not the immediate group's.
        Select Case tGroup.UltimateParent.GroupXAxisType
            Case SheetXAxisType.Table
                If childAsVar.IsPlaceholder = False Then
                    ' Table layouts place every non-placeholder variable, always with an empty
                    ' sheet-repeat list.
                    Return insertOneFormulaBlock(childAsVar, nextCell, pAxis, New List(Of MMElements), elemComb)
                Else
                    Return nextCell
                End If

            Case SheetXAxisType.Time
                ' Time layouts place a variable only on its main axis, skip inputs, placeholders
                ' and optimisation variables, and skip anything that already has a location in
                ' Excel, so a variable reached twice is written once.
                If pAxis = childAsVar.MainAxis AndAlso Not childAsVar.IsInput AndAlso Not childAsVar.IsPlaceholder AndAlso Not childAsVar.IsOptimisationVariable AndAlso childAsVar.GetWhereInExcel(elemComb, True) Is Nothing Then
                    Return insertOneFormulaBlock(childAsVar, nextCell, pAxis, sheetRepeatElements, elemComb)
                Else
                    Return nextCell
                End If

            Case Else
                ' Any other axis type stops the layout with the type's name.
                Throw New InvalidOperationException(tGroup.GroupXAxisType.ToString)
        End Select
    End Function

    Private Function addGroupHeading(destSheet As WorksheetExtended, tGroup As MMGroup, depth As Integer, blankRowsAfter As Integer) As IRange
        ' For example, a depth-0 heading is preceded by BlankRowsBeforeSection blank rows and
        ' titled in upper case; the next content starts on the row after it.
        _ssPopulator.AddLeftHandTitle(destSheet, groupTitle(tGroup, depth), rowsToSkip(depth), blankRowsAfter, depth, tGroup)
        Return destSheet.StartOfNextRow
    End Function

    Private Function groupTitle(tGroup As MMGroup, depth As Integer) As String
        If depth = 0 Then Return tGroup.DisplayName.ToUpper
        Return tGroup.DisplayName
    End Function

    Private Function insertOneFormulaBlock(nextItemToInsert As ISourceModelVariable, nextCell As IRange, axis As TimeAxis, sheetRepeatElements As List(Of MMElements), Optional elemComb As MMElements = Nothing) As IRange
        ' The range returned is where the next block begins; every caller continues from it.
        Return _ssPopulator.PlaceFormula(False, nextCell, nextItemToInsert, _options.FASTRowAnchorAllLinks, _options.SpacerRowAfterIngredients, axis, sheetRepeatElements, elemComb)
    End Function

    Friend Sub ApplyBordersForBalances()
        For Each kvp In _functionTree
            ' Only corkscrew variables that are not report lines, inputs or sums of the rows above
            ' get borders, on the axis recorded in the key.
            If kvp.Value.IsCorkscrew AndAlso Not kvp.Key.IsReportLine AndAlso Not kvp.Value.IsInput AndAlso Not kvp.Value.IsSumOfAbove Then
                applyBordersForBalanceOneAxis(kvp.Value, kvp.Key.Axis)
            End If
        Next
    End Sub
    Private Sub applyBordersForBalanceOneAxis(tVar As ISourceModelVariable, axis As TimeAxis)
        ' Variables without dimensions always use the single-block border, whatever the option
        ' says.
        If _options.OpeningBalancesTogether OrElse Not tVar.HasDimensions Then
            applyBordersForBalanceOneAxisOpeningBalancesTogether(tVar, axis)
        Else
            applyBordersForBalanceOneAxisOpeningBalancesSeparate(tVar, axis)
        End If
    End Sub
    Private Sub applyBordersForBalanceOneAxisOpeningBalancesSeparate(tVar As ISourceModelVariable, axis As TimeAxis)
        For Each elemComb In tVar.ElementCombinations(Nothing)
            applyBordersForBalanceOneAxisOpeningBalancesSeparateOneElemComb(tVar, axis, elemComb)
        Next
    End Sub

    ''' <summary>
    ''' The border runs from the smallest row among the variable and its local parts to the larger
    ''' of one row past each part and the closing-balance row. For example, a variable at row 10
    ''' with parts at 11 and 12 and closing at 14 gives start 10, end max(13, 14) = 14.
    ''' </summary>
    Private Sub applyBordersForBalanceOneAxisOpeningBalancesSeparateOneElemComb(tVar As ISourceModelVariable, axis As TimeAxis, elemComb As MMElements)

        Dim borderStart As Integer = Integer.MaxValue
        Dim borderEnd As Integer = Integer.MinValue
        Dim currRow = tVar.GetWhereInExcel(elemComb, False).Row
        ' Starting from Integer.MaxValue makes the variable's own row the initial top.
        If currRow < borderStart Then borderStart = currRow

        For Each partVar In tVar.UsedFunctionsLocal.Values
            currRow = partVar.GetWhereInExcel(elemComb, False).Row
            If borderStart > currRow Then borderStart = currRow
            ' Each part extends the bottom to one row below itself.
            If borderEnd < currRow + 1 Then borderEnd = currRow + 1
        Next
        currRow = tVar.GetWhereClosingInExcel(elemComb, False).Row
        If currRow > borderEnd Then
            borderEnd = currRow
        End If
        ' The worksheet comes from the axis-specific lookup, while the rows above come from the
        ' lookup without an axis.
        Dim tWks As IWorksheet = tVar.GetWhereInExcel(elemComb, False, axis).Worksheet
        ' Borders span the entire worksheet row, dotted and thin, with separate colours for top
        ' and bottom.
        Dim tTopBorder = tWks.Range(borderStart, 0).EntireRow.Borders(BordersIndex.EdgeTop)
        tTopBorder.Color = StyleApplier.BalanceTopBorderColour
        tTopBorder.LineStyle = LineStyle.Dot
        tTopBorder.Weight = BorderWeight.Thin
        Dim tBottomBorder = tWks.Range(borderEnd, 0).EntireRow.Borders(BordersIndex.EdgeBottom)
        tBottomBorder.Color = StyleApplier.BalanceBottomBorderColour
        tBottomBorder.LineStyle = LineStyle.Dot
        tBottomBorder.Weight = BorderWeight.Thin
    End Sub

    ''' <summary>
    ''' The top is the smaller of the variable's first row on this axis and each part's first row,
    ''' and the bottom is the variable's last row on this axis. For example, a variable spanning
    ''' rows 20 to 30 with a part starting at 18 gets borders from 18 to 30.
    ''' </summary>
    Private Sub applyBordersForBalanceOneAxisOpeningBalancesTogether(tVar As ISourceModelVariable, axis As TimeAxis)
        Dim borderStart As Integer
        Dim borderEnd As Integer

        Dim tWks As IWorksheet = tVar.GetWhereInExcel(Nothing, False, axis).Worksheet
        borderStart = tVar.FirstRowInExcel(axis)
        Dim currRow As Integer
        For Each partVar In tVar.UsedFunctionsLocal.Values
            currRow = partVar.FirstRowInExcel
            If currRow < borderStart Then borderStart = currRow
        Next
        borderEnd = tVar.LastRowInExcel(axis)
        Dim tTopBorder = tWks.Range(borderStart, 0).EntireRow.Borders(BordersIndex.EdgeTop)
        tTopBorder.Color = StyleApplier.BalanceTopBorderColour
        tTopBorder.LineStyle = LineStyle.Dot
        tTopBorder.Weight = BorderWeight.Thin
        Dim tBottomBorder = tWks.Range(borderEnd, 0).EntireRow.Borders(BordersIndex.EdgeBottom)
        tBottomBorder.Color = StyleApplier.BalanceBottomBorderColour
        tBottomBorder.LineStyle = LineStyle.Dot
        tBottomBorder.Weight = BorderWeight.Thin
    End Sub
End Class
