' Lays out a spreadsheet model from a tree of source variables by calling layout helpers in a
' fixed order: optimisation check inputs, input sheets, optimisation copy and paste blocks,
' calculations, reports, counterflow styling, and finally formula text. The constructor stores the
' groups, options and timelines. InsertFormulas then stores the variable tree and the structure
' adder in fields that the private steps read, so those steps only work after it has run. Formulas
' are written last, once every variable has a cell position. Two shared helpers turn a formula
' into a quoted argument of an ExcelLink( call and back again.
Imports FenbeRo.SpreadsheetGearFunctions
Imports SpreadsheetGear
Public Class FormulaInserter

    ''' <summary>
    ''' Defaults to unwrapping first, so wrapping an already wrapped formula does not nest a second
    ''' call.
    ''' </summary>
    Public Shared Function WrapInNFunction(v As String) As String
        Return WrapInNFunction(v, True)
    End Function

    Public Shared Function WrapInNFunction(v As String, dontIfAlreadyWrapped As Boolean) As String
        If dontIfAlreadyWrapped Then
            v = UnwrapFromNFunction(v)
        End If
        ' Double quotes inside the formula become double backticks so the text stays one string
        ' literal, and UnwrapFromNFunction reverses this. For example, "=A1" gives
        ' =ExcelLink("=A1").
        Return "=" & wrapperFunction & """" & v.Replace("""", "``") & """" & ")"
    End Function

    Public Shared Function UnwrapFromNFunction(v As String) As String
        ' A leading "=@" is reduced to "=" so that the "@" prefix does not stop the wrapper from
        ' being recognised.
        If v.StartsWith("=@") Then
            v = "=" & v.Substring(2)
        End If
        Dim w As String = If(v.StartsWith("="), v.Substring(1), v)
        ' The prefix test ignores case. The length test requires more than 12 characters after the
        ' "=", which is the 10-character prefix plus the closing parenthesis plus at least one
        ' more character. For example, ExcelLink("=A1") has 16 characters, so the text from index
        ' 10 with length 5 is "=A1" in quotes; trimming the quotes gives =A1.
        If w.StartsWith(wrapperFunction, True, Nothing) AndAlso w.Length > wrapperFunctionLength + 2 Then
            Dim t As String = w.Substring(wrapperFunctionLength, w.Length - wrapperFunctionLength - 1)
            ' Trim on the quote character removes every leading and trailing quote, not just one
            ' pair.
            t = t.Trim().Trim(""""c)
            t = t.Replace("``", """")
            If Not t.StartsWith("=") Then
                t = "=" & t
            End If
            'Recurse as in some cases there may be two wrappers
            Return UnwrapFromNFunction(t)
        Else
            ' Text that has no wrapper comes back unchanged, including its leading "=" if it had
            ' one.
            Return v
        End If
    End Function

    Private Shared wrapperFunction As String = "ExcelLink("
    ''' <summary>
    ''' Shared fields initialise in textual order, so this length is taken from wrapperFunction only
    ''' because that field is declared above it.
    ''' </summary>
    Private Shared wrapperFunctionLength As Integer = wrapperFunction.Length


    Private _myGroups As MMGroups
    Private _optimisationGroup As MMGroup
    Private _myOptions As ModelMakerOptions
    ''' <summary>
    ''' Kept in a field so that the balance borders can be applied after reports and formulas are
    ''' populated.
    ''' </summary>
    Private _calcInserter As CalculationLayoutManager
    Private _functionTree As SourceModelVariables
    ''' <summary>
    ''' Set in InsertFormulas after the optimisation check inputs have been added to the tree, so
    ''' those inputs are included. insertInputs reads this field.
    ''' </summary>
    Private _formulasNotReportLines As List(Of ISourceModelVariable)
    Private _ssPopulator As SpreadsheetStructureAdder
    Private _formulaAdder As FormulaPlacer
    Private _timeSheets As Dictionary(Of SheetNameAxisElements, WorksheetExtended)
    Private _timeLines As Dictionary(Of TimeAxis, TimePeriod)


    ''' <summary>
    ''' Returns Nothing, not an empty list, when every variable is a report line.
    ''' </summary>
    Private Function functionsNotReportLines(allVars As SourceModelVariables) As List(Of ISourceModelVariable)
        'All the items that are not calculated in reports&calcs with a limited set of
        'elements as this layout manager does. Used to set sources for these variables.
        Dim ret As New List(Of ISourceModelVariable)
        For Each var As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In allVars
            If Not var.Key.IsReportLine Then
                ret.Add(var.Value)
            End If
        Next
        If ret.Count = 0 Then
            Return Nothing
        Else
            Return ret
        End If
    End Function

    ''' <summary>
    ''' Only the optimisation group is taken from the groups at construction. The variable tree and
    ''' structure adder are supplied later, by InsertFormulas.
    ''' </summary>
    Public Sub New(Groups As MMGroups, Options As ModelMakerOptions, timeLines As Dictionary(Of TimeAxis, TimePeriod))
        _myGroups = Groups
        _optimisationGroup = _myGroups.OptimisationGroup
        _myOptions = Options
        _timeLines = timeLines
    End Sub

    ''' <summary>
    ''' The order of the steps matters. Check inputs must be in the tree before the non-report list
    ''' is built. FormulaPopulator must be initialised before inputs are laid out. Calculations and
    ''' reports must have their positions before PopulateAllFormulas writes formula text that refers
    ''' to them.
    ''' </summary>
    Public Sub InsertFormulas(FormulasToInsert As SourceModelVariables, ssManager As SpreadsheetStructureAdder, reportList As ReportSheets, contentsPageHandler As ContentsPageHandler, baseTimePeriod As TimePeriod, dummyCopyPasteCheckVarMain As ISourceModelVariable, dummyCopyPasteCheckVarHistoric As ISourceModelVariable, constInputFactory As Func(Of String, ISourceModelVariable), options As ModelMakerOptions, timeCompressionFunctions As Dictionary(Of TimeCompressionFactorPair, ISourceModelVariable), allGroups As MMGroups, NoOfPeriods As Dictionary(Of TimeAxis, Integer), titleAdder As TitleAdder, modelHasTimeline As Boolean)
        If options Is Nothing Then
            Throw New ArgumentNullException(NameOf(options))
        End If
        If constInputFactory Is Nothing Then
            Throw New ArgumentNullException(NameOf(constInputFactory))
        End If
        If allGroups Is Nothing Then
            Throw New ArgumentNullException(NameOf(allGroups))
        End If
        ' Top-level groups are the groups with no parent. The inputs group is looked up among
        ' them, while the fixed-constants group is searched across all groups.
        Dim TopLevelGroups As New MMGroups(allGroups.Where(Function(x) x.Parent Is Nothing))
        Dim inputGroup As MMGroup = TopLevelGroups.InputsGroup
        Dim modelFixedConstantsGroup As MMGroup = allGroups.Where(Function(x) x.IsModelFixedConstantsGroup).FirstOrDefault
        Dim masterOptimisationCheckVariableMain As ISourceModelVariable = Nothing
        Dim masterOptimisationCheckVariableHistoric As ISourceModelVariable = Nothing
        _functionTree = FormulasToInsert
        _ssPopulator = ssManager

        Dim optHandler As OptimisationBlockHandler = _ssPopulator.OptimisationBlockHandler(allGroups)

        With optHandler
            ' The first pass is made with False, and a second pass with True follows after the
            ' inputs are laid out. The False pass sets OptimisationNeeded and HasHistorics, which
            ' decide whether the check variables below are created.
            .SetOptimisationVars(_functionTree, False)

            If .OptimisationNeeded Then
                '******* Add variables for checks
                masterOptimisationCheckVariableMain = constInputFactory("")
                masterOptimisationCheckVariableMain.Name = "Chk tolerance"
                ' The tolerance inputs go into the fixed-constants group when one exists and
                ' otherwise into the inputs group. The Contains checks prevent adding the same
                ' object twice.
                If modelFixedConstantsGroup Is Nothing Then
                    If Not inputGroup.Children.Contains(masterOptimisationCheckVariableMain) Then
                        inputGroup.Children.Add(masterOptimisationCheckVariableMain)
                    End If
                Else
                    If Not modelFixedConstantsGroup.Children.Contains(masterOptimisationCheckVariableMain) Then
                        modelFixedConstantsGroup.Children.Add(masterOptimisationCheckVariableMain)
                    End If
                End If
                ' Each new input is added to the variable tree so that it is laid out and
                ' populated like any other variable.
                _functionTree.Add(New VariableNameAndType(masterOptimisationCheckVariableMain), masterOptimisationCheckVariableMain)
                .MainToleranceVariable = masterOptimisationCheckVariableMain

                Dim checkPercentTolVar As ISourceModelVariable = constInputFactory("")
                checkPercentTolVar.Name = "Percent tolerance"
                If modelFixedConstantsGroup Is Nothing Then
                    If Not inputGroup.Children.Contains(checkPercentTolVar) Then
                        inputGroup.Children.Add(checkPercentTolVar)
                    End If
                Else
                    If Not modelFixedConstantsGroup.Children.Contains(checkPercentTolVar) Then
                        modelFixedConstantsGroup.Children.Add(checkPercentTolVar)
                    End If
                End If
                _functionTree.Add(New VariableNameAndType(checkPercentTolVar), checkPercentTolVar)
                .PercentToleranceVariable = checkPercentTolVar

                ' The historic case input always goes into the inputs group and gets a visible
                ' name, unlike the two tolerance inputs.
                If .HasHistorics Then
                    masterOptimisationCheckVariableHistoric = constInputFactory("")
                    masterOptimisationCheckVariableHistoric.Name = "Debt sizing case"
                    If Not inputGroup.Children.Contains(masterOptimisationCheckVariableHistoric) Then
                        inputGroup.Children.Add(masterOptimisationCheckVariableHistoric)
                    End If
                    _functionTree.Add(New VariableNameAndType(masterOptimisationCheckVariableHistoric), masterOptimisationCheckVariableHistoric)
                    masterOptimisationCheckVariableHistoric.ShouldHaveVisibleName = True
                End If

                ' Throws ArgumentNullException when the tree has no variable named "Checks
                ' breached any period".
                setOverallCheckFormula(_functionTree.ItemByName("Checks breached any period", False), dummyCopyPasteCheckVarMain, dummyCopyPasteCheckVarHistoric)
            End If 'of if optimisation needed
        End With
        'Set up vars for cross-model functions
        _formulasNotReportLines = functionsNotReportLines(_functionTree)
        ' Holds, per top-level group, the variables from outside that group that it needs. It
        ' stays Nothing in FAST block structure.
        Dim subModelLcReferences As Dictionary(Of MMGroup, List(Of ISourceModelVariable))
        If options.FastBlockStructure Then
            subModelLcReferences = Nothing
        Else
            subModelLcReferences = getLocalClones(_formulasNotReportLines, TopLevelGroups)
        End If

        ' Configures the shared column and link options that later layout and population steps
        ' use.
        FormulaPopulator.Initialise(NoOfPeriods, True, _myOptions.ConstantsColumn, _myOptions.FirstTimeColumn, _myOptions.DimensionsInSeparateColumn, _myOptions.FASTRowAnchorAllLinks, _myOptions.FastSpacesBetweenArguments, _myOptions.InputNameColumn)
        ' Header variables passed for tables are those whose group is a headers group.
        insertInputs(ModelMakerOptions.ActualsInputsInReportFormat, _timeLines.Keys.ToList, options.GroupSections, ModelMakerOptions.UseNamedRangesIfExist, (From x In FormulasToInsert.Values Where (x.Group IsNot Nothing AndAlso x.Group.IsHeadersGroup)).ToList)

        With optHandler
            If .OptimisationNeeded Then
                'Set up optimisation block and dummy check var sections
                .AddMaxIterations()
                ' The main pass builds its paste block, copy block and comparison section before
                ' the variables are reset for the historic pass.
                .CreatePasteBlock(titleAdder, False)
                .CreateCopyBlock(False)
                Dim copyOptCheckVar As IRange = _ssPopulator.OptimisationBlockHandler(_myGroups).CreateComparisonSection(masterOptimisationCheckVariableMain)
                ' Moves the target row two rows past the comparison range, so the historic blocks
                ' start below it rather than overlapping it.
                If copyOptCheckVar IsNot Nothing Then
                    'January 2014: shift down 1 to get rid of the empty rows, 25/1/2016 down 2 to get rid of title row
                    .TargetSheet.SetRow(copyOptCheckVar.Row + 2)
                End If
                .SetOptimisationVars(_functionTree, True)
                .CreatePasteBlock(titleAdder, True)
                .CreateCopyBlock(True)
                Dim copyOptCheckVar2 As IRange = _ssPopulator.OptimisationBlockHandler(_myGroups).CreateComparisonSection(masterOptimisationCheckVariableMain)
                ' Both comparison ranges are passed so that each dummy check variable can be
                ' placed on its own section.
                addMasterOptCheckToMasterCheckVar(_functionTree.ItemByName("Checks breached any period", False), dummyCopyPasteCheckVarMain, copyOptCheckVar, dummyCopyPasteCheckVarHistoric, copyOptCheckVar2)
                If masterOptimisationCheckVariableHistoric IsNot Nothing Then
                    masterOptimisationCheckVariableHistoric.MakeNamedRangeVisible(Nothing)
                End If
            End If
        End With

        'Layout the calcs
        _calcInserter = New CalculationLayoutManager(_ssPopulator, _functionTree, _myGroups.TopLevelGroups(), _myOptions, timeCompressionFunctions, subModelLcReferences, ModelMakerOptions.AllowSimpleCalcsReports)
        ' Calculations must be laid out before the reports, because the reports refer to
        ' calculated positions.
        _calcInserter.InsertCalculations(_timeLines) 'This adds them to _timesheets so we can add formatting
        'Add reports
        If reportList IsNot Nothing Then
            insertResults(reportList, contentsPageHandler, baseTimePeriod, options, timeCompressionFunctions)
        End If

        If _myOptions.FastColourCounterFlowsGrey Then
            markCounterflowsIfNecessary(_functionTree, _myOptions.FastBlockStructure)
        End If
        ' Run only after every input, calculation and report has a position, so that references
        ' resolve to cells.
        FormulaPopulator.PopulateAllFormulas(_functionTree, ModelMakerOptions.UseNamedRangesIfExist)
        ' Copies formulas along the time columns once the first column has been written.
        _ssPopulator.CopyAcrossSheet(_functionTree)

        _calcInserter.ApplyBordersForBalances()
    End Sub

    ''' <summary>
    ''' Adds the copy-paste check variables to the overall check as extra terms and records them as
    ''' used functions. For example, "[A]" becomes "[A] + [Main]" and then "[A] + [Main] + [Hist]";
    ''' an empty formula becomes just "[Main]".
    ''' </summary>
    Private Sub setOverallCheckFormula(overallCheckVar As ISourceModelVariable, copyPasteCheckVarMain As ISourceModelVariable, copyPasteCheckVarHistoric As ISourceModelVariable)
        If overallCheckVar Is Nothing Then
            Throw New ArgumentNullException(NameOf(overallCheckVar))
        End If
        Dim usedFunctions As SourceModelVariables = overallCheckVar.UsedFunctions
        If copyPasteCheckVarMain IsNot Nothing Then
            usedFunctions.Add(New VariableNameAndType(copyPasteCheckVarMain), copyPasteCheckVarMain)
            Dim originalFormula As String = overallCheckVar.SourceFormula
            If String.IsNullOrEmpty(originalFormula) Then
                overallCheckVar.SourceFormula = "[" & copyPasteCheckVarMain.Name & "]"
            Else
                overallCheckVar.SourceFormula = originalFormula & " + [" & copyPasteCheckVarMain.Name & "]"
            End If
            ' Translate runs after each change so that the translated form matches the new source
            ' formula.
            overallCheckVar.Translate()
            overallCheckVar.UsedFunctions = usedFunctions
        End If
        If copyPasteCheckVarHistoric IsNot Nothing Then
            usedFunctions.Add(New VariableNameAndType(copyPasteCheckVarHistoric), copyPasteCheckVarHistoric)
            Dim originalFormula As String = overallCheckVar.SourceFormula
            If String.IsNullOrEmpty(originalFormula) Then
                overallCheckVar.SourceFormula = "[" & copyPasteCheckVarHistoric.Name & "]"
            Else
                overallCheckVar.SourceFormula = originalFormula & " + [" & copyPasteCheckVarHistoric.Name & "]"
            End If
            overallCheckVar.Translate()
            overallCheckVar.UsedFunctions = usedFunctions
        End If
    End Sub

    ''' <summary>
    ''' Places each dummy check variable on its comparison range so that the overall check refers to
    ''' those cells. A Nothing range leaves its variable unplaced. overallCheckVar is only checked
    ''' for Nothing.
    ''' </summary>
    Private Sub addMasterOptCheckToMasterCheckVar(overallCheckVar As ISourceModelVariable, copyPasteCheckVarMain As ISourceModelVariable, masterOptCheckMain As IRange, copyPasteCheckVarHistoric As ISourceModelVariable, masterOptCheckHistoric As IRange)
        If overallCheckVar Is Nothing Then
            Throw New ArgumentNullException(NameOf(overallCheckVar))
        End If
        If masterOptCheckMain IsNot Nothing Then
            copyPasteCheckVarMain.InitialisePositionInExcel(masterOptCheckMain, Nothing)
        End If
        If masterOptCheckHistoric IsNot Nothing Then
            copyPasteCheckVarHistoric.InitialisePositionInExcel(masterOptCheckHistoric, Nothing)
        End If
    End Sub


    ''' <summary>
    ''' Returns True only when both variables have a cell for the given elements, share a sheet, and
    ''' the main row is above the precedent row. For example, a main variable on row 10 that uses a
    ''' precedent on row 25 of the same sheet gives True.
    ''' </summary>
    Private Shared Function needsCounterflow(mainVariable As ISourceModelVariable, precedent As ISourceModelVariable, pElem As MMElements) As Boolean
        ' A local clone is compared using the position of the variable it clones.
        If precedent.IsLocalClone Then
            precedent = precedent.OriginalVariableOfLocalClone
        End If
        If precedent.Name.EndsWith("!!BEG") Then
            'Don't do counterflows for opening balances
            Return False
        End If
        Dim mainRange As IRange = mainVariable.GetWhereInExcel(pElem, False)
        Dim defRange As IRange = precedent.GetWhereInExcel(pElem, False)
        If mainRange Is Nothing OrElse defRange Is Nothing Then
            Return False
        Else
            If mainRange.Worksheet.Name = defRange.Worksheet.Name Then
                Return mainRange.Row < defRange.Row
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Does anything only when usingFAST is True. The counterflow style goes on the local-clone
    ''' precedent, not on the variable that uses it.
    ''' </summary>
    Private Shared Sub markCounterflowsIfNecessary(functionTree As SourceModelVariables, usingFAST As Boolean)
        If usingFAST Then
            'First strike is in FAST as it's fairly straighforward to mark the counterflow for these
            'We just check each variable that has an LC argument for them having a row further down the sheet than 
            'them. If so, change style. If the time dimensions are different then we change the bottom time step
            'only for the formula ref
            'There is a mini-flaw here in that if the FR is time-bearing then all times get one the lower row
            'not just the last timestep.
            For Each var As ISourceModelVariable In functionTree.Values
                If var.HasPrecedentsOtherThanTime AndAlso Not var.IsOpeningBalancePointer Then 'No use marking OPBs as they never have LCs
                    ' Local used functions are preferred, and the full used functions are the
                    ' fallback.
                    Dim subModels As SourceModelVariables = var.UsedFunctionsLocal
                    If subModels Is Nothing OrElse Not subModels.Any Then
                        subModels = var.UsedFunctions
                        If subModels Is Nothing OrElse Not subModels.Any Then
                            Exit For
                        End If
                    End If

                    For Each subModel As ISourceModelVariable In From x In subModels.Values Where x.IsLocalClone
                        Dim required As Boolean = False
                        If subModel.HasDimensions Then
                            ' Every element combination is tested. One combination flowing upward
                            ' is enough to style the clone.
                            For Each el As MMElements In subModel.ElementCombinations(Nothing)
                                If needsCounterflow(var, subModel, el) Then
                                    required = True
                                End If
                            Next
                        Else
                            If needsCounterflow(var, subModel, Nothing) Then
                                required = True
                            End If
                        End If
                        If required Then
                            StyleApplier.ApplyCounterflow(subModel)
                        End If
                    Next
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' For each top-level group, collects the non-input precedents of variables outside that group
    ''' whose own top-level group is also not that group. The result maps each top-level group to
    ''' this list.
    ''' </summary>
    Private Shared Function getLocalClones(formulasNotReportLines As List(Of ISourceModelVariable), tlgs As IEnumerable(Of MMGroup)) As Dictionary(Of MMGroup, List(Of ISourceModelVariable))
        Dim ret As New Dictionary(Of MMGroup, List(Of ISourceModelVariable))
        For Each tlg As MMGroup In tlgs
            Dim downstreamVarsOnly As IEnumerable(Of ISourceModelVariable) = From x In formulasNotReportLines Where Not x.Group.UltimateParent.Equals(tlg)
            ret.Add(tlg, allOutOfTLGVariables(tlg, downstreamVarsOnly))
        Next
        Return ret
    End Function

    Private Shared Function allOutOfTLGVariables(tlg As MMGroup, itemsInThisGroup As IEnumerable(Of ISourceModelVariable)) As List(Of ISourceModelVariable)
        Dim ret As New List(Of ISourceModelVariable)
        For Each item As ISourceModelVariable In itemsInThisGroup
            If item.UsedFunctions IsNot Nothing Then
                For Each subModel As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In item.UsedFunctions
                    If Not subModel.Value.IsInput AndAlso Not subModel.Value.Group.UltimateParent.Equals(tlg) Then
                        ret.Add(subModel.Value)
                    End If
                Next
            End If
        Next
        ' Distinct removes a precedent that several variables use, so each one appears once per
        ' group.
        Return ret.Distinct.ToList
    End Function


    ''' <summary>
    ''' Returns the input sheets in workbook order, leaving out the sheet whose full name is "InpC".
    ''' </summary>
    Private Function getInputSheets(worksheets As WorksheetsExtended) As List(Of WorksheetExtended)
        Dim ret As New List(Of WorksheetExtended)
        For Each sht As WorksheetExtended In worksheets
            If sht.Type = MMSheetType.InputSheet AndAlso sht.FullName <> "InpC" Then
                ret.Add(sht)
            End If
        Next
        Return ret
    End Function

    Private Function insertInputs(actualsInReportFormat As Boolean, axes As List(Of TimeAxis), groupSections As Boolean, useNamedRangeIfExists As Boolean, headerVarsForTables As List(Of ISourceModelVariable)) As Dictionary(Of WorksheetExtended, TimeAxis)
        Dim inputLayoutManager As New InputLayoutManager(_ssPopulator, _myGroups, _formulasNotReportLines.ToList, _timeLines, groupSections)
        ' Only two input layouts are handled. Any other layout throws ArgumentOutOfRangeException.
        Select Case _myOptions.InputSheetLayout
            Case LayoutOption.OneSheet
                Return inputLayoutManager.PopulateBookOneSheetInputs(actualsInReportFormat, axes, useNamedRangeIfExists, headerVarsForTables)
            Case LayoutOption.OneSheetForConstantsOneForSeries
                Return inputLayoutManager.PopulateBookOneSheetConstantsInputs(actualsInReportFormat, axes, ModelMakerOptions.UseNamedRangesIfExist, headerVarsForTables)
            Case Else
                Throw New ArgumentOutOfRangeException
        End Select
    End Function


    Private Sub insertResults(reportList As ReportSheets, contentsPagerHandler As ContentsPageHandler, baseTimePeriod As TimePeriod, options As ModelMakerOptions, timeCompressionFunctions As Dictionary(Of TimeCompressionFactorPair, ISourceModelVariable))
        Select Case _myOptions.ResultSheetLayout
            Case LayoutOption.OneSheet, LayoutOption.OneSheetPerGroup, LayoutOption.OneSheetForConstantsOneForSeries
                ' Reports use the primary timeline, so _timeLines must contain TimeAxis.Primary or
                ' the lookup throws.
                Dim RepCreator As New ReportCreator(_ssPopulator, contentsPagerHandler, _functionTree, options, baseTimePeriod, timeCompressionFunctions, _timeLines.Item(TimeAxis.Primary))
                RepCreator.AddReportsToWorkBook(reportList, baseTimePeriod)
                Dim sumOfAboveToBeCopiedAcross As List(Of IRange) = RepCreator.SumOfAboveToBeCopiedAcross
                ' Sum-of-above ranges gathered by the report creator are copied along the primary
                ' time axis here, not inside the report creator.
                If sumOfAboveToBeCopiedAcross IsNot Nothing Then
                    _ssPopulator.CopyAcrossSheet(sumOfAboveToBeCopiedAcross, TimeAxis.Primary) 'Do it here to 
                    'leave population in one place assuming SC-B for inputs is similar in format
                End If
            Case Else
                Throw New ArgumentOutOfRangeException
        End Select
    End Sub

    Public Sub AddOutputTables()

    End Sub
End Class
