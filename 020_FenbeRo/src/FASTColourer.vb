' Gathers the ranges of variables that pass values between sheets and colours their rows:
' copied-in cells get the import colour and their source cells get the export colour.
' FindCellsAndApplyColours first records, for each sheet name, whether variables on that sheet are
' skipped. It then walks the variable tree and fills an imports list and an exports list held on
' the instance. Colouring happens only afterwards, through ApplyImportColours and
' ApplyExportColours, which read those lists. Nothing in this class empties the lists, so each new
' search adds to the ranges already gathered.
Imports SpreadsheetGear
Public Class FASTColourer
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Filled by FindCellsAndApplyColours, coloured by ApplyImportColours and exposed unchanged
    ''' through ImportsColoured.
    ''' </summary>
    Private _importsToBeColoured As New List(Of IRange)
    Private _exportsToBeColoured As New List(Of IRange)

    ''' <summary>
    ''' Gives one sign-switch range for each element combination of a dimensioned variable, or a
    ''' single range looked up with Nothing as the combination.
    ''' </summary>
    Private Function signSwitches(var As ISourceModelVariable) As List(Of IRange)
        Dim results As New List(Of IRange)
        If var.HasDimensions Then
            For Each elmt In var.ElementCombinations(Nothing)
                results.Add(var.GetWhereSwitchSign(elmt, True))
            Next
        Else
            results.Add(var.GetWhereSwitchSign(Nothing, True))
        End If
        Return results
    End Function
    Public Sub FindCellsAndApplyColours(worksheets As WorksheetsExtended, functionTree As SourceModelVariables,
                                        applyInput As Boolean, applyExport As Boolean)
        If Not (applyExport OrElse applyInput) Then Exit Sub 'no need to search for cells
        ' Sheets that hold variables on calc or report sheets are always marked True, and other
        ' sheets use IsInpCSheet. A variable on a True sheet is skipped. Dictionary.Add throws if
        ' two sheets share a name.
        Dim isInSheet As New Dictionary(Of String, Boolean)
        For Each sheet As WorksheetExtended In worksheets
            Select Case sheet.Type
                Case MMSheetType.VariablesOnCalcSheet, MMSheetType.VariablesOnReportSheet
                    isInSheet.Add(sheet.Name, True)
                Case Else
                    isInSheet.Add(sheet.Name, sheet.IsInpCSheet)
            End Select
        Next
        For Each tVar In functionTree
            ' Sums of the rows above, calculations placed on the report, and variables on marked
            ' sheets are left uncoloured, along with everything they reference.
            If Not (tVar.Value.IsSumOfAbove OrElse tVar.Value.PutCalculationOnReport OrElse isOnInputSheet(isInSheet, tVar)) Then
                'signs switched for reporting
                If tVar.Key.IsReportLine AndAlso Not tVar.Value.IsInput Then
                    ' Report lines that are not inputs are only ever exported: just their
                    ' sign-switch cells when the sign flips, otherwise every location.
                    If tVar.Value.SwitchSignForReport Then
                        _exportsToBeColoured.AddRange(signSwitches(tVar.Value))
                    Else
                        _exportsToBeColoured.AddRange(allExcelLocations(tVar.Value))
                    End If
                Else
                    ' A headers-group variable is exported in full and is still checked below for
                    ' imported references.
                    If tVar.Value.Group.IsHeadersGroup Then
                        _exportsToBeColoured.AddRange(allExcelLocations(tVar.Value))
                    End If
                    Dim theVar = tVar.Value
                    ' Local clones stand for references to other variables. A clone of a sum-above
                    ' is imported in full. Any other clone is matched to the first entry of its
                    ' UsedFunctions, and a clone with no entries is skipped.
                    If Not theVar.SourceModelInternal AndAlso theVar.UsedFunctionsLocal IsNot Nothing Then
                        For Each importVar In theVar.UsedFunctionsLocal.Values
                            If importVar.IsLocalClone Then
                                If importVar.IsLocalCloneOfSumAbove Then   'is part of the sumabove - import everything
                                    _importsToBeColoured.AddRange(allExcelLocations(importVar))
                                Else
                                    'find what it is a clone of
                                    Dim originals = importVar.UsedFunctions.Values
                                    If Not originals.Any Then Continue For
                                    Dim theOriginal = originals.First
                                    ' Only when the two sheets differ is the clone coloured as an
                                    ' import and its original as an export. An original that is an
                                    ' input, or that sits on the report, keeps its colour.
                                    If Not sameSheet(theVar, theOriginal) Then 'the original is on a different sheet
                                        'this is an imported variable
                                        _importsToBeColoured.AddRange(allExcelLocations(importVar))
                                        If Not (theOriginal.IsInput OrElse theOriginal.PutCalculationOnReport) Then
                                            _exportsToBeColoured.AddRange(allExcelLocations(theOriginal))
                                        End If
                                    End If
                                End If

                            End If
                        Next
                    End If
                End If
            End If
        Next
        ' Gathering is done by this point, and each flag decides on its own which list gets
        ' coloured.
        If applyInput Then ApplyImportColours()
        If applyExport Then ApplyExportColours()

    End Sub
    ''' <summary>
    ''' Returns False when the variable has no first-item sheet or its sheet name is not in the map,
    ''' so such variables are still processed.
    ''' </summary>
    Private Function isOnInputSheet(isInputSheet As Dictionary(Of String, Boolean), tVarKeyValue As KeyValuePair(Of VariableNameAndType, ISourceModelVariable)) As Boolean
        Dim varSheet = tVarKeyValue.Value.SheetOfFirstItem()
        If varSheet Is Nothing Then Return False
        Dim name = varSheet.Name
        If isInputSheet.ContainsKey(name) Then
            Return isInputSheet.Item(name)
        Else
            Return False
        End If

    End Function
    Private Function allExcelLocations(var As ISourceModelVariable) As List(Of IRange)
        Return allExcelLocsOneAxis(var, var.MainAxis)
    End Function
    ''' <summary>
    ''' Balance variables, under either flag, use their closing-balance position. There is one range
    ''' for each element combination, or one range looked up with Nothing.
    ''' </summary>
    Private Function allExcelLocsOneAxis(var As ISourceModelVariable, axis As TimeAxis) As List(Of IRange)
        Dim ranges As New List(Of IRange)
        Dim varIsBalance = var.IsBalance Or var.IsBalanceButNotCorkscrew
        If var.HasDimensions Then
            For Each combo In var.ElementCombinations(Nothing)
                If varIsBalance Then
                    ranges.Add(var.GetWhereClosingInExcel(combo, True, axis))
                Else
                    ranges.Add(var.GetWhereInExcel(combo, True, axis))
                End If
            Next
        Else
            If varIsBalance Then
                ranges.Add(var.GetWhereClosingInExcel(Nothing, True, axis))
            Else
                ranges.Add(var.GetWhereInExcel(Nothing, True, axis))
            End If
        End If
        Return ranges
    End Function

    ''' <summary>
    ''' A Nothing variable gives False, which the caller treats as a different sheet. A missing
    ''' sheet or parent group gives True, so the cells are left uncoloured, and telemetry is sent.
    ''' Sheets with different names still count as the same when neither or both variables are
    ''' inputs and their ultimate parent groups share a name.
    ''' </summary>
    Private Function sameSheet(var1 As ISourceModelVariable, var2 As ISourceModelVariable) As Boolean
        If var1 Is Nothing OrElse var2 Is Nothing Then Return False
        Dim var1IsInput = var1.IsInput
        Dim var2IsInput = var2.IsInput
        Dim sheet1 = var1.SheetOfFirstItem
        Dim sheet2 = var2.SheetOfFirstItem
        If sheet1 Is Nothing OrElse sheet2 Is Nothing Then
            Telemetry.SubmitIssue("Could not find the sheet for one of these: " & var1.Name & " or " & var2.Name, Nothing)
            Return True 'do not color it
        End If
        If sheet1.Name = sheet2.Name Then Return True
        'if one is input and the other isn't
        If var1IsInput AndAlso Not var2IsInput Then Return False
        If var2IsInput AndAlso Not var1IsInput Then Return False
        'for the ultimate parents, are they the same sheet?
        Dim group1 = var1.Group?.UltimateParent
        Dim group2 = var2.Group?.UltimateParent
        If group1 Is Nothing OrElse group2 Is Nothing Then
            Telemetry.SubmitIssue("Could not find the ultimate parent for one of these: " & var1.Name & " or " & var2.Name, Nothing)
            Return True
        End If
        Return group1.Name = group2.Name
    End Function
    Public Sub ApplyImportColours()
        setFontColour(_importsToBeColoured, ModelMakerOptions.Instance.ImportFormulaColor)
    End Sub
    Public Sub ApplyExportColours()
        setFontColour(_exportsToBeColoured, ModelMakerOptions.Instance.ExportFormulaColor)
    End Sub

    ''' <summary>
    ''' Each range is widened to its whole first row, from column 0 to the column found by EndRight,
    ''' so cells left of the variable are coloured as well. Nothing entries are skipped.
    ''' </summary>
    Private Sub setFontColour(cellsToColour As List(Of IRange), fontColour As Color)
        For Each theCell In cellsToColour
            If theCell Is Nothing Then Continue For
            Dim theCol = theCell.EndRight.Column
            Dim theRow = theCell.Row
            theCell.Worksheet.Cells(theRow, 0, theRow, theCol).Font.Color = fontColour
        Next
    End Sub

    ''' <summary>
    ''' Both properties return the live lists, not copies, so a caller's edits change what is
    ''' coloured next.
    ''' </summary>
    Public ReadOnly Property ImportsColoured As List(Of IRange)
        Get
            Return _importsToBeColoured
        End Get
    End Property
    Public ReadOnly Property ExportsColoured As List(Of IRange)
        Get
            Return _exportsToBeColoured
        End Get
    End Property

End Class
