Imports SpreadsheetGear

''' <summary>
''' Lays out the optimisation blocks on the optimisation group's sheet. A circular link in the
''' model is broken into a copy item ("X_copy", the calculated value) and a paste item ("X_paste",
''' an input that the model reads instead). The paste block holds the pasted values, the copy block
''' the values to copy, and the comparison section flags any period where the two differ by more
''' than the tolerances. Pairs in the Historics section of the optimisation group get blocks of
''' their own, laid out in a second pass. Copy and paste items are paired by name order, as the
''' diagram validator pairs them.
''' </summary>
Public Class OptimisationBlockHandler
    Private ReadOnly _ssAdder As SpreadsheetStructureAdder
    Private ReadOnly _labelColumn As Integer
    Private ReadOnly _constantsColumn As Integer
    Private ReadOnly _firstTimeColumn As Integer
    Private ReadOnly _numberOfPeriods As Integer
    Private ReadOnly _unitsColumn As Integer
    Private ReadOnly _groups As MMGroups
    Private ReadOnly _optimisationGroup As MMGroup
    Private _copyVars As New List(Of ISourceModelVariable)
    Private _pasteVars As New List(Of ISourceModelVariable)
    Private _optimisationNeeded As Boolean
    Private _targetSheet As WorksheetExtended
    ''' <summary>
    ''' Every copy cell with the paste cell it is pasted into, over all passes laid out so far.
    ''' </summary>
    Private ReadOnly _copyPasteCells As New List(Of KeyValuePair(Of IRange, IRange))

    Public Property MainToleranceVariable As ISourceModelVariable
    Public Property PercentToleranceVariable As ISourceModelVariable

    ''' <summary>
    ''' Columns are the 1-based column options; numberOfPeriods is that of the primary axis.
    ''' </summary>
    Public Sub New(ssAdder As SpreadsheetStructureAdder, inputNameColumn As Integer, constantsColumn As Integer, firstTimeColumn As Integer,
                   numberOfPeriods As Integer, inputUnitsColumn As Integer, groups As MMGroups)
        _ssAdder = ssAdder
        _labelColumn = inputNameColumn - 1
        _constantsColumn = constantsColumn - 1
        _firstTimeColumn = firstTimeColumn - 1
        _numberOfPeriods = numberOfPeriods
        _unitsColumn = inputUnitsColumn - 1
        _groups = groups
        _optimisationGroup = groups?.OptimisationGroup
    End Sub

    Public ReadOnly Property OptimisationNeeded As Boolean
        Get
            Return _optimisationNeeded
        End Get
    End Property

    Public ReadOnly Property HasHistorics As Boolean
        Get
            Return variablesInGroup(_optimisationGroup).Any(Function(x) x.Group IsNot Nothing AndAlso x.Group.IsInHistoricsGroup)
        End Get
    End Property

    Public ReadOnly Property HasNonHistorics As Boolean
        Get
            Return variablesInGroup(_optimisationGroup).Any(Function(x) x.Group Is Nothing OrElse Not x.Group.IsInHistoricsGroup)
        End Get
    End Property

    ''' <summary>
    ''' The sheet of the optimisation group, where all the blocks go.
    ''' </summary>
    Public ReadOnly Property TargetSheet As WorksheetExtended
        Get
            If _targetSheet Is Nothing AndAlso _optimisationGroup IsNot Nothing Then
                _targetSheet = _ssAdder.SheetAssociatedWithGroup(New GroupAxis(_optimisationGroup, Nothing), MMSheetType.CalculationSheet, _groups)
            End If
            Return _targetSheet
        End Get
    End Property

    ''' <summary>
    ''' Picks the copy and paste items of one pass (historic or not) from the function tree. An
    ''' optimisation is needed as soon as the tree holds any optimisation item, of either pass.
    ''' </summary>
    Public Sub SetOptimisationVars(functionTree As SourceModelVariables, historic As Boolean)
        Dim optVars = functionTree.Values.Where(Function(x) x.IsOptimisationVariable).Distinct.ToList
        _optimisationNeeded = optVars.Any
        Dim thisPass = optVars.Where(Function(x) (x.Group IsNot Nothing AndAlso x.Group.IsInHistoricsGroup) = historic)
        _pasteVars = thisPass.Where(Function(x) x.IsInput).OrderBy(Function(x) x.Name, StringComparer.OrdinalIgnoreCase).ToList
        _copyVars = thisPass.Where(Function(x) Not x.IsInput).OrderBy(Function(x) x.Name, StringComparer.OrdinalIgnoreCase).ToList
    End Sub

    ''' <summary>
    ''' A named input cell with the most copy/paste runs the solving macro may make.
    ''' </summary>
    Public Sub AddMaxIterations()
        Dim sht = TargetSheet
        Dim startOfRow = sht.StartOfNextRow
        startOfRow.Offset(0, _labelColumn).Value = "Maximum copy/paste iterations"
        Dim valueCell = startOfRow.Offset(0, _constantsColumn)
        valueCell.Value = ModelMakerOptions.MaxCopyPasteIterations
        sht.Workbook.Names.Add("MaxCopyPasteIterations", "=" & absoluteAddress(valueCell))
        sht.SkipRows(2)
    End Sub

    Public Sub CreatePasteBlock(titleAdder As TitleAdder, historic As Boolean)
        If Not _pasteVars.Any Then Return
        titleAdder.AddLeftHandTitle(TargetSheet, If(historic, "Historic values pasted", "Values pasted"), 1, 0, 0, _optimisationGroup?.TabOrHeadingColour)
        For Each pasteVar In _pasteVars
            ' An item already placed with the inputs keeps its cells.
            If pasteVar.GetWhereInExcel(Nothing, False) Is Nothing Then
                _ssAdder.AddInput(TargetSheet, pasteVar, pasteVar.MainAxis, False, Nothing, False)
            End If
        Next
    End Sub

    Public Sub CreateCopyBlock(historic As Boolean)
        If Not _copyVars.Any Then Return
        Dim sht = TargetSheet
        sht.StartOfNextRow.Offset(0, _labelColumn).Value = If(historic, "Historic values to copy", "Values to copy")
        sht.SkipRows(1)
        For Each copyVar In _copyVars
            If copyVar.GetWhereInExcel(Nothing, False) Is Nothing Then
                Dim nextCell = _ssAdder.PlaceFormula(False, sht.StartOfNextRow, copyVar, False, False, copyVar.MainAxis, Nothing)
                sht.SetRow(nextCell.Row)
            End If
        Next
        sht.SkipRows(1)
    End Sub

    ''' <summary>
    ''' One row of flags for each copy/paste pair (1 in a period where the copied value and the
    ''' pasted value differ by more than the tolerance plus the percentage tolerance of the copied
    ''' value), then the cell returned, which is 1 when any flag is set. Nothing when this pass has
    ''' no pairs.
    ''' </summary>
    Public Function CreateComparisonSection(masterCheckVariable As ISourceModelVariable) As IRange
        Dim pairCount = Math.Min(_copyVars.Count, _pasteVars.Count)
        If pairCount = 0 Then Return Nothing
        Dim sht = TargetSheet
        Dim tolerance As String = toleranceReference(If(masterCheckVariable, MainToleranceVariable))
        Dim percentTolerance As String = toleranceReference(PercentToleranceVariable)
        Dim flagRows As New List(Of String)

        For i = 0 To pairCount - 1
            Dim copyVar = _copyVars(i)
            Dim pasteVar = _pasteVars(i)
            For Each elems In elementCombinations(copyVar)
                Dim copyCell As IRange = copyVar.GetWhereInExcel(elems, False)
                Dim pasteCell As IRange = pasteVar.GetWhereInExcel(elems, False)
                If copyCell Is Nothing OrElse pasteCell Is Nothing Then Continue For
                Dim startOfRow = sht.StartOfNextRow
                startOfRow.Offset(0, _labelColumn).Value = copyVar.Name & If(elems Is Nothing, "", " " & elems.AsCommaSeparatedList) & " differs"
                Dim cellCount = If(copyVar.IsConstant OrElse pasteVar.IsConstant, 1, _numberOfPeriods)
                Dim firstFlag = startOfRow.Offset(0, If(cellCount = 1, _constantsColumn, _firstTimeColumn))
                For period = 0 To cellCount - 1
                    Dim copyRef = absoluteAddress(copyCell.Offset(0, period))
                    Dim pasteRef = absoluteAddress(pasteCell.Offset(0, period))
                    firstFlag.Offset(0, period).Formula = "=IF(ABS(" & copyRef & "-" & pasteRef & ")>" & tolerance & "+" & percentTolerance & "*ABS(" & copyRef & "),1,0)"
                    _copyPasteCells.Add(New KeyValuePair(Of IRange, IRange)(copyCell.Offset(0, period), pasteCell.Offset(0, period)))
                Next
                flagRows.Add(ExcelLocationHelper.WorkbookLevelAddress(firstFlag.Cells(0, 0, 0, cellCount - 1), firstFlag, True, True))
                sht.SkipRows(1)
            Next
        Next
        If Not flagRows.Any Then Return Nothing

        Dim checkRow = sht.StartOfNextRow
        checkRow.Offset(0, _labelColumn).Value = "Copy/paste check"
        Dim checkCell = checkRow.Offset(0, _constantsColumn)
        checkCell.Formula = "=IF(SUM(" & String.Join(",", flagRows) & ")>0,1,0)"
        sht.SkipRows(1)
        Return checkCell
    End Function

    ''' <summary>
    ''' Pastes the value of every copy cell into its paste cell, as the solving macro does.
    ''' </summary>
    Public Sub CopyValuesToPasteVariables()
        For Each pair In _copyPasteCells
            pair.Value.Value = pair.Key.Value
        Next
    End Sub

    ''' <summary>
    ''' The largest difference between a copy cell and its paste cell; NaN when a cell holds no
    ''' number (an error, or text); 0 when nothing is laid out.
    ''' </summary>
    Public ReadOnly Property RemainingMaxDifference As Double
        Get
            Dim maxDifference As Double = 0
            For Each pair In _copyPasteCells
                Dim difference = Math.Abs(numberIn(pair.Key) - numberIn(pair.Value))
                If Double.IsNaN(difference) Then Return Double.NaN
                maxDifference = Math.Max(maxDifference, difference)
            Next
            Return maxDifference
        End Get
    End Property

    Private Shared Function numberIn(cell As IRange) As Double
        Dim value = cell.Value
        If value Is Nothing Then Return 0
        If TypeOf value Is Double Then Return DirectCast(value, Double)
        If TypeOf value Is Boolean OrElse TypeOf value Is String Then Return Double.NaN
        Try
            Return Convert.ToDouble(value)
        Catch ex As Exception
            Return Double.NaN
        End Try
    End Function

    Private Shared Function absoluteAddress(cell As IRange) As String
        Return ExcelLocationHelper.WorkbookLevelAddress(cell, Nothing, True, True)
    End Function

    ''' <summary>
    ''' The cell of a tolerance input, or 0 when there is none.
    ''' </summary>
    Private Shared Function toleranceReference(toleranceVariable As ISourceModelVariable) As String
        Dim cell As IRange = toleranceVariable?.GetWhereInExcel(Nothing, False)
        If cell Is Nothing Then Return "0"
        Return absoluteAddress(cell)
    End Function

    Private Shared Function elementCombinations(var As ISourceModelVariable) As List(Of MMElements)
        If var.HasDimensions Then Return var.ElementCombinations(Nothing)
        Return New List(Of MMElements) From {Nothing}
    End Function

    Private Shared Function variablesInGroup(group As MMGroup) As IEnumerable(Of ISourceModelVariable)
        If group Is Nothing OrElse group.Children Is Nothing Then Return Enumerable.Empty(Of ISourceModelVariable)
        Return group.Children.OfType(Of ISourceModelVariable).Concat(group.Children.OfType(Of MMGroup).SelectMany(Function(x) variablesInGroup(x)))
    End Function
End Class
