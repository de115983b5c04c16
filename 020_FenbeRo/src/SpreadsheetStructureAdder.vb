' Builds a generated model's structure in a SpreadsheetGear workbook. It adds sheets cloned from
' named template sheets, time axes and headers, inputs, table inputs, formulas and pointers, then
' copies each first-period cell across the periods and does the final tidying: freeze panes,
' hidden time sheets, and links to master checks and alerts. The constructor runs initialise,
' which opens the workbook and creates shared helpers (titles, formatter, sign switches, a formula
' placer chosen by options, input inserter) that most members delegate to. Per-axis period counts
' in _numberOfPeriods set how many columns each copy-across fills, so items must be placed before
' they are copied.
Imports ModelMaker.Undo
Imports SpreadsheetGear

Partial Public Class SpreadsheetStructureAdder

    ''' <summary>
    ''' Heading text handed to ScenarioInputSheets when scenario input sheets are built.
    ''' </summary>
    Const _scenarioHeading As String = "Scenarios"
    ''' <summary>
    ''' Sheet name and top-left range name that AddReviewSheetIfNeeded passes on to Review.
    ''' </summary>
    Const _reviewSheetName As String = "Review"
    Const _reviewTableTopLeft As String = "ReviewTable"
    Private _modelPeriodVariable As ISourceModelVariable
    Private _mainPrimarySecondaryAxes As SheetHeader
    Public Event UserInputNeeded(ByVal sender As Object, ByVal message As String, ByRef proceed As Boolean)
    Private _mOpeningBalancePrefixText As String
    Private _mOpeningBalanceSuffixText As String
    Private _mMovementBalancePrefixText As String
    Private _mMovementBalanceSuffixText As String
    Private _mClosingBalancePrefixText As String
    Private _mClosingBalanceSuffixText As String
    Private _defaultFirstTimeColumn As Integer
    Private ReadOnly functionTree As SourceModelVariables
    ''' <summary>
    ''' Number of periods for each time axis, set once by the constructor. Every copy-across uses it
    ''' as the total width, counting the source column, and initialise reads the Primary entry, so
    ''' that key must be present.
    ''' </summary>
    Private _numberOfPeriods As Dictionary(Of TimeAxis, Integer)
    Private _previousFormulaWas1D As Boolean
    Private _myOptions As ModelMakerOptions
    Private _myBook As WorkbookExtended
    Private _dimensionsInSeparateColumn As Boolean
    Private _saveFormat As FileFormat
    Private _groupBlocks As Boolean
    Private _insertNameOfFormula As Boolean
    Private _mAddTitles As Boolean
    Private _inputSheets As New Dictionary(Of TimeAxis, WorksheetExtended)
    Private _titleAdder As TitleAdder
    Private _formulaAdder As FormulaPlacer
    Private _inputHandler As InputItemInserter
    Private _fastHandler As FASTItems
    Private _formatHandler As Formatter
    Private _signSwitchHandler As SignSwitchAdder
    Private _tableInputAdder As TableInputAdder
    Private _timeLines As Dictionary(Of TimeAxis, TimePeriod)
    Private _standardTimeFunctionNames As Dictionary(Of StandardNameEnum, String)
    Private _periodNumberVar As ISourceModelVariable
    ''' <summary>
    ''' Exposes the placer that initialise chose, either FASTFormulaPlacer or SmartFormulaPlacer,
    ''' for callers needing it directly.
    ''' </summary>
    Friend ReadOnly Property FormulaPlacer() As FormulaPlacer
        Get
            Return _formulaAdder
        End Get
    End Property

    ''' <summary>
    ''' Lays out a table input. Dimensions chosen as "across" become columns, one per element
    ''' combination, and the variable's remaining dimensions become rows, one per combination. Each
    ''' cell is positioned for the variable, formatted, and labelled in the label column. Both
    ''' columns are zero-based, since initialise passes the options' one-based columns minus one.
    ''' </summary>
    Private Class TableInputAdder

        Private ReadOnly _firstCol As Integer
        Private ReadOnly labelColumn As Integer
        Private ReadOnly formatter As Formatter
        Private ReadOnly inputHandler As InputItemInserter
        Private ReadOnly titleHandler As TitleAdder

        ''' <summary>
        ''' Returns the variable's dimensions that are not across, keeping their order. Nothing or
        ''' an empty collection gives an empty MMDimensions, which the caller treats as a single-row
        ''' table.
        ''' </summary>
        Private Function getDimensionsDown(ByVal dimensions As MMDimensions, ByVal dimensionsAcross As ICollection(Of MMDimension)) As MMDimensions
            Dim result As New MMDimensions
            If dimensions IsNot Nothing AndAlso dimensions.Any Then
                For iDimension As Integer = 0 To dimensions.Count - 1
                    If Not dimensionsAcross.Contains(dimensions(iDimension)) Then
                        result.Add(dimensions(iDimension))
                    End If
                Next
            End If
            Return result
        End Function

        Friend Sub New(ByVal firstColumn As Integer, ByVal labelColumn As Integer, ByVal formatter As Formatter, ByVal inputHandler As InputItemInserter, ByVal titleHandler As TitleAdder)
            _firstCol = firstColumn
            Me.labelColumn = labelColumn
            Me.formatter = formatter
            Me.inputHandler = inputHandler
            Me.titleHandler = titleHandler
        End Sub

        ''' <summary>
        ''' Anchors the table at the sheet's next free row, in the first time column. Headings go
        ''' one column to the right of that anchor and are the only value returned, so the result is
        ''' Nothing when insertHeadings is False. After the cells are laid out, the input inserter
        ''' fills in the values, and one extra row is skipped to leave a gap before the next table.
        ''' </summary>
        Friend Function AddTableInput(ByVal inpTSheet As WorksheetExtended, ByVal tVar As ISourceModelVariable, ByVal dimensionsAcross As MMDimensions, ByVal insertHeadings As Boolean, ByVal useNamedRangeIfExists As Boolean, ByVal headerVars As List(Of ISourceModelVariable)) As IRange
            Dim targetCell As IRange = inpTSheet.StartOfNextRow.Offset(0, _firstCol)
            Dim dimensionsDown As MMDimensions = getDimensionsDown(tVar.Dimensions, dimensionsAcross)

            Dim dimCombsAcross As List(Of MMElements) = dimensionsAcross.AllCombinations

            Dim result As IRange = Nothing
            If insertHeadings Then
                result = InputSheetCreator.ColumnHeadingsForTableSheet(inpTSheet, targetCell.Row, targetCell.Column + 1, dimensionsAcross)
            End If

            ' Without down dimensions the whole table is one row of across cells. The all-or-none
            ' overlap check below is not made on this path.
            If dimensionsDown.Any Then
                insertTableInputWithDimensionsDown(targetCell, inpTSheet, tVar, dimensionsAcross, dimensionsDown, dimCombsAcross)
            Else

                ' Passing Nothing for the row elements means each cell's element set is just its
                ' across combination.
                placeOneItem(targetCell, tVar, Nothing, dimCombsAcross)

            End If
            inputHandler.PopulateTableInput(inpTSheet, tVar, formatter, useNamedRangeIfExists)
            inpTSheet.SkipRows(1)
            Return result
        End Function

        Private Sub insertTableInputWithDimensionsDown(ByVal targetCell As IRange, ByVal inpTSheet As WorksheetExtended, ByVal tVar As ISourceModelVariable, ByVal dimensionsAcross As MMDimensions, ByVal dimsDown As MMDimensions, ByVal dimCombsAcross As List(Of MMElements))
            ' A variable must carry all or none of the across dimensions; a partial overlap
            ' throws. The none test runs first, so an empty dimensionsAcross, which passes
            ' both tests, takes the first branch, where each row gets a single cell.
            If hasNoneOfDimensions(tVar, dimensionsAcross) Then
                ' Each row gets a single cell, with an empty across combination, so the cell's
                ' elements are just the row's down combination.
                For Each elems As MMElements In dimsDown.AllCombinations()
                    placeOneItem(targetCell, tVar, elems, New List(Of MMElements) From {New MMElements})
                    ' The local target cell and the sheet's own row pointer advance together, so
                    ' later writes through inpTSheet start below the rows placed here.
                    targetCell = targetCell.Offset(1, 0)
                    inpTSheet.SkipRows(1)
                Next
            ElseIf hasAllOfDimensions(tVar, dimensionsAcross) Then
                ' Each row spans all across combinations. The row's down elements are merged into
                ' every cell's element set.
                For Each elems As MMElements In dimsDown.AllCombinations()
                    placeOneItem(targetCell, tVar, elems, dimCombsAcross)
                    targetCell = targetCell.Offset(1, 0)
                    inpTSheet.SkipRows(1)
                Next
            Else
                Throw New NotImplementedException("Cannot process a table input which has SOME of the dimensions across")
            End If
        End Sub

        ''' <summary>
        ''' A variable with no dimensions (Nothing) returns False here even when dimensionsAcross is
        ''' empty. Otherwise each across dimension must be contained in the variable's dimensions.
        ''' </summary>
        Private Function hasAllOfDimensions(ByVal tVar As ISourceModelVariable, ByVal dimensionsAcross As MMDimensions) As Boolean
            If dimensionsAcross Is Nothing Then
                Throw New ArgumentNullException(NameOf(dimensionsAcross))
            End If
            If tVar.Dimensions Is Nothing Then
                Return False
            End If
            For Each elem As MMDimension In dimensionsAcross
                If Not tVar.Dimensions.Contains(elem) Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Mirror of hasAllOfDimensions. A variable with no dimensions has none of them, so it
        ''' returns True.
        ''' </summary>
        Private Function hasNoneOfDimensions(ByVal tVar As ISourceModelVariable, ByVal dimensionsAcross As MMDimensions) As Boolean
            If dimensionsAcross Is Nothing Then
                Throw New ArgumentNullException(NameOf(dimensionsAcross))
            End If
            If tVar.Dimensions Is Nothing Then
                Return True
            End If
            For Each elem As MMDimension In dimensionsAcross
                If tVar.Dimensions.Contains(elem) Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Writes one row of cells moving right from targetCell, one for each across combination.
        ''' Example: two across combinations A and B with row elements R give cells with elements
        ''' {A,R} and {B,R}.
        ''' </summary>
        Private Sub placeOneItem(ByVal targetCell As IRange, ByVal formulaToAdd As ISourceModelVariable, ByVal elemsForRow As MMElements, ByVal elemCombsAcross As List(Of MMElements))
            If targetCell Is Nothing Then
                Throw New ArgumentNullException(NameOf(targetCell))
            End If
            If formulaToAdd Is Nothing Then
                Throw New ArgumentNullException(NameOf(formulaToAdd))
            End If
            If elemCombsAcross Is Nothing Then
                Throw New ArgumentNullException(NameOf(elemCombsAcross))
            End If
            For Each elems As MMElements In elemCombsAcross
                ' A fresh MMElements is built from the combination, so adding the row elements
                ' does not alter the caller's list entries.
                Dim totalElems As New MMElements(elems)
                If elemsForRow IsNot Nothing Then
                    totalElems.AddRange(elemsForRow)
                End If
                formulaToAdd.InitialisePositionInExcel(targetCell, totalElems, TimeAxis.Unknown)
                formatter.FormatAsCalculation(targetCell, formulaToAdd)

                ' The offset moves back to column zero and then forward to labelColumn, landing on
                ' the label column in the same row. Every across cell in a row writes its labels
                ' to this same cell, with that cell's font.
                Dim labelCell As IRange = targetCell.Offset(0, -targetCell.Column + labelColumn)
                titleHandler.InsertLabels(labelCell, elemsForRow, formulaToAdd, targetCell.Font)

                ' Only the local copy of targetCell moves right. The caller's cell stays at the
                ' row start, ready for its own Offset(1, 0).
                targetCell = targetCell.Offset(0, 1)
            Next
        End Sub
    End Class
    ''' <summary>
    ''' Delegates to the placer chosen in initialise. elemComb is optional and defaults to Nothing.
    ''' </summary>
    Friend Function PlaceFormula(ByVal resultNotCalc As Boolean, ByVal startCell As IRange, ByVal func As ISourceModelVariable, ByVal anchorRows As Boolean, ByVal spacerRowsAfter As Boolean,
                                  ByVal axis As TimeAxis, ByVal sheetRepeatElements As List(Of MMElements), Optional ByVal elemComb As MMElements = Nothing) As IRange
        Return _formulaAdder.PlaceFormula(resultNotCalc, startCell, func, anchorRows, spacerRowsAfter, axis, sheetRepeatElements, elemComb)
    End Function

    ''' <summary>
    ''' Places the row total or scenario-dependent item through the formula placer's
    ''' AddRowTotalOrScenarioDependent.
    ''' </summary>
    Friend Function PlaceScenarioSelector(ByVal startRow As IRange, ByVal axis As TimeAxis, ByVal pElemComb As MMElements, ByVal sheetByElems As Boolean,
                                          ByVal sheetRepeatElements As List(Of MMElements), ByVal depFormula As ISourceModelVariable) As IRange
        Return _formulaAdder.AddRowTotalOrScenarioDependent(startRow, axis, pElemComb, sheetByElems, sheetRepeatElements, depFormula)
    End Function

    Friend Function AddScenarioInputSubscripted(ByVal baseSheetExtended As WorksheetExtended, ByVal value As ISourceModelVariable, ByVal tElems As MMElements, ByVal axis As TimeAxis, ByVal useNamedRangesIfExist As Boolean) As Integer
        ' Uses the input name column from the options held by this class. The plain subscripted
        ' variant below passes the shared formatter instead.
        Return _inputHandler.AddScenarioInputSubscripted(baseSheetExtended, value, tElems, axis, _myOptions.InputNameColumn, useNamedRangesIfExist)
    End Function
    Friend Function AddInputSubscripted(ByVal baseSheetExtended As WorksheetExtended, ByVal value As ISourceModelVariable, ByVal tElems As MMElements, ByVal axis As TimeAxis, ByVal useNamedRangesIfExist As Boolean) As Integer
        Return _inputHandler.AddInputSubscripted(baseSheetExtended, value, tElems, _formatHandler, axis, useNamedRangesIfExist)
    End Function

    ''' <summary>
    ''' Numbers outside 1..NumberOfScenariosInModel return False before any other work is done.
    ''' </summary>
    Function SwitchToScenario(ByVal scenarioNumber As Integer, ByVal recalculate As Boolean) As Boolean
        If scenarioNumber < 1 OrElse scenarioNumber > NumberOfScenariosInModel Then
            Return False
        End If
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Reports 0 scenarios for every layout except OneSheetForConstantsOneForSeries, which throws.
    ''' </summary>
    Public ReadOnly Property NumberOfScenariosInModel As Integer
        Get
            If _myOptions.InputSheetLayout = LayoutOption.OneSheetForConstantsOneForSeries Then
                Throw New NotImplementedException()
            End If
            Return 0
        End Get
    End Property

    Sub CalculateScenario()
        If _myBook IsNot Nothing Then
            ' The workbook set is locked around the recalculation.
            With _myBook.WorkbookSet
                .GetLock()
                .Calculate()
                .ReleaseLock()
            End With
        End If
    End Sub

    Friend Function SheetAssociatedWithGroup(ByVal pGroup As GroupAxis, ByVal shtType As MMSheetType, ByVal groups As MMGroups) As WorksheetExtended
        Return _myBook.SheetAssociatedWithGroup(pGroup, shtType, groups)
    End Function
    ''' <summary>
    ''' Returns the first input-type sheet whose associated reports include tReport, or Nothing if
    ''' no sheet matches. Sheets of other types are ignored even when they hold the report.
    ''' </summary>
    Friend Function InputSheetAssociatedWithReport(ByVal tReport As IReport) As WorksheetExtended
        For Each sheetExtended As WorksheetExtended In _myBook.WorksheetsExtended
            If sheetExtended.Type = MMSheetType.InputSheet AndAlso sheetExtended.AssociatedReports.Contains(tReport) Then
                Return sheetExtended
            End If
        Next
        Return Nothing
    End Function

    Public Sub HideGridlines()
        ' A COMException ends the loop quietly, so sheets after the one that raised it keep their
        ' gridlines.
        Try
            For Each sht As IWorksheet In _myBook.UnderlyingBook.Worksheets
                sht.WindowInfo.DisplayGridlines = False
            Next
        Catch ex As System.Runtime.InteropServices.COMException

        End Try
    End Sub

    ''' <summary>
    ''' Rejects a missing destination sheet up front, then delegates using the options' input name
    ''' column.
    ''' </summary>
    Friend Function AddScenarioInput(ByVal destSheet As WorksheetExtended, ByVal tModifiedValue As ISourceModelVariable, ByVal axis As TimeAxis, ByVal useNamedRangeIfExists As Boolean, ByVal elemsOnly As MMElements) As Integer
        If destSheet Is Nothing Then
            Throw New ArgumentNullException(NameOf(destSheet))
        End If
        Return _inputHandler.AddScenarioInput(destSheet, tModifiedValue, axis, _myOptions.InputNameColumn, useNamedRangeIfExists, elemsOnly)
    End Function

    ''' <summary>
    ''' Gates AddLeftHandTitle. initialise sets it to True.
    ''' </summary>
    Friend Property AddGroupTitles() As Boolean
        Get
            Return _mAddTitles
        End Get
        Set(ByVal value As Boolean)
            _mAddTitles = value
        End Set
    End Property
    ''' <summary>
    ''' The fixed Excel 2007 row limit constant, independent of how many rows the workbook actually
    ''' uses.
    ''' </summary>
    Public ReadOnly Property LastRow() As Integer
        Get
            Return GlobalConstants.GMaxRowsExcel2007
        End Get
    End Property
    Public ReadOnly Property FileName() As String
        Get
            Return _myBook.FullName
        End Get
    End Property

    ''' <summary>
    ''' DirectCast throws InvalidCastException if the workbook's Worksheets collection is not a
    ''' WorksheetsExtended.
    ''' </summary>
    Function Worksheets() As WorksheetsExtended
        Return DirectCast(_myBook.Worksheets, WorksheetsExtended)
    End Function

    ''' <summary>
    ''' Runs copy-paste passes until the optimisation handler's remaining difference is within
    ''' tolerance or the pass limit is reached. Each pass copies values, recalculates, and reads the
    ''' difference. Starting at twice the tolerance forces the first pass. Example: with tolerance
    ''' 0.001 and limit 5, differences of 0.3 then 0.0004 stop after two passes and return 0. A
    ''' limit of zero runs nothing and returns 0.002. NaN returns at once, and no handler means 0.
    ''' </summary>
    Function IterateCopyPasteIfNeeded(ByVal maxCopyPasteIterations As Integer, ByVal allowedTolerance As Double) As Double
        If _optimisationBlockHandler Is Nothing Then
            Return 0
        End If
        Dim copyPasteIterations As Integer = 0
        Dim remainingMaxDifference As Double = allowedTolerance * 2
        Do While copyPasteIterations < maxCopyPasteIterations AndAlso remainingMaxDifference > allowedTolerance
            _optimisationBlockHandler.CopyValuesToPasteVariables()
            Workbook.WorkbookSet.Calculate()
            remainingMaxDifference = _optimisationBlockHandler.RemainingMaxDifference
            If Double.IsNaN(remainingMaxDifference) Then
                Return Double.NaN
            End If
            copyPasteIterations += 1
        Loop
        If remainingMaxDifference < allowedTolerance Then
            Return 0
        Else
            Return remainingMaxDifference
        End If
    End Function
    Function SingleFormulaInserter(ByVal vars As SourceModelVariables, ByVal parser As IModelParser) As SingleFormulaInserter
        If parser Is Nothing Then
            Throw New ArgumentNullException(NameOf(parser))
        End If
        If vars Is Nothing Then
            Throw New ArgumentNullException(NameOf(vars))
        End If
        ' The inserter gets the same options, formatter, workbook, FAST items, title adder,
        ' sign-switch adder, period counts and period-number variable as this class, plus Me, so
        ' what it inserts matches the rest of the build.
        Return New SingleFASTFormulaInserter(_myOptions, _formatHandler, _myBook, _fastHandler, _titleAdder, _signSwitchHandler,
                                             _numberOfPeriods, vars, _periodNumberVar, parser, Me)
    End Function

    Function FindNamesOfBlankSheets() As List(Of String)
        Return _myBook.FindNamesOfBlankSheets()
    End Function
    ''' <summary>
    ''' Any exception during saving is reported only as False, with its details discarded. SaveAs
    ''' below does the same.
    ''' </summary>
    Function Save() As Boolean
        Try
            _myBook.Save()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Function SaveAs(ByVal fileName As String, ByVal fileFormat As FileFormat) As Boolean
        Try
            _myBook.SaveAs(fileName, fileFormat)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Sub Close()
        _myBook.Close()
    End Sub
    Function ContainsSheet(ByVal SheetName As String) As Boolean
        Return _myBook.ContainsSheet(SheetName)
    End Function
    Sub AddReviewSheetIfNeeded(ByVal reviewColumn As Boolean)
        Review.AddReviewSheetIfNeeded(reviewColumn, _myBook, _reviewSheetName, _reviewTableTopLeft)
    End Sub
    ''' <summary>
    ''' Adds a main-axis sheet with no name suffix.
    ''' </summary>
    Function AddSheet(ByVal baseSheetType As MMSheetType, ByVal sheetGroup As MMGroup, ByVal elemComb As MMElements) As WorksheetExtended
        Return AddSheet(baseSheetType, sheetGroup, elemComb, "", TimeAxis.Main)
    End Function
    ''' <summary>
    ''' Clones the template sheet matching the sheet type. Secondary-time-base sheets reuse the
    ''' Results template. Cover sheets throw, and unlisted types throw ArgumentOutOfRangeException.
    ''' </summary>
    Function AddSheet(ByVal baseSheetType As MMSheetType, ByVal sheetGroup As MMGroup, ByVal elemComb As MMElements, ByVal sheetSuffix As String, ByVal pAxis As TimeAxis) As WorksheetExtended
        Dim baseSheet As WorksheetExtended
        Select Case baseSheetType
            Case MMSheetType.InputSheet
                baseSheet = _myBook.WorksheetsExtended(GlobalConstants.SingleInputSheetName)
            Case MMSheetType.InputSheetTable
                baseSheet = _myBook.WorksheetsExtended("InpT")
            Case MMSheetType.CalculationSheet
                baseSheet = _myBook.WorksheetsExtended("Calculations")
            Case MMSheetType.CalculationSheetTable
                baseSheet = _myBook.WorksheetsExtended("Calculations Table")
            Case MMSheetType.ResultsSheet
                baseSheet = _myBook.WorksheetsExtended("Results")
            Case MMSheetType.ResultsSheetTable
                baseSheet = _myBook.WorksheetsExtended("Results Table")
            Case MMSheetType.SecondaryTimeBaseSheet
                baseSheet = _myBook.WorksheetsExtended("Results")
            Case MMSheetType.CoverSheet
                Throw New NotImplementedException
            Case Else
                Throw New ArgumentOutOfRangeException
        End Select
        Dim newSheetName As String
        ' Naming rules: with no group the name is the suffix, or "Unallocated" if the suffix is
        ' empty. With a group it is the group's fully qualified name plus the suffix, plus "
        ' (elements)" when the combination has any elements. Example: group "Revenue", suffix "",
        ' elements UK gives "Revenue (UK)".
        If sheetGroup Is Nothing Then
            If sheetSuffix = "" Then
                newSheetName = "Unallocated"
            Else
                newSheetName = sheetSuffix
            End If
        Else
            newSheetName = sheetGroup.FullyQualifiedName & sheetSuffix
            If elemComb IsNot Nothing AndAlso elemComb.Any Then
                newSheetName &= " (" & elemComb.ToString() & ")"
            End If
        End If
        ' Duplicates get a numeric suffix first, so the stored name matches the sheet actually
        ' created.
        newSheetName = amendIfExisting(newSheetName)
        ' Without a group, a default Color structure is passed in place of the group's tab colour.
        Dim newSheet As WorksheetExtended = _myBook.AddSheet(baseSheet, newSheetName, If(sheetGroup Is Nothing, New System.Drawing.Color, sheetGroup.TabOrHeadingColour))
        newSheet.Type = baseSheetType
        newSheet.AssociatedTopLevelGroup = sheetGroup
        newSheet.Elements = elemComb
        newSheet.TimeAxis = pAxis
        ' Only ResultsSheet types are recorded. SecondaryTimeBaseSheet sheets cloned from the
        ' Results template are not.
        If baseSheetType = MMSheetType.ResultsSheet Then
            _resultsSheetNames.Add(newSheetName)
        End If
        Return newSheet
    End Function
    ''' <summary>
    ''' Names of every results sheet added through AddSheet, in the order added. The property hands
    ''' out this same list.
    ''' </summary>
    Private _resultsSheetNames As New List(Of String)
    Friend ReadOnly Property ResultSheetNames As List(Of String)
        Get
            Return _resultsSheetNames
        End Get
    End Property
    Sub AddScenarioInputSheets(ByVal scenarioSelectorCellAddress As String, ByVal numberOfInputSheets As Integer, ByVal groups As MMGroups)
        ' The last argument tells ScenarioInputSheets whether the save format is Excel8.
        Dim SIS As New ScenarioInputSheets(_myBook, _myOptions.InputSheetLayout, _scenarioHeading, _myOptions.SaveFormat = FileFormat.Excel8)
        SIS.AddScenarioInputSheets(scenarioSelectorCellAddress, numberOfInputSheets, groups)
    End Sub


    ''' <summary>
    ''' Points each sheet's sheet-level "MasterALERT" cell at the master alert variable, using an
    ''' address that is workbook-level relative to that cell. Any sheet lacking the name, or raising
    ''' an exception, is skipped without stopping the loop.
    ''' </summary>
    Public Sub InsertMasterAlertsInHeader(ByVal masterAlertVar As ISourceModelVariable)
        If _myBook IsNot Nothing AndAlso masterAlertVar IsNot Nothing Then
            Dim masterAlertRng = masterAlertVar.GetWhereInExcel(Nothing, False)
            For Each pSheet As IWorksheet In _myBook.Worksheets
                Try
                    Dim pName As IName = pSheet.Names("MasterALERT")
                    If pName IsNot Nothing Then
                        Dim pRange As IRange = pName.RefersToRange
                        FormulaPutter.SetFormula(pRange, "= " & ExcelLocationHelper.WorkbookLevelAddress(masterAlertRng, pRange))
                    End If

                Catch ex As Exception

                End Try
            Next
        End If
    End Sub
    ''' <summary>
    ''' Same as InsertMasterAlertsInHeader, but for the sheet-level "MasterCHK" name and the master
    ''' check variable.
    ''' </summary>
    Public Sub InsertMasterChecksInHeader(ByVal masterCheckVar As ISourceModelVariable)
        If _myBook IsNot Nothing AndAlso masterCheckVar IsNot Nothing Then
            Dim masterCheckRng = masterCheckVar.GetWhereInExcel(Nothing, False)
            For Each pSheet As IWorksheet In _myBook.Worksheets
                Try
                    Dim pName As IName = pSheet.Names("MasterCHK")
                    If pName IsNot Nothing Then
                        Dim pRange As IRange = pName.RefersToRange
                        FormulaPutter.SetFormula(pRange, "= " & ExcelLocationHelper.WorkbookLevelAddress(masterCheckRng, pRange))
                    End If

                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each call builds a TimeStructure from the shared timelines and time-row options. The header
    ''' it produces is registered on the sheet and also returned.
    ''' </summary>
    Friend Function AddTimeAxisAndHeadingsOneSheet(ByVal tNewSheet As WorksheetExtended, ByVal baseTimePeriod As TimePeriod) As SheetHeader
        Dim tStruc As New TimeStructure(tNewSheet.Parent, _timeLines, _myOptions.TimeRow, _myOptions.FirstTimeColumn,
                                        _myOptions.FastSpacesBetweenArguments, _myOptions.AllAxesHaveSameNumberOfPeriods,
                                        _standardTimeFunctionNames)
        Dim pHead As SheetHeader = tStruc.AddTimeAxisAndHeadingsOneSheet(tNewSheet)
        tNewSheet.AddHeader(pHead)
        Return pHead
    End Function
    ''' <summary>
    ''' Like the overload above, but the header is built for the given time compression factor pair.
    ''' </summary>
    Friend Function AddTimeAxisAndHeadingsOneSheet(ByVal whichSheet As WorksheetExtended, ByVal timeCompressionFactorPair As TimeCompressionFactorPair) As SheetHeader
        Dim tStruc As New TimeStructure(whichSheet.Parent, _timeLines, _myOptions.TimeRow, _myOptions.FirstTimeColumn,
                                        _myOptions.FastSpacesBetweenArguments, _myOptions.AllAxesHaveSameNumberOfPeriods,
                                        _standardTimeFunctionNames)
        Dim pHead As SheetHeader = tStruc.AddTimeAxisAndHeadingsOneSheet(whichSheet, timeCompressionFactorPair)
        whichSheet.AddHeader(pHead)
        Return pHead
    End Function

    ''' <summary>
    ''' Appends "_n" starting at 2 until the name is free. Example: with "Costs" and "Costs_2"
    ''' present, "Costs" becomes "Costs_3". A free name is returned unchanged.
    ''' </summary>
    Private Function amendIfExisting(ByVal pSheetName As String) As String
        Dim pCount As Integer = 1
        If Not _myBook.WorksheetsExtended.Contains(pSheetName) Then
            Return pSheetName
        Else
            Dim newName As String
            Do
                pCount += 1
                newName = pSheetName & "_" & CStr(pCount)
            Loop While _myBook.WorksheetsExtended.Contains(newName)
            Return newName
        End If
    End Function

    ''' <summary>
    ''' Stores the period counts and period-number variable before initialise, because the helpers
    ''' it builds read both. Timelines and time-function names are only used by later TimeStructure
    ''' calls, so they can be set afterwards. A missing period-number variable throws before
    ''' anything is built.
    ''' </summary>
    Public Sub New(ByVal FunctionTree As SourceModelVariables, ByVal options As ModelMakerOptions,
                   ByVal numberOfPeriods As Dictionary(Of TimeAxis, Integer), ByVal timeFunctions As Dictionary(Of StandardNameEnum, String),
                   ByVal timeLines As Dictionary(Of TimeAxis, TimePeriod), ByVal periodNumberVar As ISourceModelVariable,
                   ByVal populatePivotLinks As Boolean, ByVal noOfCasesInModel As Integer, ByVal noOfScenariosInModel As Integer)
        functionTree = FunctionTree
        _numberOfPeriods = numberOfPeriods
        If periodNumberVar Is Nothing Then
            Throw New ArgumentNullException(NameOf(periodNumberVar))
        End If
        _periodNumberVar = periodNumberVar
        initialise(Nothing, options, populatePivotLinks, noOfCasesInModel, noOfScenariosInModel)
        _timeLines = timeLines
        _standardTimeFunctionNames = timeFunctions
    End Sub

    ''' <summary>
    ''' Creates the workbook, from the options' template when no file is given, and then the helpers
    ''' in dependency order. The formatter, title adder and FAST items must exist before the formula
    ''' placer, input inserter and table adder that receive them.
    ''' </summary>
    Private Sub initialise(ByVal ssGearFile As IWorkbook, ByVal options As ModelMakerOptions, ByVal populatePivotLinks As Boolean,
                           ByVal noOfCasesInModel As Integer, ByVal noOfScenariosInModel As Integer)
        setOptions(options, ssGearFile)
        _myOptions = options
        If ssGearFile Is Nothing Then
            _myBook = New WorkbookExtended(options.TemplateBook, options)
        Else
            _myBook = New WorkbookExtended(ssGearFile, options)
        End If
        _mAddTitles = True
        _titleAdder = New TitleAdder(_myOptions)
        _fastHandler = New FASTItems(_myOptions)
        ' Sign switches are sized to the Primary axis period count, so a numberOfPeriods without a
        ' Primary key fails here.
        _signSwitchHandler = New SignSwitchAdder(_myOptions.InputNameColumn, _myOptions.InputUnitsColumn, _numberOfPeriods(TimeAxis.Primary),
                                                _fastHandler, _myOptions.DimensionsInSeparateColumn, _myOptions.OpeningBalancesTogether)

        _formatHandler = New Formatter(_myOptions.DimensionsInSeparateColumn, _myOptions.InputNameColumn,
                                       ModelMakerOptions.ApplyFASTNumberFormatsAndColours, _myOptions.SpacingRowsSize)

        ' The FastBlockStructure option picks the placer. Only the FAST placer receives the
        ' function tree and the sign-switch adder.
        If _myOptions.FastBlockStructure Then
            _formulaAdder = New FASTFormulaPlacer(functionTree, _myOptions, _formatHandler, _myBook, _fastHandler, _titleAdder,
                                                  _signSwitchHandler, populatePivotLinks, _numberOfPeriods, _periodNumberVar)
        Else
            _formulaAdder = New SmartFormulaPlacer(_myOptions, _formatHandler, _myBook, _titleAdder, populatePivotLinks,
                                                   _numberOfPeriods, _periodNumberVar)
        End If
        _inputHandler = New InputItemInserter(_myOptions, _numberOfPeriods, noOfCasesInModel, noOfScenariosInModel, _titleAdder, _fastHandler, _formatHandler)
        ' The options hold one-based columns, while TableInputAdder offsets from column zero,
        ' hence the minus one.
        _tableInputAdder = New TableInputAdder(options.FirstTimeColumn - 1, options.InputNameColumn - 1, _formatHandler, _inputHandler, _titleAdder)
    End Sub

    Public ReadOnly Property Workbook() As IWorkbookExtended
        Get
            Return _myBook
        End Get
    End Property

    ''' <summary>
    ''' The options are stored in _myOptions here, and initialise stores them again right after this
    ''' call.
    ''' </summary>
    Private Sub setOptions(ByVal myOpt As ModelMakerOptions, ByVal baseFile As IWorkbook)
        Dim pTemplate As XLTemplateBook
        If baseFile Is Nothing Then
            pTemplate = myOpt.TemplateBook
        End If
        _myOptions = myOpt
    End Sub

    Public Sub AddPointersInHeader(ByVal primaryHeaderVars As List(Of ISourceModelVariable), ByVal secondaryHeaderVars As List(Of ISourceModelVariable),
                                   ByVal headerVars As Dictionary(Of TimeCompressionFactorPair, IEnumerable(Of ISourceModelVariable)),
                                   ByVal allInputsConstant As Boolean)
        ' Builds a fresh TimeStructure and passes the Primary timeline as the base. _timeLines
        ' must therefore hold a Primary entry.
        Dim tStruc As New TimeStructure(_myBook, _timeLines, _myOptions.TimeRow, _myOptions.FirstTimeColumn,
                                        _myOptions.FastSpacesBetweenArguments, _myOptions.AllAxesHaveSameNumberOfPeriods,
                                        _standardTimeFunctionNames)
        tStruc.AddPointersInHeader(primaryHeaderVars, secondaryHeaderVars, headerVars, _timeLines(TimeAxis.Primary), allInputsConstant)
    End Sub

    Public Function AddTimeAxisAndHeadings(ByVal myTimePeriod As Dictionary(Of TimeAxis, TimePeriod)) As Dictionary(Of String, SheetHeader)
        Dim tStruc As New TimeStructure(_myBook, _timeLines, _myOptions.TimeRow, _myOptions.FirstTimeColumn,
                                        _myOptions.FastSpacesBetweenArguments, _myOptions.AllAxesHaveSameNumberOfPeriods,
                                        _standardTimeFunctionNames)
        Return tStruc.AddTimeAxisAndHeadings
    End Function

    Friend Function AddLeftHandTitle(ByVal sheetName As String, ByVal titleText As String, ByVal blankLinesBefore As Integer, ByVal blankLinesAfter As Integer, ByVal titleColumnOffset As Integer, ByVal grp As MMGroup) As Boolean
        Return AddLeftHandTitle(_myBook.WorksheetByFullName(sheetName), titleText, blankLinesBefore, blankLinesAfter, titleColumnOffset, grp)
    End Function

    ''' <summary>
    ''' Returns False and adds nothing when group titles are off. A Nothing group gives no heading
    ''' colour through the null-conditional.
    ''' </summary>
    Friend Function AddLeftHandTitle(ByVal sht As WorksheetExtended, ByVal titleText As String, ByVal blankLinesBefore As Integer, ByVal blankLinesAfter As Integer, ByVal titleColumnOffset As Integer, ByVal grp As MMGroup) As Boolean
        If _mAddTitles Then
            _titleAdder.AddLeftHandTitle(sht, titleText, blankLinesBefore, blankLinesAfter, titleColumnOffset, grp, grp?.TabOrHeadingColour)
            Return True
        End If
        Return False
    End Function

    Friend Function SheetAssociatedWithReport(ByVal rep As IReport) As WorksheetExtended
        Return _myBook.SheetAssociatedWithReport(rep)
    End Function
    Friend Function SheetsAssociatedWithReport(ByVal rep As IReport) As IEnumerable(Of WorksheetExtended)
        Return _myBook.SheetsAssociatedWithReport(rep)
    End Function

    ''' <summary>
    ''' Undefined and cover sheets keep their panes unfrozen. Every other sheet type is passed on
    ''' for freezing.
    ''' </summary>
    Sub FreezeFrames()
        For Each pSheetExtended As WorksheetExtended In _myBook.WorksheetsExtended
            Dim pType As MMSheetType = pSheetExtended.Type
            Select Case pType
                Case MMSheetType.Undefined, MMSheetType.CoverSheet
                Case Else

                    freezeFramesOneSheet(pSheetExtended)
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Hidden sheets are skipped. The target cell is zero-based: one-based option row
    ''' FirstInputFunctionRow and the sheet's first time column. It is selected and activated, and
    ''' the scroll position is reset to the origin before panes are frozen.
    ''' </summary>
    Private Sub freezeFramesOneSheet(ByVal SSGearSheet As WorksheetExtended)
        If SSGearSheet.Visible = SheetVisibility.Visible Then
            With SSGearSheet
                .Select()
                Dim targetRange As IRange = .Cells(_myOptions.FirstInputFunctionRow - 1, SSGearSheet.FirstTimeColumn - 1)
                targetRange.Select()
                targetRange.Activate()
                With .WindowInfo
                    .ScrollColumn = 0
                    .ScrollRow = 0
                    .FreezePanes = True
                End With
            End With
        End If
    End Sub

    Public Sub FormatSubscriptColumns()
        _formatHandler.FormatSubscriptColumns(_myBook.WorksheetsExtended)
    End Sub
    ''' <summary>
    ''' Delegates to the input inserter with the shared formatter. The returned integer comes
    ''' straight from it.
    ''' </summary>
    Friend Function AddInput(ByVal inputSheet As WorksheetExtended, ByVal inputDetails As ISourceModelVariable, ByVal axis As TimeAxis,
                             ByVal useNamedRangeIfExists As Boolean, ByVal elemsOnly As MMElements, ByVal skipRowAfter As Boolean) As Integer
        Return _inputHandler.AddInput(inputSheet, inputDetails, _formatHandler, axis, useNamedRangeIfExists, elemsOnly, skipRowAfter)
    End Function
    Friend Sub InsertInterblockSpaces()
        _formatHandler.InsertInterblockSpaces()
    End Sub

    ''' <summary>
    ''' Reads and writes the flag directly on the held options object rather than a local copy.
    ''' </summary>
    Friend Property EnforceOneFormulaPerBlock As Boolean
        Get
            Return _myOptions.EnforceOneFormulaPerBlock
        End Get
        Set
            _myOptions.EnforceOneFormulaPerBlock = Value
        End Set
    End Property

    ''' <summary>
    ''' Created lazily by OptimisationBlockHandler(groups). Until then, IterateCopyPasteIfNeeded
    ''' returns 0 and OptimisationMacroNeeded returns False.
    ''' </summary>
    Private _optimisationBlockHandler As OptimisationBlockHandler
    ''' <summary>
    ''' The handler is built on the first call only. Later calls return the same instance and ignore
    ''' their groups argument.
    ''' </summary>
    Public Function OptimisationBlockHandler(ByVal groups As MMGroups) As OptimisationBlockHandler
        If _optimisationBlockHandler Is Nothing Then
            _optimisationBlockHandler = New OptimisationBlockHandler(Me, _myOptions.InputNameColumn, _myOptions.ConstantsColumn,
                                                                     _myOptions.FirstTimeColumn, _numberOfPeriods(TimeAxis.Primary),
                                                                     _myOptions.InputUnitsColumn, groups)
        End If
        Return _optimisationBlockHandler
    End Function

    Friend Sub CopyAcrossSheet(ByVal cellsToCopyAcross As IEnumerable(Of IRange), ByVal axis As TimeAxis)
        For Each pRng As IRange In cellsToCopyAcross
            CopyAcrossSheet(pRng, axis)
        Next
    End Sub
    ''' <summary>
    ''' Fills the period count of the given axis, counting the source cell itself.
    ''' </summary>
    Friend Sub CopyAcrossSheet(ByVal cellToCopyAcross As IRange, ByVal axis As TimeAxis)
        copyRangeRight(cellToCopyAcross, _numberOfPeriods(axis))
    End Sub

    ''' <summary>
    ''' Copies every element combination of a dimensioned variable, or the single undimensioned row,
    ''' across the variable's main axis.
    ''' </summary>
    Friend Sub CopyAcrossSheet(ByVal formulaToCopyAcross As ISourceModelVariable)
        If formulaToCopyAcross.HasDimensions Then
            For Each pElems As MMElements In formulaToCopyAcross.ElementCombinations(Nothing)
                copySubscriptAcross(formulaToCopyAcross, pElems, formulaToCopyAcross.MainAxis)
            Next
        Else
            copySubscriptAcross(formulaToCopyAcross, Nothing, formulaToCopyAcross.MainAxis)
        End If
    End Sub
    Friend Sub CopyAcrossSheet(ByVal formulaTree As SourceModelVariables)
        CopyAcrossSheet(formulaTree.Values.ToList)
    End Sub

    ''' <summary>
    ''' Copies each variable and then its local clones, so clone rows that sit with a variable are
    ''' filled too.
    ''' </summary>
    Private Sub CopyAcrossSheet(ByVal formulaListToCopy As List(Of ISourceModelVariable))
        For Each pVar As ISourceModelVariable In formulaListToCopy
            CopyAcrossSheet(pVar)
            copyAcrossLocalClones(pVar)
        Next
    End Sub

    Private Sub copyAcrossLocalClones(ByVal tVar As ISourceModelVariable)
        Dim clones As SourceModelVariables = tVar.UsedFunctionsLocal
        If clones IsNot Nothing Then
            ' Clones of table inputs are left out, since table inputs have no time columns to
            ' fill.
            For Each localClone As ISourceModelVariable In clones.Values.Where(Function(x) x.IsLocalClone AndAlso Not x.IsLocalCloneOfTableInput)
                CopyAcrossSheet(localClone)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Constants, multi-value inputs and axes with no period count are skipped. For balances, the
    ''' closing row and every non-constant used function are copied as well, and the sign-switch row
    ''' is copied for report variables. With copyLeftToo, styles are also copied one step to the
    ''' left.
    ''' </summary>
    Private Sub copySubscriptAcross(ByVal varToCopy As ISourceModelVariable, ByVal subscriptCombo As MMElements, ByVal axis As TimeAxis, Optional ByVal copyLeftToo As Boolean = False)
        If Not varToCopy.IsConstant AndAlso Not varToCopy.IsMultiValueInput AndAlso _numberOfPeriods.ContainsKey(axis) Then
            copyRangeRight(varToCopy.GetWhereInExcel(subscriptCombo, True, axis), _numberOfPeriods(axis))
            If copyLeftToo Then
                StyleApplier.copyRangeLeft(varToCopy.GetWhereInExcel(subscriptCombo, True, axis))
            End If
            If varToCopy.IsBalance Then
                Dim pRng As IRange = varToCopy.GetWhereClosingInExcel(subscriptCombo, True, axis)
                If pRng IsNot Nothing Then
                    copyRangeRight(pRng, _numberOfPeriods(axis))
                    If copyLeftToo Then
                        StyleApplier.copyRangeLeft(pRng)
                    Else
                        ' When balances start at period 0, the closing row is extended one column
                        ' left, and that cell gets a single-space number format so its value
                        ' displays as a space.
                        If ModelMakerOptions.Instance.BalancesStartPeriod0 Then
                            StyleApplier.copyRangeLeft(pRng, 1)
                            pRng.Offset(0, -1).NumberFormat = " "
                        End If
                    End If
                End If
                For Each pInnerVar As ISourceModelVariable In varToCopy.UsedFunctions.Values
                    If Not pInnerVar.IsConstant Then
                        copyRangeRight(pInnerVar.GetWhereInExcel(subscriptCombo, True, axis), _numberOfPeriods(axis))
                    End If
                    If copyLeftToo Then
                        StyleApplier.copyRangeLeft(pInnerVar.GetWhereInExcel(subscriptCombo, True, axis))
                    End If
                Next
            End If
            If varToCopy.SwitchSignForReport Then
                copyRangeRight(varToCopy.GetWhereSwitchSign(subscriptCombo, True), _numberOfPeriods(axis))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cells(0, 1, 0, n - 1) is relative to the source: same row, from the next column through
    ''' column n - 1. The source plus the copies make n cells. Example: n = 12 fills 11 cells to the
    ''' right. An out-of-memory failure is rethrown as a sheet-too-big error naming the sheet and
    ''' row.
    ''' </summary>
    Private Shared Sub copyRangeRight(ByVal rangeToCopy As IRange, ByVal numberOfColumns As Integer)
        If rangeToCopy IsNot Nothing Then
            Try
                rangeToCopy.Copy(rangeToCopy.Cells(0, 1, 0, numberOfColumns - 1))
            Catch ex As System.OutOfMemoryException
                Throw New CalmetoSheetTooBigException("The sheet " & rangeToCopy.Worksheet.Name & " is too big to process. It has over " & rangeToCopy.Row & " rows. Please split it into separate sheets and try again.")
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Copies the whole first time column, from the first input/function row down past the used
    ''' range, into the remaining period columns. Example: first time column 10 (index 9) with 12
    ''' periods fills indices 10 to 20. Nothing is copied when the used range ends above the first
    ''' row.
    ''' </summary>
    Friend Sub CopyAcrossSheet(ByVal sheetRef As WorksheetExtended)
        Dim lastRow As Integer = sheetRef.UsedRange.Row + sheetRef.UsedRange.RowCount
        Dim firstRow As Integer = _myOptions.FirstInputFunctionRow - 1
        Dim firstCol As Integer = sheetRef.FirstTimeColumn - 1
        If firstRow < lastRow Then
            Dim firstRange As IRange = sheetRef.Cells(firstRow, firstCol, lastRow, firstCol)
            Dim destRange As IRange = sheetRef.Cells(_myOptions.FirstInputFunctionRow - 1, firstCol + 1, lastRow, firstCol + _numberOfPeriods(sheetRef.TimeAxis) - 1)
            firstRange.Copy(destRange)
        End If

    End Sub

    ''' <summary>
    ''' False until an optimisation handler exists. After that it is whatever the handler reports.
    ''' </summary>
    Public ReadOnly Property OptimisationMacroNeeded() As Boolean
        Get
            If _optimisationBlockHandler Is Nothing Then
                Return False
            Else
                Return _optimisationBlockHandler.OptimisationNeeded
            End If
        End Get
    End Property
    ''' <summary>
    ''' Starts from the shared default. Setting it also updates the placer's copy, so later blocks
    ''' follow the new value.
    ''' </summary>
    Private _addBlockTitles As Boolean = ModelMakerOptions.AddBlockTitles
    Public Property AddBlockTitles As Boolean
        Get
            Return _addBlockTitles
        End Get
        Set(value As Boolean)
            _addBlockTitles = value
            If _formulaAdder IsNot Nothing Then
                _formulaAdder.AddBlockTitles = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes the pointer on the row above the sheet's current row. A constant gets a single cell
    ''' in the constants column, holding a workbook-level reference to the source. A time series is
    ''' handed to insertPointerOverTime. A single space follows "=" when the
    ''' FastSpacesBetweenArguments option is on.
    ''' </summary>
    Private Function insertPointer(ByVal summarySheet As WorksheetExtended, ByVal locationOfExisting As IRange, ByVal sizeOfStep As Integer, ByVal columns As Integer, ByVal useFinalValue As Boolean, ByVal isConstant As Boolean) As IRange
        Dim pSumOfStr As String = ""
        If _myOptions.FastSpacesBetweenArguments Then
            pSumOfStr = " "
        End If

        If isConstant Then
            Dim pCurrentCell As IRange = summarySheet.Cells(summarySheet.CurrentRowZeroBased - 1, _myOptions.ConstantsColumn - 1)
            FormulaPutter.SetFormula(pCurrentCell, "=" & pSumOfStr & ExcelLocationHelper.WorkbookLevelAddress(locationOfExisting, pCurrentCell))
            Return pCurrentCell
        Else
            Return insertPointerOverTime(summarySheet, locationOfExisting, sizeOfStep, columns, useFinalValue)
        End If
    End Function

    ''' <summary>
    ''' Fills `columns` cells starting at the first time column, one for each block of sizeOfStep
    ''' source periods. With useFinalValue each cell references the block's last period, otherwise
    ''' it sums the whole block. Example: sizeOfStep 4, column 1 gives source offset 7, or SUM of
    ''' offsets 4 to 7.
    ''' </summary>
    Private Function insertPointerOverTime(ByVal sheet As WorksheetExtended, ByVal locationOfExisting As IRange, ByVal sizeOfStep As Integer, ByVal columns As Integer, ByVal useFinalValue As Boolean) As IRange
        Dim pFormulaString As String
        Dim pCurrentCell As IRange = sheet.Cells(sheet.CurrentRowZeroBased - 1, sheet.FirstTimeColumn - 1)
        Dim pFinalCell As IRange = pCurrentCell
        Dim pRow As Long = locationOfExisting.Row
        Dim pColumn As Long = locationOfExisting.Column
        Dim pSheetName As String = locationOfExisting.Worksheet.Name
        Dim sameSheet As Boolean = sheet.Name = locationOfExisting.Worksheet.Name
        Dim pSumOfStr As String = ""
        If _myOptions.FastSpacesBetweenArguments Then
            pSumOfStr = " "
        End If
        For iColumn As Integer = 0 To columns - 1
            If useFinalValue Then
                If sameSheet Then
                    ' On the same sheet a plain absolute address is enough. Other sheets need the
                    ' workbook-level form used in the next branch.
                    pFormulaString = "=" & pSumOfStr & locationOfExisting.Offset(0, sizeOfStep * (iColumn + 1) - 1).GetAddress(True, True, ReferenceStyle.A1, False, Nothing)
                Else
                    pFormulaString = "=" & pSumOfStr & ExcelLocationHelper.WorkbookLevelAddress(locationOfExisting.Offset(0, sizeOfStep * (iColumn + 1) - 1), Nothing)
                End If

            Else
                ' Only the start of the range is sheet-qualified. The end is a bare absolute
                ' address, which Excel's range syntax resolves on the same sheet as the start.
                pFormulaString = "=" & pSumOfStr & "SUM(" & pSumOfStr & ExcelLocationHelper.WorkbookLevelAddress(locationOfExisting.Offset(0, sizeOfStep * iColumn), pFinalCell) & ":" & locationOfExisting.Offset(0, sizeOfStep * (iColumn + 1) - 1).GetAddress(True, True, ReferenceStyle.A1, False, Nothing) & pSumOfStr & ")"
            End If
            FormulaPutter.SetFormula(pFinalCell, pFormulaString)
            pFinalCell = pFinalCell.Offset(0, 1)
        Next
        ' Cells(0, 0, 0, columns) spans columns + 1 cells, so the first cell's format also reaches
        ' one cell past the last formula.
        pCurrentCell.Copy(pCurrentCell.Cells(0, 0, 0, columns), PasteType.Formats, PasteOperation.None, False, False)
        Return pCurrentCell
    End Function

    ''' <summary>
    ''' Delegates to the nested TableInputAdder built in initialise.
    ''' </summary>
    Friend Function AddTableInput(ByVal inpTSheet As WorksheetExtended, ByVal tVar As ISourceModelVariable, ByVal dimensionsAcross As MMDimensions, ByVal insertHeadings As Boolean, ByVal useNamedRangeIfExists As Boolean, ByVal headerVars As List(Of ISourceModelVariable)) As IRange
        Return _tableInputAdder.AddTableInput(inpTSheet, tVar, dimensionsAcross, insertHeadings, useNamedRangeIfExists, headerVars)
    End Function

    ''' <summary>
    ''' Unlike amendIfExisting, numbering here starts at 0. Example: with "Base" taken, the first
    ''' candidate tried is "Base_0", then "Base_1", and so on.
    ''' </summary>
    Friend Function FindNewSheetName(ByVal baseName As String) As String
        If Not Worksheets.Contains(baseName) Then
            Return baseName
        End If
        Dim newName As String
        Dim i As Integer
        Do
            newName = baseName & "_" & i.ToString
            i += 1
        Loop While Worksheets.Contains(newName)
        Return newName
    End Function

    ''' <summary>
    ''' Only used with the FAST block structure. The master check and alert variables are found by
    ''' their fixed names, and the given cell's formats are copied onto each of their local
    ''' precedents. A missing format cell or variable skips that half.
    ''' </summary>
    Public Sub FormatChecksAndAlerts(ByVal vars As SourceModelVariables, ByVal chkFormatCell As IRange, ByVal alertFormatCell As IRange)
        If _myOptions.FastBlockStructure Then
            Dim masterChkVar As ISourceModelVariable = vars.ItemByName("Checks breached any period", False)
            Dim masterAlertVar As ISourceModelVariable = vars.ItemByName("Alerts breached any period", False)
            If chkFormatCell IsNot Nothing Then
                formatLocalPrecsOf(masterChkVar, chkFormatCell)
            End If
            If alertFormatCell IsNot Nothing Then
                formatLocalPrecsOf(masterAlertVar, alertFormatCell)
            End If
        End If
    End Sub
    Private Sub formatLocalPrecsOf(ByVal sourceModelVariable As ISourceModelVariable, ByVal formatCell As IRange)
        If sourceModelVariable IsNot Nothing AndAlso sourceModelVariable.UsedFunctionsLocal IsNot Nothing Then
            For Each pItem As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In sourceModelVariable.UsedFunctionsLocal
                formatItem(pItem.Value, formatCell)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Dimensioned variables are formatted at every element combination. Undimensioned ones are
    ''' formatted once, with Nothing elements.
    ''' </summary>
    Private Sub formatItem(ByVal tVar As ISourceModelVariable, ByVal formatCell As IRange)
        If tVar.HasDimensions Then
            For Each elems As MMElements In tVar.Dimensions.AllCombinations
                formatItem(tVar, elems, formatCell)
            Next
        Else
            formatItem(tVar, Nothing, formatCell)
        End If
    End Sub
    Private Sub formatItem(ByVal tVar As ISourceModelVariable, ByVal elems As MMElements, ByVal formatCell As IRange)
        ' Only formats are pasted, so the target cells' formulas and values stay intact.
        formatCell.Copy(tVar.GetWhereInExcel(elems, True), PasteType.Formats, PasteOperation.None, False, False)
    End Sub

    ''' <summary>
    ''' Sheets whose top-level group is a time group are made VeryHidden, which Excel's own Unhide
    ''' command cannot reverse.
    ''' </summary>
    Public Sub HideTimeSheets()
        For Each sheet As WorksheetExtended In _myBook.WorksheetsExtended
            If sheet.AssociatedTopLevelGroup IsNot Nothing AndAlso sheet.AssociatedTopLevelGroup.IsTimeGroup Then
                sheet.Visible = SheetVisibility.VeryHidden
            End If
        Next
    End Sub
End Class
