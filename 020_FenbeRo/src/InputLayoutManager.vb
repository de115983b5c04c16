''' <summary>
''' Lays out a model's inputs on workbook sheets: a constants sheet, a series sheet for the primary
''' time axis with one more sheet per other axis, and the template's table-input sheet for groups in
''' table layout. The public methods walk the group tree in _myGroups, the inputs group first and
''' then the other top-level groups, and pass each qualifying variable to the
''' SpreadsheetStructureAdder, which writes its rows. Each writer appends at the sheet's current
''' row, so the order of calls fixes the vertical order of sections. When _groupSections is set,
''' each section is wrapped in outline start and stop calls at the current row. The series methods
''' return the sheets they filled, each with its axis, and store on each sheet the variables placed
''' by groups other than the inputs group.
''' </summary>
Friend Class InputLayoutManager

    ''' <summary>
    ''' Workbook name of the cell where the constants sheet starts writing. The "InputChanges"
    ''' formula counts from this cell down the same column.
    ''' </summary>
    Public Const RangeNameFirstDifferenceCell As String = "FirstDifferenceCell"

    Private _ssPopulator As SpreadsheetStructureAdder
    Private _myGroups As MMGroups
    ''' <summary>
    ''' Taken from _myGroups.InputsGroup in the constructor. It supplies the tab colour and owner
    ''' group of the extra series sheets, the first block of every series sheet and the collapsed
    ''' state of the outer outline on the constants sheet.
    ''' </summary>
    Private _inputGroup As MMGroup
    ''' <summary>
    ''' Searched by name in insertScenarioSelectorDependent to find the formula that a scenario
    ''' selector is placed below.
    ''' </summary>
    Private _formulasNotReportLines As List(Of ISourceModelVariable)
    ''' <summary>
    ''' Only the TimeStep of each non-primary axis's period is read, to name that axis's sheet. An
    ''' axis missing from this dictionary makes the lookup throw KeyNotFoundException.
    ''' </summary>
    Private _timeLines As Dictionary(Of TimeAxis, TimePeriod)
    Private _groupSections As Boolean


    Public Sub New(populator As SpreadsheetStructureAdder, groups As MMGroups, formulas As List(Of ISourceModelVariable), _
                   timeLines As Dictionary(Of TimeAxis, TimePeriod), groupSections As Boolean)
        _ssPopulator = populator
        _myGroups = groups
        _formulasNotReportLines = formulas
        _timeLines = timeLines
        _groupSections = groupSections
        _inputGroup = _myGroups.InputsGroup

    End Sub

    Private Shared Function onThisAxis(pInput As ISourceModelVariable, axis As TimeAxis) As Boolean
        Return pInput.MainAxis = axis
    End Function

    ''' <summary>
    ''' The constants stay on the series sheets in this layout (seriesOnly False) because no
    ''' separate constants sheet is built. For axes {Primary, X}, the result holds the primary sheet
    ''' mapped to Primary and one new sheet mapped to X. If axes is Nothing or has one entry, only
    ''' the primary sheet is filled.
    ''' </summary>
    Public Function PopulateBookOneSheetInputs(ActualsInReportFormat As Boolean, axes As List(Of TimeAxis), UseNamedRangeIfExists As Boolean, _
                                  headerVarsTable As List(Of ISourceModelVariable)) As Dictionary(Of WorksheetExtended, TimeAxis)


        Dim primarySeriesSheet As WorksheetExtended = _ssPopulator.Worksheets(GlobalConstants.SingleInputSheetName)

        ' Returns Nothing when there are fewer than two axes. The loop below runs only when Count
        ' > 1, so the Nothing is never indexed.
        Dim nonPrimarySeriesSheets As Dictionary(Of TimeAxis, WorksheetExtended) = createNonPrimaryInputSeriesSheets(axes, primarySeriesSheet)

        Dim result As New Dictionary(Of WorksheetExtended, TimeAxis)

        populateBookInputs(primarySeriesSheet, ActualsInReportFormat, TimeAxis.Primary, False, UseNamedRangeIfExists, headerVarsTable)
        result.Add(primarySeriesSheet, TimeAxis.Primary)

        If axes IsNot Nothing AndAlso axes.Count > 1 Then
            For Each tAxis In axes.Where(Function(x) x <> TimeAxis.Primary)
                Dim tSheet As WorksheetExtended = nonPrimarySeriesSheets(tAxis)
                populateBookInputs(tSheet, ActualsInReportFormat, tAxis, False, UseNamedRangeIfExists, headerVarsTable)
                result.Add(tSheet, tAxis)
            Next
        End If

        Return result

    End Function

    ''' <summary>
    ''' Fills the "InpC" constants sheet first. It then fills the series sheets with seriesOnly
    ''' True, so constants appear only on InpC and are left off the series sheets.
    ''' </summary>
    Public Function PopulateBookOneSheetConstantsInputs(ActualsInReportFormat As Boolean, axes As List(Of TimeAxis), UseNamedRangeIfExists As Boolean, _
                                  headerVarsTable As List(Of ISourceModelVariable)) As Dictionary(Of WorksheetExtended, TimeAxis)

        Dim constsSheet As WorksheetExtended = _ssPopulator.Worksheets("InpC")
        Dim primarySeriesSheet As WorksheetExtended = _ssPopulator.Worksheets(GlobalConstants.SingleInputSheetName)

        Dim tableInputsSheet As WorksheetExtended
        If _ssPopulator.Worksheets.Contains("InpT") Then tableInputsSheet = _ssPopulator.Worksheets("InpT")

        Dim result As New Dictionary(Of WorksheetExtended, TimeAxis)

        populateBookConstInputs(constsSheet, UseNamedRangeIfExists)

        ' The extra axis sheets are added after InpC is filled, with the primary series sheet
        ' passed to AddSheet.
        Dim nonPrimarySeriesSheets As Dictionary(Of TimeAxis, WorksheetExtended) = createNonPrimaryInputSeriesSheets(axes, primarySeriesSheet)

        populateBookInputs(primarySeriesSheet, ActualsInReportFormat, TimeAxis.Primary, True, UseNamedRangeIfExists, headerVarsTable)
        result.Add(primarySeriesSheet, TimeAxis.Primary)

        If axes IsNot Nothing AndAlso axes.Count > 1 Then
            For Each tAxis In axes.Where(Function(x) x <> TimeAxis.Primary)
                Dim tSheet As WorksheetExtended = nonPrimarySeriesSheets(tAxis)
                populateBookInputs(tSheet, ActualsInReportFormat, tAxis, True, UseNamedRangeIfExists, headerVarsTable)
                result.Add(tSheet, tAxis)
            Next
        End If

        Return result

    End Function

    ''' <summary>
    ''' Quarter gives "InpS - Q" and Year gives "InpS - Y". Any other step falls back to "InpS".
    ''' </summary>
    Private Function inpSName(pTimePeriod As timeStep) As String

        Select Case pTimePeriod
            Case timeStep.Month
                Return "InpS - M"
            Case timeStep.Quarter
                Return "InpS - Q"
            Case timeStep.SemiAnnual
                Return "InpS - Semi"
            Case timeStep.Year
                Return "InpS - Y"
            Case Else
                Return "InpS"
        End Select

    End Function

    ''' <summary>
    ''' Each new sheet is tagged with its axis and with the inputs group, so later code can tell
    ''' which axis the sheet serves. A duplicate non-primary axis in the list makes result.Add throw
    ''' ArgumentException.
    ''' </summary>
    Private Function createNonPrimaryInputSeriesSheets(axes As List(Of TimeAxis), primarySeriesSheet As WorksheetExtended) As Dictionary(Of TimeAxis, WorksheetExtended)

        If axes Is Nothing OrElse axes.Count < 2 Then Return Nothing

        Dim result As New Dictionary(Of TimeAxis, WorksheetExtended)
        Dim xls As IWorkbookExtended = primarySeriesSheet.Parent
        For Each tAxis In axes.Where(Function(x) x <> TimeAxis.Primary)
            Dim tSheet As WorksheetExtended = xls.AddSheet(primarySeriesSheet, inpSName(_timeLines(tAxis).TimeStep), _inputGroup.TabOrHeadingColour)
            tSheet.TimeAxis = tAxis
            tSheet.AssociatedTopLevelGroup = _inputGroup
            result.Add(tAxis, tSheet)
        Next
        Return result

    End Function

    ''' <summary>
    ''' Writes in a fixed order: the inputs group's own variables, then its child groups by
    ''' PositionInParent, then each other top-level group with its direct child groups, then the
    ''' fixed-constants group last. It ends by setting the "InputChanges" formula over the written
    ''' rows.
    ''' </summary>
    Private Sub populateBookConstInputs(sheetToPopulate As WorksheetExtended, useNamedRangeIfExists As Boolean)

        ' Both names used here, this one and "InputChanges", must exist on the sheet, or the
        ' lookups fail.
        Dim rFirstDiff As SpreadsheetGear.IRange = sheetToPopulate.Names(RangeNameFirstDifferenceCell).RefersToRange
        sheetToPopulate.SetRow(rFirstDiff.Row)

        ' PopulateConstantsSheet in original code (ModelMaker.pas)
        Dim inputsGroup As MMGroup = _myGroups.Where(Function(x) x.IsInputsGroup).FirstOrDefault

        ' With no inputs group nothing is written and the "InputChanges" formula is left unset.
        ' Only a telemetry issue records the problem.
        If inputsGroup Is Nothing Then
            Telemetry.SubmitIssue("No input group found", _myGroups)
            Exit Sub
        End If

        'Output any variables that belong directly to this group
        populateOneGroupInpC(sheetToPopulate, inputsGroup, False, _formulasNotReportLines, _ssPopulator, False, useNamedRangeIfExists, New MMElements)

        For Each tGroup As MMGroup In inputsGroup.Children.OfType(Of MMGroup).OrderBy(Function(x) x.PositionInParent)
            If tGroup.SheetRepeatsForElems Then
                ' A repeating group is written once for each element combination, and the
                ' combination is passed as elemsOnly. The fixed-constants group is skipped in both
                ' branches because it is written once at the end.
                For Each repForElements As MMElements In tGroup.SheetRepeatsForElemsOf.AllCombinations
                    If Not tGroup.IsModelFixedConstantsGroup Then
                        populateOneGroupInpC(sheetToPopulate, tGroup, False, _formulasNotReportLines, _ssPopulator, True, useNamedRangeIfExists, repForElements)
                    End If
                Next
            Else
                If Not tGroup.IsModelFixedConstantsGroup Then
                    populateOneGroupInpC(sheetToPopulate, tGroup, False, _formulasNotReportLines, _ssPopulator, True, useNamedRangeIfExists, New MMElements)
                End If
            End If
        Next

        ' Opens the outer outline one row below the cursor. The matching StopGrouping comes after
        ' the fixed constants, so every later section nests inside it.
        If _groupSections Then SectionGrouper.StartGrouping(sheetToPopulate, sheetToPopulate.CurrentRowZeroBased + 1)

        ' These top-level groups are taken in the collection's own order, not by PositionInParent.
        For Each group1 As MMGroup In _myGroups.Where(Function(x) x.Parent Is Nothing AndAlso Not x.IsInputsGroup)

            If _groupSections Then SectionGrouper.StartGrouping(sheetToPopulate, sheetToPopulate.CurrentRowZeroBased + 1)

            ' populateSubGroups is False so that each direct child group gets its own outline in
            ' the loop below. Deeper levels are reached by the True passed at that level.
            populateOneGroupInpC(sheetToPopulate, group1, False, _formulasNotReportLines, _ssPopulator, False, useNamedRangeIfExists, New MMElements)

            If group1.HasChildGroups Then
                For Each currentgroup2 As MMGroup In group1.Children.OfType(Of MMGroup).OrderBy(Function(x) x.PositionInParent)

                    If _groupSections Then SectionGrouper.StartGrouping(sheetToPopulate, sheetToPopulate.CurrentRowZeroBased + 1)

                    If Not currentgroup2.IsModelFixedConstantsGroup Then
                        populateOneGroupInpC(sheetToPopulate, currentgroup2, False, _formulasNotReportLines, _ssPopulator, True, _
                                          useNamedRangeIfExists, New MMElements)
                    End If

                    If _groupSections Then SectionGrouper.StopGrouping(sheetToPopulate, sheetToPopulate.CurrentRowZeroBased, currentgroup2.IsCollapsedByDefault)

                Next
            End If

            If _groupSections Then SectionGrouper.StopGrouping(sheetToPopulate, sheetToPopulate.CurrentRowZeroBased, group1.IsCollapsedByDefault)

        Next

        ' Only the first fixed-constants group is written. asConstantsNoScenarios True makes all
        ' its inputs, including those in subgroups, plain inputs with no scenario columns.
        Dim FixedConstants As IEnumerable(Of MMGroup) = (From gr As MMGroup In _myGroups
                                                        Where gr.IsModelFixedConstantsGroup)

        If FixedConstants.Any Then
            populateOneGroupInpC(sheetToPopulate, FixedConstants.First, True, _formulasNotReportLines, _ssPopulator, True, _
                              useNamedRangeIfExists, New MMElements)
        End If


        If _groupSections Then SectionGrouper.StopGrouping(sheetToPopulate, sheetToPopulate.CurrentRowZeroBased(), _inputGroup.IsCollapsedByDefault)

        ' Counts cells equal to the literal "tu" from the first-difference cell down to the
        ' current row. Example: first-difference cell C5 and zero-based current row 40 give
        ' =COUNTIF($C$5:$C$41, "tu").
        FormulaPutter.SetFormula(sheetToPopulate.Names("InputChanges").RefersToRange, "= COUNTIF( " & rFirstDiff.Address & ":" & sheetToPopulate.Cells(sheetToPopulate.CurrentRowZeroBased, rFirstDiff.Column).Address & ", ""tu"" )")

    End Sub

    ''' <summary>
    ''' Writes the constant variables of one time-layout group. The steps are an optional title, the
    ''' constants sorted by YCoordinate with the chosen row type for each, and then, if asked, each
    ''' child group recursively. Groups of any other layout are ignored.
    ''' </summary>
    Private Shared Sub populateOneGroupInpC(sheetToPopulate As WorksheetExtended, tGroup As MMGroup, asConstantsNoScenarios As Boolean, _
                                            formulasNotReportLines As List(Of ISourceModelVariable), ssPopulator As SpreadsheetStructureAdder, _
                                            populateSubGroups As Boolean, useNamedRangeIfExists As Boolean, elemsOnly As MMElements)

        'ExportLayer.PopulateOneGroupInput (ModelMaker.pas)

        If tGroup.GroupXAxisType <> SheetXAxisType.Time Then Exit Sub

        Dim RowsAdded As Integer = 0

        Dim InpsAsConstants As Boolean
        Dim thisGroupIsWithinModelFixedConstantsGroup As Boolean = tGroup.IsInModelFixedConstantsGroup
        ' Constant mode is inherited. It holds when the caller forces it or when the group sits
        ' inside the fixed-constants group, and it is passed down so it applies to the whole
        ' subtree.
        If asConstantsNoScenarios Then InpsAsConstants = True Else InpsAsConstants = thisGroupIsWithinModelFixedConstantsGroup

        ' If this check finds no variable child for the given elements, nothing is written: no
        ' title, no rows and no subgroups.
        If tGroup.HasVariableAsChild(True, True, True, elemsOnly) Then

            Dim groupIsConstantsGroup As Boolean = tGroup.IsInModelFixedConstantsGroup

            ' Top-level groups, and groups with no children, get no title here.
            If inputGroupNeedsATitle(tGroup, True, False, TimeAxis.Main) Then
                ssPopulator.AddLeftHandTitle(sheetToPopulate.FullName, tGroup.DisplayName, _
                                             ModelMakerOptions.Instance.BlankRowsBeforeSection, 0, tGroup.NestingDepth - 1, tGroup)

            End If

            Dim candidateVars As IEnumerable(Of ISourceModelVariable) = _
                From currentInput As ISourceModelVariable In tGroup.Children.OfType(Of ISourceModelVariable)()
                Where currentInput.IsConstant AndAlso
                      currentInput.SourceModelInternal = False

            Dim orderedChildVars As List(Of ISourceModelVariable)
            ' When simple calculations may sit among inputs and the group is under the inputs
            ' group, non-input constants (calculated rows) are kept too. Otherwise only inputs and
            ' input expressions remain.
            If ModelMakerOptions.AllowSimpleCalcsInputs AndAlso tGroup.UltimateParent.IsInputsGroup Then
                orderedChildVars = (From currentInput As ISourceModelVariable In candidateVars
                                    Order By currentInput.YCoordinate
                                    Select currentInput).ToList
            Else
                orderedChildVars = (From currentInput As ISourceModelVariable In candidateVars
                                    Where currentInput.IsInput OrElse currentInput.IsInputExpression
                                    Order By currentInput.YCoordinate
                                    Select currentInput).ToList
            End If


            Dim prevInput As ISourceModelVariable = Nothing

            For Each thisFunction As ISourceModelVariable In orderedChildVars

                ' Adds one blank row when this or the previous variable has dimensions, never
                ' before the first. For plain A, dimensioned B and plain C, one blank row goes
                ' before B and another before C.
                If needToAddSpacingBeforeDimensionedInput(thisFunction, prevInput) Then sheetToPopulate.SkipRows(1)


                Dim insertAxis As TimeAxis
                ' Variables computed separately per axis go on their own main axis. All others go
                ' on the primary axis.
                If thisFunction.SeparateCalcsForEachAxis Then
                    insertAxis = thisFunction.MainAxis
                Else
                    insertAxis = TimeAxis.Primary
                End If
                RowsAdded += addedForAnAxis(InpsAsConstants, ssPopulator, sheetToPopulate, thisFunction, insertAxis, _
                                            useNamedRangeIfExists, elemsOnly)
                prevInput = thisFunction
            Next

            If populateSubGroups AndAlso tGroup.HasChildGroups Then
                ' Subgroups are visited in Children order, not by PositionInParent. Passing
                ' InpsAsConstants keeps constant mode for the whole subtree.
                For Each currentgroup As MMGroup In DirectCast(tGroup.Children, IEnumerable).OfType(Of MMGroup)

                    populateOneGroupInpC(sheetToPopulate, currentgroup, InpsAsConstants, formulasNotReportLines, ssPopulator, True, _
                                         useNamedRangeIfExists, elemsOnly)

                Next
            End If

        End If

    End Sub


    ''' <summary>
    ''' Chooses the row type and returns the row count reported by the adder. A plain input is used
    ''' in constant mode, or when simple calculations are allowed and the variable is neither an
    ''' input nor a placeholder. A scenario input is used otherwise. For example, a calculated
    ''' constant outside constant mode with the option on gets a plain row.
    ''' </summary>
    Private Shared Function addedForAnAxis(childrenAsConstantsNotScenarios As Boolean, ssPopulator As SpreadsheetStructureAdder, sheetToPopulate As WorksheetExtended, _
                                           thisFunction As ISourceModelVariable, insertAxis As TimeAxis, useNamedRangeIfExists As Boolean, elemsOnly As MMElements) As Integer

        If childrenAsConstantsNotScenarios OrElse (ModelMakerOptions.AllowSimpleCalcsInputs AndAlso Not thisFunction.IsInput AndAlso Not thisFunction.IsPlaceholder) Then
            Return ssPopulator.AddInput(sheetToPopulate, thisFunction, insertAxis, useNamedRangeIfExists, elemsOnly, True)
        Else
            Return ssPopulator.AddScenarioInput(sheetToPopulate, thisFunction, insertAxis, useNamedRangeIfExists, elemsOnly)
        End If

    End Function

    Private Shared Function inputGroupNeedsATitle(tGroup As MMGroup, checkForConstants As Boolean, checkForSeries As Boolean, axis As TimeAxis) As Boolean
        ' Top-level groups and empty groups never get a title, whatever their variables.
        If tGroup.Parent Is Nothing OrElse
                tGroup.Children Is Nothing OrElse
                Not tGroup.Children.Any Then Return False

        Return tGroup.HasInputOrPlaceholderAsChild(True, checkForConstants, checkForSeries, axis)
    End Function

    Private Shared Function needToAddSpacingBeforeDimensionedInput(thisFunction As ISourceModelVariable, prevInput As ISourceModelVariable) As Boolean
        If prevInput Is Nothing Then Return False
        If thisFunction.HasDimensions OrElse prevInput.HasDimensions Then Return True
        Return False
    End Function

    ''' <summary>
    ''' The inputs group is written first and its results are not kept. PlaceholdersAdded is reset
    ''' afterwards, so it collects every variable returned for the other top-level groups on this
    ''' axis. Constants count toward a group's selection only when seriesOnly is False.
    ''' </summary>
    Private Sub populateBookInputs(sheetToPopulate As WorksheetExtended, ActualsInReportFormat As Boolean, axis As TimeAxis, seriesOnly As Boolean, _
                                       useNamedRangeIfExists As Boolean, headerVars As List(Of ISourceModelVariable))

        'Output InputLayer

        populateBookInputsGroup(sheetToPopulate, axis, _inputGroup, seriesOnly, Nothing, useNamedRangeIfExists, headerVars)

        sheetToPopulate.PlaceholdersAdded = New List(Of ISourceModelVariable)

        For Each tGroup As MMGroup In From gr As MMGroup In _myGroups
                                    Where (gr.Parent Is Nothing AndAlso gr.TimeAxis = axis AndAlso Not gr.IsInputsGroup AndAlso _
                                    gr.HasInputOrPlaceholderAsChild(True, Not seriesOnly, True, axis))

            ' Actuals groups are left off these sheets when actuals are shown in report format.
            If ActualsInReportFormat AndAlso tGroup.IsActualsGroup Then Continue For
            sheetToPopulate.PlaceholdersAdded.AddRange(populateBookInputsGroup(sheetToPopulate, axis, tGroup, seriesOnly, _
                                                        Nothing, useNamedRangeIfExists, headerVars))

        Next

    End Sub

    ''' <summary>
    ''' Chooses the layout by the group's x-axis type. Table groups are written only for the primary
    ''' axis and return an empty list otherwise. A time group is skipped when it has neither a
    ''' qualifying input nor a table section. Any other type throws.
    ''' </summary>
    Private Function populateBookInputsGroup(sheetToPopulate As WorksheetExtended, axis As TimeAxis, tGroup As MMGroup, seriesOnly As Boolean, _
                             onlyElements As MMElements, useNamedRangeIfExists As Boolean, headerVars As List(Of ISourceModelVariable)) As List(Of ISourceModelVariable)
        'ExportLayer.PopulateBookInputGroup
        Select Case tGroup.GroupXAxisType
            Case SheetXAxisType.Table
                If Not axis = TimeAxis.Primary Then Return New List(Of ISourceModelVariable)
                Return populateBookInputsGroupTable(sheetToPopulate, axis, tGroup, seriesOnly, useNamedRangeIfExists, headerVars)
            Case SheetXAxisType.Time

                If tGroup.HasInputOrPlaceholderAsChild(True, Not seriesOnly, True, axis) = False AndAlso
                    tGroup.HasTableSection(True) = False Then
                    Return New List(Of ISourceModelVariable)
                End If

                Return populateBookInputsGroupTime(sheetToPopulate, axis, tGroup, onlyElements, seriesOnly, useNamedRangeIfExists)
            Case Else
                Throw New InvalidOperationException
        End Select

    End Function

    ''' <summary>
    ''' Table rows go to the workbook's table-input sheet, not to sheetToPopulate. sheetToPopulate
    ''' is only passed on to child groups, and a time-layout child writes its rows there.
    ''' </summary>
    Private Function populateBookInputsGroupTable(sheetToPopulate As WorksheetExtended, axis As TimeAxis, tGroup As MMGroup, seriesOnly As Boolean, useNamedRangeIfExists As Boolean, _
                                                    headerVars As List(Of ISourceModelVariable)) As List(Of ISourceModelVariable)

        If sheetToPopulate Is Nothing Then Throw New ArgumentNullException("sheetToPopulate")
        If tGroup Is Nothing Then Throw New ArgumentNullException("tGroup")

        Dim tTableInputSheet As WorksheetExtended = _ssPopulator.Workbook.WorksheetsExtended.TableInputSheet
        If tTableInputSheet Is Nothing Then
            ' Raised when a table group exists but the template has no table-input sheet. The
            ' variable given is the group's first variable child, or Nothing if it has none.
            Throw New CalmetoTableException(tGroup.Children.OfType(Of ISourceModelVariable).FirstOrDefault, _
                                            "Your model contains some inputs that are designated as in table layout, but the formatting template does not contain an input sheet for tables.")
        End If

        ' Set again after each child group, so the first variable after a nested group starts a
        ' new heading block in AddTableInput.
        Dim firstVariable As Boolean = True

        Dim tInputHeadingRange As SpreadsheetGear.IRange = Nothing

        Dim result As New List(Of ISourceModelVariable)

        _ssPopulator.AddLeftHandTitle(tTableInputSheet.Name, tGroup.DisplayName.ToUpper, ModelMakerOptions.Instance.BlankRowsBeforeSection, 0, tGroup.NestingDepth - 1, tGroup)

        If _groupSections AndAlso Not tGroup.IsInputsGroup Then SectionGrouper.StartGrouping(tTableInputSheet, tTableInputSheet.CurrentRowZeroBased)

        If tGroup.Children IsNot Nothing Then

            For tIndex As Integer = 0 To tGroup.Children.Count - 1

                Dim tChildObject As Object = tGroup.Children(tIndex)

                Dim tGroupChild As MMGroup = TryCast(tChildObject, MMGroup)
                If tGroupChild IsNot Nothing Then
                    result.AddRange(populateBookInputsGroup(sheetToPopulate, axis, tGroupChild, seriesOnly, Nothing, useNamedRangeIfExists, headerVars))
                    firstVariable = True
                End If

                Dim tVariableChild As ISourceModelVariable = TryCast(tChildObject, ISourceModelVariable)
                If tVariableChild IsNot Nothing Then
                    If tVariableChild.IsInput OrElse tVariableChild.IsPlaceholder Then
                        Dim addedInputHeadingRange As SpreadsheetGear.IRange = _ssPopulator.AddTableInput(tTableInputSheet, tVariableChild, tGroup.DimensionsAcross, firstVariable, useNamedRangeIfExists, headerVars)
                        ' The last heading returned is kept, so variables after it link to that
                        ' same heading. If the first call returns Nothing, the link is Nothing
                        ' until a heading is returned.
                        If addedInputHeadingRange IsNot Nothing Then
                            tInputHeadingRange = addedInputHeadingRange
                        End If
                        'Add backlink
                        tVariableChild.TableHeadingRange = tInputHeadingRange

                        firstVariable = False
                        result.Add(tVariableChild)
                    End If
                End If
            Next
        End If

        ' The outline ends two rows above the current row, so the last two rows written stay
        ' outside it.
        If _groupSections AndAlso Not tGroup.IsInputsGroup Then SectionGrouper.StopGrouping(tTableInputSheet, tTableInputSheet.CurrentRowZeroBased - 2, tGroup.IsCollapsedByDefault)

        Return result

    End Function

    ''' <summary>
    ''' Writes one time-layout group in child order, recursing into child groups. When onlyElements
    ''' is given, dimensioned variables covering those elements get subscripted rows for that
    ''' combination. Returns each variable placed once.
    ''' </summary>
    Private Function populateBookInputsGroupTime(sheetToPopulate As WorksheetExtended, axis As TimeAxis, tGroup As MMGroup, onlyElements As MMElements, _
                                                ByVal seriesOnly As Boolean, useNamedRangeIfExists As Boolean) As List(Of ISourceModelVariable)

        'Output all inputs/Constants, including any groups contained directly within this group

        Dim result As New List(Of ISourceModelVariable)

        Dim tGroupTitle As String
        If onlyElements Is Nothing Then
            tGroupTitle = tGroup.DisplayName
        Else
            ' A restricted pass shows the group name followed by its element list in brackets, so
            ' repeated passes of one group can be told apart.
            tGroupTitle = String.Concat(tGroup.DisplayName, " (", onlyElements.AsCommaSeparatedList, ")")
        End If

        ' The inputs group gets no title and no outline, because it forms the top of the sheet.
        If tGroup.IsInputsGroup = False Then

            _ssPopulator.AddLeftHandTitle(sheetToPopulate, tGroupTitle, ModelMakerOptions.Instance.BlankRowsBeforeSection, 0, tGroup.NestingDepth - 1, tGroup)

            If _groupSections Then SectionGrouper.StartGrouping(sheetToPopulate, sheetToPopulate.CurrentRowZeroBased)

        End If


        For tIndex As Integer = 0 To tGroup.Children.Count - 1

            Dim tChildObject As Object = tGroup.Children(tIndex)

            Dim tGroupChild As MMGroup = TryCast(tChildObject, MMGroup)
            If tGroupChild IsNot Nothing Then
                ' An actuals child in report format is written once per combination of the
                ' alternative-type dimensions that its variables use, nested groups included.
                If tGroupChild.IsActualsGroup AndAlso ModelMakerOptions.ActualsInputsInReportFormat Then
                    Dim reportElems As List(Of MMElements) = reportElemCombsForGroup(tGroupChild)
                    For Each tElem As MMElements In reportElems
                        result.AddRange(populateBookInputsGroup(sheetToPopulate, axis, tGroupChild, seriesOnly, tElem, useNamedRangeIfExists, New List(Of ISourceModelVariable)))
                    Next
                ElseIf tGroupChild.SheetRepeatsForElems Then
                    For Each repForElems As MMElements In tGroupChild.SheetRepeatsForElemsOf.AllCombinations
                        result.AddRange(populateBookInputsGroup(sheetToPopulate, axis, tGroupChild, seriesOnly, repForElems, useNamedRangeIfExists, New List(Of ISourceModelVariable)))
                    Next
                Else
                    ' Other child groups keep this call's element restriction.
                    result.AddRange(populateBookInputsGroup(sheetToPopulate, axis, tGroupChild, seriesOnly, onlyElements, useNamedRangeIfExists, New List(Of ISourceModelVariable)))
                End If
            End If

            Dim tVariableChild As ISourceModelVariable = TryCast(tChildObject, ISourceModelVariable)
            If tVariableChild IsNot Nothing Then
                If inputOnRightAxis(tVariableChild, axis, seriesOnly) Then

                    ' Without a matching restriction, a full row is written with spacing after it.
                    ' With one, only the subscripted row for that combination is written, and the
                    ' variable is added to the result once even when several passes place it.
                    If onlyElements Is Nothing OrElse hasElement(tVariableChild, onlyElements) = False Then
                        _ssPopulator.AddInput(sheetToPopulate, tVariableChild, axis, useNamedRangeIfExists, New MMElements, _
                                              needsSpaceAfter(tGroup.Children, tIndex))
                        result.Add(tVariableChild)
                    Else
                        _ssPopulator.AddInputSubscripted(sheetToPopulate, tVariableChild, onlyElements, axis, useNamedRangeIfExists)
                        If Not result.Contains(tVariableChild) Then result.Add(tVariableChild)
                    End If

                    ' The selector is placed below its dependent formula, and one more blank row
                    ' is skipped after it.
                    If ModelMakerOptions.SelectionBelowNotSeparateBlock AndAlso tVariableChild.HasScenarioSelectorDependent Then
                        insertScenarioSelectorDependent(sheetToPopulate, tVariableChild.MainAxis, tVariableChild.ScenarioSelectorDependentName)
                        sheetToPopulate.SkipRows(1)
                    End If

                End If
            End If
        Next

        If _groupSections AndAlso Not tGroup.IsInputsGroup Then SectionGrouper.StopGrouping(sheetToPopulate, sheetToPopulate.CurrentRowZeroBased - 2, tGroup.IsCollapsedByDefault)

        Return result

    End Function


    Private Sub insertScenarioSelectorDependent(sheetToPopulate As WorksheetExtended, mainAxis As TimeAxis, scenarioSelectorDependentName As String)

        ' SingleOrDefault throws if more than one formula has this name. No selector is placed
        ' when none matches, or when the matching formula uses no other formula.
        Dim varSelDependent As ISourceModelVariable = _formulasNotReportLines.SingleOrDefault(Function(x) x.Name = scenarioSelectorDependentName)
        If varSelDependent IsNot Nothing AndAlso varSelDependent.UsedFunctions.Any Then
            Dim lastRow As Integer = varSelDependent.UsedFunctions.First.Value.LastRowInExcel
            ' The selector goes one row below the last row of the first formula that the
            ' dependent formula uses. The cursor then moves to the row after the selector.
            Dim rInsert As SpreadsheetGear.IRange = sheetToPopulate.Cells(lastRow + 1, 0)
            _ssPopulator.PlaceScenarioSelector(rInsert, mainAxis, Nothing, False, New List(Of MMElements), varSelDependent)
            sheetToPopulate.SetRow(rInsert.Row + 1)
        End If

    End Sub

    ''' <summary>
    ''' Returns True unless the child is the last one or the next child is a group. For children [A,
    ''' B, G], A gets a space and B does not.
    ''' </summary>
    Private Function needsSpaceAfter(children As GroupChildren, i As Integer) As Boolean

        If children Is Nothing OrElse Not children.Any Then Return False
        If i >= (children.Count - 1) Then Return False
        If TypeOf children(i + 1) Is MMGroup Then Return False
        Return True

    End Function

    ''' <summary>
    ''' True only when the variable has dimensions and every element's parent dimension is one of
    ''' them. Nothing or an empty set gives False. For example, element North of Region on a
    ''' variable with Region and Product gives True.
    ''' </summary>
    Private Shared Function hasElement(tVar As ISourceModelVariable, onlyElements As MMElements) As Boolean

        If Not tVar.HasDimensions OrElse onlyElements Is Nothing OrElse Not onlyElements.Any Then Return False

        For Each tElem As MMElement In onlyElements
            Dim tDim As MMDimension = tElem.Parent
            If Not tVar.Dimensions.Contains(tDim) Then Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' Collects each alternative-type dimension once across the group's variables, nested ones
    ''' included, and returns every element combination of those dimensions.
    ''' </summary>
    Private Function reportElemCombsForGroup(grp As MMGroup) As List(Of MMElements)

        Dim tDimsInGroup As New MMDimensions()
        For Each tvar As ISourceModelVariable In VariablesInGroup(grp)
            If tvar.HasDimensions Then
                For Each tDim As MMDimension In tvar.Dimensions
                    If tDim.AlternativesOrSegments = SubscriptTreatmentType.Alternatives AndAlso
                       Not tDimsInGroup.Contains(tDim) Then
                        tDimsInGroup.Add(tDim)
                    End If
                Next tDim
            End If
        Next tvar

        Return tDimsInGroup.AllCombinations

    End Function

    ''' <summary>
    ''' Depth-first in child order: a nested group's variables come before the siblings that follow
    ''' it.
    ''' </summary>
    Private Shared Function VariablesInGroup(pGroup As MMGroup) As List(Of ISourceModelVariable)

        Dim result As New List(Of ISourceModelVariable)

        For Each gc As Object In pGroup.Children
            Dim tVar As ISourceModelVariable = TryCast(gc, ISourceModelVariable)
            Dim tGroup As MMGroup = TryCast(gc, MMGroup)
            If tGroup IsNot Nothing Then
                result.AddRange(VariablesInGroup(tGroup))
            End If
            If tVar IsNot Nothing Then
                result.Add(tVar)
            End If
        Next gc

        Return result

    End Function

    ''' <summary>
    ''' A variable qualifies when it is an input on this axis and not internal to the source model.
    ''' With seriesOnly, constants are also excluded, so a constant input on the axis qualifies for
    ''' InpC sheets but not for series-only sheets.
    ''' </summary>
    Private Shared Function inputOnRightAxis(thisFunction As ISourceModelVariable, axis As TimeAxis, seriesOnly As Boolean) As Boolean
        Dim basicallyIsInput As Boolean = thisFunction.IsInput And
                                          onThisAxis(thisFunction, axis) AndAlso
                                          thisFunction.SourceModelInternal = False
        If seriesOnly Then
            Return (basicallyIsInput AndAlso
                    thisFunction.IsConstant = False)
        Else
            Return basicallyIsInput
        End If
    End Function

End Class
