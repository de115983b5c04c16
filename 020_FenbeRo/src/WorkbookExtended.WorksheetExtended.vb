' Wraps a SpreadsheetGear worksheet so that it can be used as an IWorksheet and ISheet, passing
' most library members straight through to the wrapped sheet. It adds the state needed to build a
' model: a model sheet type, group and report associations, a header, and a zero-based row cursor
' that starts at the sheet's first placement row. Row insertion and deletion follow a fixed order.
' First the physical sheet changes, then the recorded cell locations of the given variables shift,
' then their local clones shift, and last the cursor moves. This keeps stored locations in step
' with the sheet. The name members keep a full name alongside the sheet's actual tab name.
Imports SpreadsheetGear
Imports SpreadsheetGear.Shapes

Partial Public Class WorksheetExtended
    Implements IWorksheet
    Implements ISheet


    ''' <summary>
    ''' The wrapped sheet, which is never itself a WorksheetExtended because the constructor unwraps
    ''' one that is passed in; every pass-through member below forwards to it.
    ''' </summary>
    Private _underlyingSheet As IWorksheet
    Private _parentHandler As WorkbookExtended
    Private _fullName As String
    ''' <summary>
    ''' Starts as Undefined; the constructor may infer a type from the sheet name, and IsBlank,
    ''' NeedsTimeAxis and the TimeAxis getter all depend on it.
    ''' </summary>
    Private _myMelviLioSheetType As MMSheetType = MMSheetType.Undefined
    Private _associatedTopLevelGroup As MMGroup
    Private _associatedSubGroups As MMGroups
    Private _associatedReports As List(Of IReport) = New List(Of IReport)
    Private _header As SheetHeader
    ''' <summary>
    ''' Set first from the constructor's default, then replaced by the header's value whenever
    ''' AddHeader is called.
    ''' </summary>
    Private _firstTimeColumn As Integer
    Private _modifiedRows As List(Of IRange) = New List(Of IRange)
    ''' <summary>
    ''' The value Main means "not set on this sheet", so the TimeAxis getter defers to the
    ''' associated top-level group.
    ''' </summary>
    Private _timeAxis As TimeAxis = TimeAxis.Main
    Private _endMarkerRow As Integer
    Public Property LastColumnCopiedAcrossTo As Integer
    ''' <summary>
    ''' Reads and writes the wrapped sheet's tab name directly and leaves _fullName unchanged,
    ''' unlike FullName and the ISheet.Name implementation.
    ''' </summary>
    Public Property Name As String
        Get
            Return _underlyingSheet.Name
        End Get
        Set(value As String)
            _underlyingSheet.Name = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the extended workbook given to the constructor, not the wrapped sheet's own
    ''' workbook.
    ''' </summary>
    Public ReadOnly Property Parent As IWorkbookExtended
        Get
            Return _parentHandler
        End Get
    End Property
    Public Property Elements As MMElements

    ''' <summary>
    ''' The getter resolves in this order: a results sheet always reports Report; a stored Main
    ''' defers to the top-level group's axis if there is one; anything else returns the stored
    ''' value. For example, with Main stored and a group on Secondary, the getter yields Secondary.
    ''' </summary>
    Public Property TimeAxis As TimeAxis
        Get
            If _myMelviLioSheetType = MMSheetType.ResultsSheet Then
                Return FenbeRo.TimeAxis.Report
            ElseIf _timeAxis = FenbeRo.TimeAxis.Main Then
                If _associatedTopLevelGroup Is Nothing Then
                    Return _timeAxis
                Else
                    Return _associatedTopLevelGroup.TimeAxis
                End If
            Else
                Return _timeAxis
            End If
        End Get
        Set(value As TimeAxis)
            ' Stored locally and also written to the wrapped sheet, but the getter reads only the
            ' local field and the group, never the sheet.
            _timeAxis = value
            SheetAxisTypeHelper.setTimeAxis(_underlyingSheet, value)
        End Set
    End Property
    ''' <summary>
    ''' Plain storage: InsertRow and DeleteRow do not adjust this value, so callers must keep it
    ''' current themselves.
    ''' </summary>
    Public Property EndMarkerRow As Integer
        Get
            Return _endMarkerRow
        End Get
        Set(value As Integer)
            _endMarkerRow = value
        End Set
    End Property
    Public ReadOnly Property UnderlyingSheet As IWorksheet
        Get
            Return _underlyingSheet
        End Get
    End Property

    ''' <summary>
    ''' False when no top-level group is associated; otherwise equality is decided by testGroup's
    ''' Equals against the associated group.
    ''' </summary>
    Public Function AssociatedWithGroup(testGroup As MMGroup) As Boolean
        If _associatedTopLevelGroup Is Nothing Then
            Return False
        Else
            Return testGroup.Equals(_associatedTopLevelGroup)
        End If
    End Function
    ''' <summary>
    ''' False when there is no top-level group, so a sheet without a group never counts as the
    ''' general group's sheet.
    ''' </summary>
    Public Function AssociatedWithGeneralGroup() As Boolean
        If HasAssociatedTopLevelGroup Then
            Return AssociatedTopLevelGroup.IsGeneralGroup
        Else
            Return False
        End If
    End Function
    Public ReadOnly Property HasAssociatedTopLevelGroup As Boolean
        Get
            Return _associatedTopLevelGroup IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Guards the row cursor: it throws as soon as the cursor reaches _maxRows. Within this file,
    ''' only SkipRows calls it.
    ''' </summary>
    Private Sub checkBeyondBottomOfSheet()
        If _nextRow >= _maxRows Then
            Throw New InvalidOperationException("This model requires more rows than are available in Excel. Please re-structure.")
        End If
    End Sub
    ''' <summary>
    ''' Advances the cursor and then checks the row limit; a negative count moves the cursor back
    ''' with no lower-bound check.
    ''' </summary>
    Public Sub SkipRows(rowsToSkip As Integer)
        _nextRow += rowsToSkip
        checkBeyondBottomOfSheet()
    End Sub
    ''' <summary>
    ''' Only ever raises the cursor, to the first row of the given range. For example, with the
    ''' cursor at 10 and a range starting at row 14, the cursor becomes 14; a range starting at 6
    ''' leaves it at 10.
    ''' </summary>
    Friend Sub CheckLastRowUpToDate(wherePlaced As IRange)
        Dim lastRowInRange = wherePlaced.Row
        If lastRowInRange > _nextRow Then
            _nextRow = lastRowInRange
        End If
    End Sub
    ''' <summary>
    ''' Looks only at the subordinate groups; a sheet with a top-level group but no subordinate
    ''' groups returns False.
    ''' </summary>
    Public ReadOnly Property HasAssociatedGroups As Boolean
        Get
            If _associatedSubGroups Is Nothing Then
                Return False
            Else
                Return _associatedSubGroups.Any
            End If
        End Get
    End Property
    Public Property AssociatedTopLevelGroup As MMGroup
        Get
            Return _associatedTopLevelGroup
        End Get
        Set(value As MMGroup)
            _associatedTopLevelGroup = value
        End Set
    End Property
    Public Property AssociatedSubordinateGroups As MMGroups
        Get
            Return _associatedSubGroups
        End Get
        Set(value As MMGroups)
            _associatedSubGroups = value
        End Set
    End Property
    ''' <summary>
    ''' Puts the cursor just below the used range. Rows are zero-based, so a used range starting at
    ''' row 4 with 6 rows sets the cursor to 10. This reads the wrapped sheet's UsedRange directly,
    ''' bypassing the wrapper's null handling.
    ''' </summary>
    Public Sub ResetLastRow()
        Dim r = _underlyingSheet.UsedRange
        _nextRow = r.Row + r.RowCount
    End Sub
    ''' <summary>
    ''' The cursor is the zero-based row index used with Cells(row, column), the same value
    ''' StartOfNextRow uses.
    ''' </summary>
    Public Function CurrentRowZeroBased() As Integer
        Return _nextRow
    End Function
    Public Sub SetRow(newCurrentRow As Integer)
        _nextRow = newCurrentRow
    End Sub
    ''' <summary>
    ''' True when nothing has been placed past the first row; a sheet of Undefined type is never
    ''' reported as blank.
    ''' </summary>
    Public ReadOnly Property IsBlank As Boolean
        Get
            Return _nextRow <= _firstRow AndAlso _myMelviLioSheetType <> MMSheetType.Undefined
        End Get
    End Property
    ''' <summary>
    ''' Delegates to the full overload with FlagInserted set to False.
    ''' </summary>
    Public Sub InsertRow(Row As Integer, NoOfRows As Integer, FunctionsToMove As SourceModelVariables, OtherFunctionsToMove As SourceModelVariables, LocalClones As Boolean)
        InsertRow(Row, NoOfRows, FunctionsToMove, OtherFunctionsToMove, LocalClones, False)
    End Sub
    ''' <summary>
    ''' The sheet rows are inserted before any stored locations change, because updateRefs compares
    ''' each variable's recorded row against Row. For example, inserting 2 rows at row 5 moves a
    ''' location recorded at row 7 to row 9 and leaves one at row 4 where it was.
    ''' </summary>
    Public Sub InsertRow(Row As Integer, NoOfRows As Integer, FunctionsToMove As SourceModelVariables, OtherFunctionsToMove As SourceModelVariables, LocalClones As Boolean, FlagInserted As Boolean)
        ' The range spans exactly NoOfRows rows of column A, and EntireRow widens it to full rows;
        ' NoOfRows below 1 gives an empty or inverted span.
        _underlyingSheet.Cells(Row, 0, Row + NoOfRows - 1, 0).EntireRow.Insert()
        updateRefs(Row, NoOfRows, FunctionsToMove)
        ' The second variable list is optional and is shifted by the same rule as the first.
        If OtherFunctionsToMove IsNot Nothing Then updateRefs(Row, NoOfRows, OtherFunctionsToMove)
        moveUsedLocalClonesAllVars(FunctionsToMove, OtherFunctionsToMove, Row, NoOfRows)
        ' The cursor moves by the full count even when the insertion lies below the cursor.
        _nextRow += NoOfRows
    End Sub

    ''' <summary>
    ''' Shifts the local clones of every non-report variable in both lists. Each list is passed the
    ''' other so that a variable with no sheet of its own can borrow the sheet of a same-named
    ''' variable in the other list.
    ''' </summary>
    Private Sub moveUsedLocalClonesAllVars(functionsToMove As SourceModelVariables, otherFunctionsToMove As SourceModelVariables, ByVal row As Integer, NoOfRows As Integer)
        For Each varKVP In functionsToMove
            If Not varKVP.Key.IsReportLine Then
                '20240927 Report lines are not moved
                moveAllUsedLocalClones(varKVP.Value, otherFunctionsToMove, row, NoOfRows)
            End If
        Next
        If otherFunctionsToMove IsNot Nothing Then
            For Each varKVP In otherFunctionsToMove
                If Not varKVP.Key.IsReportLine Then
                    moveAllUsedLocalClones(varKVP.Value, functionsToMove, row, NoOfRows)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Shifts one variable's location for one element combination on one time axis. Nothing changes
    ''' when there is no location, when it is on another sheet, or when it is above Row; a location
    ''' exactly on Row counts as moved.
    ''' </summary>
    Private Sub updateRefsOneSubscript(tXVar As ISourceModelVariable, tElementComb As MMElements, Row As Integer, NoOfRows As Integer, axis As TimeAxis)
        Dim tSS = tXVar.GetWhereInExcel(tElementComb, True, axis)
        If tSS Is Nothing Then Exit Sub
        ' This is a reference comparison against the wrapped sheet, not against Me, so stored
        ' ranges must belong to the very same underlying sheet object.
        If tSS.Worksheet IsNot _underlyingSheet OrElse tSS.Row < Row Then Exit Sub
        ' For balance variables, the opening location, the closing location and every movement
        ' location are shifted by the same offset and written back together in one update.
        If tXVar.IsBalance Then
            Dim tSSClose As IRange = tXVar.GetWhereClosingInExcel(tElementComb, True, axis)
            Dim tMovements = tXVar.GetWhereMovementsInExcel(axis)
            Dim tNewMovements = New Dictionary(Of String, IRange)
            ' Each movement entry supplies its location for this element combination, which is
            ' then offset; a negative NoOfRows, as used by DeleteRow, moves it up.
            For Each mKVP As KeyValuePair(Of String, ISpreadsheetLocations) In tMovements
                tNewMovements.Add(mKVP.Key, mKVP.Value.Item(tElementComb, True).Offset(NoOfRows, 0))
            Next
            tXVar.UpdateWhereInExcel(tSS.Offset(NoOfRows, 0), tNewMovements, tSSClose.Offset(NoOfRows, 0), tElementComb, axis)
        Else
            tXVar.UpdateWhereInExcel(tSS.Offset(NoOfRows, 0), tElementComb, axis)
        End If
    End Sub

    ''' <summary>
    ''' Column indexes are zero-based and 16383 is the last column, so everything from two columns
    ''' past the kept area to the sheet's end is hidden; EntireColumn makes the row span irrelevant.
    ''' For example, with the last formula column at 10, column 11 stays visible and columns 12
    ''' onward are hidden.
    ''' </summary>
    Public Sub HideUnusedColumnsSSGear(DontHideToLeftOf As Integer, forceHide As Boolean)
        If forceHide Then
            Me.Cells(1, DontHideToLeftOf + 2, 1048575, 16383).EntireColumn.Hidden = True
        Else
            Dim lastPossibleRowWithFormula = Me.lastCellWithFormula(DontHideToLeftOf)
            ' Hiding is skipped when the computed column is not below
            ' GlobalConstants.GMaxColumnsExcel2007.
            If lastPossibleRowWithFormula.Column < GlobalConstants.GMaxColumnsExcel2007 Then _
                Me.Cells(1, lastPossibleRowWithFormula.Column + 2, 1048575, 16383).EntireColumn.Hidden = True
        End If
    End Sub
    ''' <summary>
    ''' Finds the bottom-most row and the right-most column holding any formula or value, each
    ''' defaulting to 1 when nothing is found. The column is floored at dontHideToLeftOf. The
    ''' returned cell joins both results, so that cell itself may be empty.
    ''' </summary>
    Private Function lastCellWithFormula(ByVal dontHideToLeftOf As Integer) As IRange
        Dim rC As IRange
        Dim rLastRowWithFormula As Integer
        Dim rLastColWithFormula As Integer
        rC = Me.Range("A1")
        With Me.Cells
            ' Searching backwards from A1 wraps to the end of the sheet, so the first match by
            ' rows is in the last used row; the second search, by columns, gives the last used
            ' column.
            Dim res = .Find("*", rC, FindLookIn.Formulas, LookAt.Part, SearchOrder.ByRows, SearchDirection.Previous, False)
            If res Is Nothing Then rLastRowWithFormula = 1 Else rLastRowWithFormula = res.Row
            res = .Find("*", rC, FindLookIn.Formulas, LookAt.Part, SearchOrder.ByColumns, SearchDirection.Previous, False)
            If res Is Nothing Then rLastColWithFormula = 1 Else rLastColWithFormula = res.Column
            If rLastColWithFormula < dontHideToLeftOf Then rLastColWithFormula = dontHideToLeftOf
            Return .Item(rLastRowWithFormula, rLastColWithFormula)
        End With
    End Function
    ''' <summary>
    ''' Skips report lines and SourceModelInternal variables. A dimensioned variable is shifted once
    ''' per element combination, and a dimensionless one once with Nothing. The primary axis is
    ''' always shifted, and the secondary axis also unless the variable is on the primary axis only.
    ''' </summary>
    Private Sub updateRefs(ByVal Row As Integer, NoOfRows As Integer, functionsToMove As SourceModelVariables)
        For Each varKVP In functionsToMove
            If Not varKVP.Key.IsReportLine Then
                Dim tX = varKVP.Value
                If Not tX.SourceModelInternal Then
                    If tX.HasDimensions Then
                        For Each tElements In tX.ElementCombinations(Nothing)
                            updateRefsOneSubscript(tX, tElements, Row, NoOfRows, TimeAxis.Primary)
                            If Not tX.OnPrimaryTimeAxis Then
                                updateRefsOneSubscript(tX, tElements, Row, NoOfRows, TimeAxis.Secondary)
                            End If
                        Next
                    Else
                        updateRefsOneSubscript(tX, Nothing, Row, NoOfRows, TimeAxis.Primary)
                        If Not tX.OnPrimaryTimeAxis Then
                            updateRefsOneSubscript(tX, Nothing, Row, NoOfRows, TimeAxis.Secondary)
                        End If
                    End If
                End If
                '20240927 Report lines need reapplying later. Not doing so here should save considerable time.
            End If
        Next

    End Sub
    ''' <summary>
    ''' Only clones are shifted here, and only when the variable's first item sits on a sheet with
    ''' this sheet's name. If the variable has no sheet, a same-named variable in the other list
    ''' supplies one; if neither has a sheet, nothing moves.
    ''' </summary>
    Private Sub moveAllUsedLocalClones(baseVar As ISourceModelVariable, OtherFunctionList As SourceModelVariables, rowInserted As Integer, noOfRowsAdded As Integer)
        'Moves any used clones that are in the sheet into which the row has been moved - doesn't try and update this elsewhere
        Dim mainAxis As TimeAxis = baseVar.MainAxis
        If baseVar.UsedFunctionsLocal IsNot Nothing Then
            Dim locVarSheet = baseVar.SheetOfFirstItem(mainAxis)
            If locVarSheet Is Nothing Then
                If OtherFunctionList IsNot Nothing AndAlso OtherFunctionList.ContainsVariableOfName(baseVar.Name) Then
                    'Want to keep these vars together - may duplicate clones - variable will clean up
                    locVarSheet = OtherFunctionList.ItemByName(baseVar.Name, False).SheetOfFirstItem(mainAxis)
                Else
                    Exit Sub
                End If
                If locVarSheet Is Nothing Then
                    Exit Sub
                End If
            End If
            ' The sheets are matched by name rather than by reference.
            If locVarSheet.Name = Me.Name Then
                For Each tempLocFunc In baseVar.UsedFunctionsLocal.Values
                    ' Used functions that are not local clones are left untouched.
                    If tempLocFunc.IsLocalClone Then
                        If tempLocFunc.HasDimensions Then
                            For Each tElements In tempLocFunc.ElementCombinations(Nothing)
                                Dim tSS As IRange = tempLocFunc.GetWhereInExcel(tElements, True, TimeAxis.Primary)
                                If tSS IsNot Nothing Then
                                    '25/03/2024 Insertion must be placed >=, as rules can be put where the
                                    'original was on the opposite time axis.
                                    If tSS.Row >= rowInserted Then _
                                        tempLocFunc.UpdateWhereInExcel(tSS.Offset(noOfRowsAdded, 0), tElements, TimeAxis.Primary)
                                End If
                                ' The secondary axis is shifted only for clones that are not on
                                ' the primary axis alone, mirroring updateRefs.
                                If Not tempLocFunc.OnPrimaryTimeAxis Then
                                    tSS = tempLocFunc.GetWhereInExcel(tElements, True, TimeAxis.Secondary)
                                    If tSS IsNot Nothing Then
                                        If tSS.Row >= rowInserted Then _
                                            tempLocFunc.UpdateWhereInExcel(tSS.Offset(noOfRowsAdded, 0), tElements, TimeAxis.Secondary)
                                    End If
                                End If
                            Next
                        Else
                            Dim tSS As IRange = tempLocFunc.GetWhereInExcel(Nothing, True, TimeAxis.Primary)
                            If tSS IsNot Nothing Then
                                'changed 25/03/2024 from If...>rowinserted to ...>=rowInserted.
                                If tSS.Row >= rowInserted Then _
                                    tempLocFunc.UpdateWhereInExcel(tSS.Offset(noOfRowsAdded, 0), Nothing, TimeAxis.Primary)
                            End If
                            If Not tempLocFunc.OnPrimaryTimeAxis Then
                                tSS = tempLocFunc.GetWhereInExcel(Nothing, True, TimeAxis.Secondary)
                                If tSS IsNot Nothing Then
                                    If tSS.Row >= rowInserted Then _
                                        tempLocFunc.UpdateWhereInExcel(tSS.Offset(noOfRowsAdded, 0), Nothing, TimeAxis.Secondary)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The zero-based row cursor shared by the placement, insertion and deletion members; it starts
    ''' at _firstRow.
    ''' </summary>
    Private _nextRow As Integer
    ''' <summary>
    ''' The row limit enforced by checkBeyondBottomOfSheet, fixed at construction from
    ''' GlobalConstants.GMaxRowsExcel2007.
    ''' </summary>
    Private _maxRows As Integer
    ''' <summary>
    ''' Stores the header and takes its first time column, overriding the constructor's default; the
    ''' value must not be Nothing.
    ''' </summary>
    Public Sub AddHeader(value As SheetHeader)
        _header = value
        _firstTimeColumn = _header.FirstTimeColumn
    End Sub

    ''' <summary>
    ''' Deletes one row, then shifts stored locations by -1. A location at or below the deleted row
    ''' moves up, so a location recorded on the deleted row itself lands on the row above. For
    ''' example, deleting row 8 moves 8 to 7 and 10 to 9.
    ''' </summary>
    Public Sub DeleteRow(RowToDelete As Integer, FunctionsToUpdate As SourceModelVariables, OtherFunctionsToUpdate As SourceModelVariables, LocalClones As Boolean)

        _underlyingSheet.Cells(RowToDelete, 0).EntireRow.Delete()
        updateRefs(RowToDelete, -1, FunctionsToUpdate)
        If OtherFunctionsToUpdate IsNot Nothing Then updateRefs(RowToDelete, -1, OtherFunctionsToUpdate)
        moveUsedLocalClonesAllVars(FunctionsToUpdate, OtherFunctionsToUpdate, RowToDelete, -1)
        _nextRow -= 1
    End Sub
    ''' <summary>
    ''' The zero-based first row available for placement; IsBlank compares the cursor with it.
    ''' </summary>
    Private _firstRow As Integer
    ''' <summary>
    ''' The sheet type is inferred from the name only when Undefined is passed, and unknown names
    ''' stay Undefined. A sheet-level name "FirstRow", matched case-insensitively, overrides
    ''' FirstInputFunctionRow.
    ''' </summary>
    Friend Sub New(baseSheet As IWorksheet, FirstInputFunctionRow As Integer, DefaultFirstTimeColumn As Integer, Parent As WorkbookExtended, MMSheetType As MMSheetType)
        If TypeOf baseSheet Is WorksheetExtended Then
            _underlyingSheet = DirectCast(baseSheet, WorksheetExtended).UnderlyingSheet
        Else
            _underlyingSheet = baseSheet
        End If
        _parentHandler = Parent
        ' This is read from baseSheet, which carries the same tab name as the unwrapped sheet
        ' either way.
        _fullName = baseSheet.Name
        _firstTimeColumn = DefaultFirstTimeColumn
        Dim firstRowName As SpreadsheetGear.IName
        If MMSheetType = FenbeRo.MMSheetType.Undefined Then

            Select Case baseSheet.Name
                Case "InpT" : MMSheetType = FenbeRo.MMSheetType.InputSheetTable
                Case GlobalConstants.SingleInputSheetName : MMSheetType = FenbeRo.MMSheetType.InputSheet
                Case "Calculations" : MMSheetType = FenbeRo.MMSheetType.CalculationSheet
                Case "Results" : MMSheetType = FenbeRo.MMSheetType.ResultsSheet
            End Select
        End If
        _maxRows = GlobalConstants.GMaxRowsExcel2007
        firstRowName = nameOfGivenName("FirstRow", _underlyingSheet.Names)
        If firstRowName Is Nothing Then
            _firstRow = FirstInputFunctionRow
        Else
            ' One row above the named cell: a FirstRow name at zero-based row 5 gives a first row
            ' of 4.
            _firstRow = firstRowName.RefersToRange.Row - 1
        End If
        _nextRow = _firstRow
        _myMelviLioSheetType = MMSheetType
    End Sub
    ''' <summary>
    ''' Placeholder variables recorded for this sheet, read by ClearPlaceholderRows.
    ''' </summary>
    Friend Property PlaceholdersAdded As New List(Of ISourceModelVariable)
    Public Sub ClearPlaceholderRows()
        ' Only input sheets are processed.
        If Type <> MMSheetType.InputSheet Then Exit Sub
        Dim tName = Me.Name
        ' Keeps the placeholders that qualify for deletion, ordered bottom-most first by their
        ' last row.
        Dim knownPlaceholder = PlaceholdersAdded.Where(Function(x) shouldDeletePlaceholder(x)).OrderByDescending(Function(x) x.LastRowInExcel())
        For vIndex = 0 To knownPlaceholder.Count - 1
            Dim placeholder = knownPlaceholder(vIndex)
        Next
    End Sub
    ''' <summary>
    ''' True only when the placeholder has dependents and is not in a headers group; a placeholder
    ''' with no group qualifies.
    ''' </summary>
    Private Shared Function shouldDeletePlaceholder(tPlaceholder As ISourceModelVariable) As Boolean
        If Not tPlaceholder.HasDependents Then Return False
        Dim tGrp = tPlaceholder.[Group]
        If tGrp IsNot Nothing Then
            If tGrp.IsHeadersGroup Then Return False
            '20160316. These are lookup values so shouldn't be deleted
        End If
        Return True
    End Function
    ''' <summary>
    ''' Case-insensitive match using ToUpper; returns the first match, or Nothing when none matches.
    ''' </summary>
    Private Function nameOfGivenName(pNameGiven As String, names As SpreadsheetGear.INames) As SpreadsheetGear.IName
        Dim tNameU = pNameGiven.ToUpper
        For Each tName As SpreadsheetGear.IName In names
            If tName.Name.ToUpper = tNameU Then Return tName
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' The purpose of this sheet. This is used by various methods to determine whether
    ''' default formulas, names etc exist on the sheet.
    ''' </summary>
    Public Property Type As MMSheetType
        Get
            Return _myMelviLioSheetType
        End Get
        Set(ByVal Value As MMSheetType)
            _myMelviLioSheetType = Value
        End Set
    End Property
    ''' <summary>
    ''' The full name can differ from the tab name: the setter asks the parent workbook for a short
    ''' equivalent and applies that to the sheet.
    ''' </summary>
    Public Property FullName As String
        Get
            Return _fullName
        End Get
        Set(ByVal Value As String)
            Dim nowShortName As String
            ' _fullName is updated before the rename, so if the rename throws, it keeps the new
            ' value while the tab keeps the old one.
            _fullName = Value
            nowShortName = _parentHandler.GetShortNameEquiv(_fullName)
            Try
                _underlyingSheet.Name = nowShortName
            Catch ex As ArgumentException
                Telemetry.SubmitIssue("Tried to set a sheet name to '" & nowShortName & "' but failed. Full name is " & Value, Nothing)
                Throw
            End Try


        End Set
    End Property
    ''' <summary>
    ''' Returns the <see cref="IRange">Range</see> corresponding to the start of the next row
    ''' </summary>
    Public Function StartOfNextRow() As IRange
        ' Column 0 of the cursor row.
        Return Me.Cells(_nextRow, 0)
    End Function

    ''' <summary>
    ''' Setting the name through the ISheet interface also overwrites the full name, so both names
    ''' become identical, unlike the public Name and FullName setters.
    ''' </summary>
    Private Property ISheet_Name As String Implements SpreadsheetGear.ISheet.Name
        Get
            Return _underlyingSheet.Name
        End Get
        Set(value As String)
            _underlyingSheet.Name = value
            _fullName = value
        End Set
    End Property

    ''' <summary>
    ''' This is the header's first time column once AddHeader has run, and the constructor's default
    ''' before that.
    ''' </summary>
    Public ReadOnly Property FirstTimeColumn As Integer
        Get
            Return _firstTimeColumn
        End Get
    End Property
    Public Property AssociatedReports As List(Of IReport)
        Get
            Return _associatedReports
        End Get
        Set(value As List(Of IReport))
            _associatedReports = value
        End Set
    End Property

    Public ReadOnly Property Header As SheetHeader
        Get
            Return _header
        End Get
    End Property
    Public Function TimeCompressionForReports(primaryPeriod As TimePeriod) As TimePeriod
        ' Uses the period's start date and end time value.
        Return TimeCompressionForReports(primaryPeriod.StartDate, primaryPeriod.EndTimeValue)
    End Function

    ''' <summary>
    ''' Only the first associated report is consulted. With no reports, an issue is logged and a
    ''' yearly period on the model year end is returned. A yearly step takes the report's year-end
    ''' basis; any other step uses the constructor without a basis.
    ''' </summary>
    Public Function TimeCompressionForReports(startTime As Date, endTime As Date) As TimePeriod
        Dim tTimeStep As timeStep
        If _associatedReports.Count = 0 Then
            'not reliable, so....
            Telemetry.SubmitIssue("Could not find any associated reports", Nothing)
            Return New TimePeriod(startTime, timeStep.Year, PeriodEndBasis.ModelYearEnd, endTime)
        End If
        tTimeStep = _associatedReports.First.TimeStep
        If tTimeStep <> timeStep.Year Then
            Return New TimePeriod(startTime, tTimeStep, endTime)
        Else
            Return New TimePeriod(startTime, tTimeStep, _associatedReports.First.YearEndBasis, endTime)
        End If
    End Function
    ''' <summary>
    ''' False for sheets of Undefined type and for the sheet whose full name is "InpC"; every other
    ''' sheet needs a time axis.
    ''' </summary>
    Public ReadOnly Property NeedsTimeAxis As Boolean
        Get
            If Type = MMSheetType.Undefined Then Return False
            If _fullName = "InpC" Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The copy gets a new wrapper with this sheet's first row, time column, parent and type;
    ''' header, groups and reports are not carried over. A FirstRow name on the copy still overrides
    ''' the first row passed here.
    ''' </summary>
    Public Function CopyAfter(sheet As ISheet) As ISheet Implements ISheet.CopyAfter
        Return New WorksheetExtended(_underlyingSheet.CopyAfter(sheet), _firstRow, _firstTimeColumn, _parentHandler, _myMelviLioSheetType)
    End Function

    Public Function CopyBefore(sheet As ISheet) As ISheet Implements ISheet.CopyBefore
        ' The target must be a WorksheetExtended so that it can be unwrapped; any other ISheet
        ' fails the cast.
        Dim underSheet As IWorksheet = DirectCast(sheet, WorksheetExtended).UnderlyingSheet
        Return New WorksheetExtended(_underlyingSheet.CopyBefore(underSheet), _firstRow, _firstTimeColumn, _parentHandler, _myMelviLioSheetType)
    End Function

    ''' <summary>
    ''' Does nothing when no sheet is wrapped.
    ''' </summary>
    Public Sub Delete() Implements ISheet.Delete
        If _underlyingSheet IsNot Nothing Then
            _underlyingSheet.Delete()
        End If
    End Sub

    Public Function EvaluateRange(formula As String) As IRange Implements ISheet.EvaluateRange
        Return _underlyingSheet.EvaluateRange(formula)
    End Function

    Public Function EvaluateRanges(formula As String) As IRange() Implements ISheet.EvaluateRanges
        Return _underlyingSheet.EvaluateRanges(formula)
    End Function

    Public Function EvaluateValue(formula As String) As Object Implements ISheet.EvaluateValue
        Return _underlyingSheet.EvaluateValue(formula)
    End Function

    Public Function EvaluateValues(formula As String) As Object() Implements ISheet.EvaluateValues
        Return _underlyingSheet.EvaluateValues(formula)
    End Function

    Public ReadOnly Property Index As Integer Implements ISheet.Index
        Get
            Return _underlyingSheet.Index
        End Get
    End Property

    ''' <summary>
    ''' Returns the library's result directly rather than a new wrapper, and the same holds for
    ''' MoveBefore.
    ''' </summary>
    Public Function MoveAfter(sheet As ISheet) As ISheet Implements ISheet.MoveAfter
        Return _underlyingSheet.MoveAfter(sheet)
    End Function

    Public Function MoveBefore(sheet As ISheet) As ISheet Implements ISheet.MoveBefore
        Return _underlyingSheet.MoveBefore(sheet)
    End Function

    Public Sub [Select]() Implements ISheet.Select
        _underlyingSheet.Select()
    End Sub

    Public ReadOnly Property Tab As ITab Implements ISheet.Tab
        Get
            Return _underlyingSheet.Tab
        End Get
    End Property

    ''' <summary>
    ''' Implemented privately because the public Type property holds the model sheet type; through
    ''' ISheet, this returns the library's sheet type.
    ''' </summary>
    Private ReadOnly Property Type1 As SheetType Implements ISheet.Type
        Get
            Return _underlyingSheet.Type
        End Get
    End Property

    Public Property Visible As SheetVisibility Implements ISheet.Visible
        Get
            Return _underlyingSheet.Visible
        End Get
        Set(value As SheetVisibility)
            _underlyingSheet.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the extended workbook, so callers working through ISheet stay within the wrapper
    ''' types.
    ''' </summary>
    Public ReadOnly Property Workbook As IWorkbook Implements ISheet.Workbook
        Get
            Return _parentHandler
        End Get
    End Property

    Public ReadOnly Property WorkbookSet As IWorkbookSet Implements ISheet.WorkbookSet
        Get
            Return _underlyingSheet.WorkbookSet
        End Get
    End Property

    Public ReadOnly Property AutoFilter As IAutoFilter Implements IWorksheet.AutoFilter
        Get
            Return _underlyingSheet.AutoFilter
        End Get
    End Property

    Public Property AutoFilterMode As Boolean Implements IWorksheet.AutoFilterMode
        Get
            Return _underlyingSheet.AutoFilterMode
        End Get
        Set(value As Boolean)
            _underlyingSheet.AutoFilterMode = value
        End Set
    End Property

    Public ReadOnly Property Cells As IRange Implements IWorksheet.Cells
        Get
            Return _underlyingSheet.Cells
        End Get
    End Property

    Public Property DisplayAutomaticPageBreaks As Boolean Implements IWorksheet.DisplayAutomaticPageBreaks
        Get
            Return _underlyingSheet.DisplayAutomaticPageBreaks
        End Get
        Set(value As Boolean)
            _underlyingSheet.DisplayAutomaticPageBreaks = value
        End Set
    End Property

    Public ReadOnly Property HPageBreaks As IHPageBreaks Implements IWorksheet.HPageBreaks
        Get
            Return _underlyingSheet.HPageBreaks
        End Get
    End Property

    Public ReadOnly Property Hyperlinks As IHyperlinks Implements IWorksheet.Hyperlinks
        Get
            Return _underlyingSheet.Hyperlinks
        End Get
    End Property

    Public ReadOnly Property Names As INames Implements IWorksheet.Names
        Get
            Return _underlyingSheet.Names
        End Get
    End Property

    Public ReadOnly Property Outline As IOutline Implements IWorksheet.Outline
        Get
            Return _underlyingSheet.Outline
        End Get
    End Property

    Public ReadOnly Property PageSetup As IPageSetup Implements IWorksheet.PageSetup
        Get
            Return _underlyingSheet.PageSetup
        End Get
    End Property

    Public Property ProtectContents As Boolean Implements IWorksheet.ProtectContents
        Get
            Return _underlyingSheet.ProtectContents
        End Get
        Set(value As Boolean)
            _underlyingSheet.ProtectContents = value
        End Set
    End Property

    Public ReadOnly Property Range As IRange Implements IWorksheet.Range
        Get
            Return _underlyingSheet.Range
        End Get
    End Property

    Public Sub SaveAs(filename As String, fileFormat As FileFormat) Implements IWorksheet.SaveAs
        _underlyingSheet.SaveAs(filename, fileFormat)
    End Sub

    Public Function SaveToMemory(fileFormat As FileFormat) As Byte() Implements IWorksheet.SaveToMemory
        Return _underlyingSheet.SaveToMemory(fileFormat)
    End Function

    Public Sub SaveToStream(stream As IO.Stream, fileFormat As FileFormat) Implements IWorksheet.SaveToStream
        _underlyingSheet.SaveToStream(stream, fileFormat)
    End Sub

    Public ReadOnly Property Shapes As IShapes Implements IWorksheet.Shapes
        Get
            Return _underlyingSheet.Shapes
        End Get
    End Property

    Public Property StandardWidth As Double Implements IWorksheet.StandardWidth
        Get
            Return _underlyingSheet.StandardWidth
        End Get
        Set(value As Double)
            _underlyingSheet.StandardWidth = value
        End Set
    End Property

    Public Property TransitionExpEval As Boolean Implements IWorksheet.TransitionExpEval
        Get
            Return _underlyingSheet.TransitionExpEval
        End Get
        Set(value As Boolean)
            _underlyingSheet.TransitionExpEval = value
        End Set
    End Property

    Public Property TransitionFormEntry As Boolean Implements IWorksheet.TransitionFormEntry
        Get
            Return _underlyingSheet.TransitionFormEntry
        End Get
        Set(value As Boolean)
            _underlyingSheet.TransitionFormEntry = value
        End Set
    End Property

    Public Sub Protect(Optional password As String = Nothing, Optional protectDrawingObjects As Boolean = True, Optional protectContents As Boolean = True, Optional protectScenarios As Boolean = True, Optional userInterfaceOnly As Boolean = False, Optional allowFormattingCells As Boolean = False, Optional allowFormattingColumns As Boolean = False, Optional allowFormattingRows As Boolean = False, Optional allowInsertingColumns As Boolean = False, Optional allowInsertingRows As Boolean = False, Optional allowInsertingHyperlinks As Boolean = False, Optional allowDeletingColumns As Boolean = False, Optional allowDeletingRows As Boolean = False, Optional allowSorting As Boolean = False, Optional allowFiltering As Boolean = False, Optional allowUsingPivotTables As Boolean = False) Implements IWorksheet.Protect
        _underlyingSheet.Protect(password, protectDrawingObjects, protectContents, protectScenarios, userInterfaceOnly, allowFormattingCells, allowFormattingColumns, allowFormattingRows, allowInsertingColumns, allowInsertingRows, allowInsertingHyperlinks, allowDeletingColumns, allowDeletingRows, allowSorting, allowFiltering, allowUsingPivotTables)
    End Sub

    ''' <summary>
    ''' Private, so it can be reached only through the IWorksheet interface.
    ''' </summary>
    Private Sub Unprotect(Optional password As String = Nothing) Implements IWorksheet.Unprotect
        _underlyingSheet.Unprotect(password)
    End Sub

    ''' <summary>
    ''' A NullReferenceException from the wrapped sheet is turned into Nothing, so callers must
    ''' check for Nothing.
    ''' </summary>
    Public ReadOnly Property UsedRange As IRange Implements IWorksheet.UsedRange
        Get
            Try
                Return _underlyingSheet.UsedRange
            Catch ex As System.NullReferenceException
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property VPageBreaks As IVPageBreaks Implements IWorksheet.VPageBreaks
        Get
            Return _underlyingSheet.VPageBreaks
        End Get
    End Property

    Public ReadOnly Property WindowInfo As IWorksheetWindowInfo Implements IWorksheet.WindowInfo
        Get
            Return _underlyingSheet.WindowInfo
        End Get
    End Property

    Public ReadOnly Property WindowInfos As IWorksheetWindowInfos Implements IWorksheet.WindowInfos
        Get
            Return _underlyingSheet.WindowInfos
        End Get
    End Property

    ''' <summary>
    ''' The wrapped sheet is cast to ISheet to read the flag shared by both interfaces.
    ''' </summary>
    Public ReadOnly Property IsDisposed As Boolean Implements IFactoryChild.IsDisposed, ISheet.IsDisposed
        Get
            Return DirectCast(_underlyingSheet, ISheet).IsDisposed
        End Get
    End Property

    ''' <summary>
    ''' Compares the tab name, whereas IsInpCSheet and IsStylesSheet compare the full name.
    ''' </summary>
    Friend ReadOnly Property IsOptimisationSheet As Boolean
        Get
            If String.IsNullOrEmpty(Name) Then
                Return False
            Else
                Return Name = "Optimisation"
            End If
        End Get
    End Property
    Public ReadOnly Property IsInpCSheet As Boolean
        Get
            If String.IsNullOrEmpty(FullName) Then
                Return False
            Else
                Return FullName = "InpC"
            End If
        End Get
    End Property
    ''' <summary>
    ''' A sheet whose visibility is Hidden never counts, even when its full name is "Styles"; other
    ''' visibility values are not excluded.
    ''' </summary>
    Friend ReadOnly Property IsStylesSheet As Boolean
        Get
            If Visible = SheetVisibility.Hidden Then Return False
            If String.IsNullOrEmpty(FullName) Then
                Return False
            Else
                Return FullName = "Styles"
            End If
        End Get
    End Property
    Public ReadOnly Property Comments As IComments Implements IWorksheet.Comments
        Get
            Return _underlyingSheet.Comments
        End Get
    End Property

    Public Property EnableSelection As EnableSelection Implements IWorksheet.EnableSelection
        Get
            Return _underlyingSheet.EnableSelection
        End Get
        Set(value As EnableSelection)
            _underlyingSheet.EnableSelection = value
        End Set
    End Property

    Public Property ProtectionMode As Boolean Implements IWorksheet.ProtectionMode
        Get
            Return _underlyingSheet.ProtectionMode
        End Get
        Set(value As Boolean)
            _underlyingSheet.ProtectionMode = value
        End Set
    End Property

    Public ReadOnly Property Protection As IProtection Implements IWorksheet.Protection
        Get
            Return _underlyingSheet.Protection
        End Get
    End Property
    Public Property ProtectDrawingObjects As Boolean Implements IWorksheet.ProtectDrawingObjects
        Get
            Return _underlyingSheet.ProtectDrawingObjects
        End Get
        Set(value As Boolean)
            _underlyingSheet.ProtectDrawingObjects = value
        End Set
    End Property

    Public Property ProtectScenarios As Boolean Implements IWorksheet.ProtectScenarios
        Get
            Return _underlyingSheet.ProtectScenarios
        End Get
        Set(value As Boolean)
            _underlyingSheet.ProtectScenarios = value
        End Set
    End Property

    Public ReadOnly Property Factory As IFactory Implements IFactoryChild.Factory
        Get
            Return _underlyingSheet.Factory
        End Get
    End Property

End Class
