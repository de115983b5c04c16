' Writes row labels, units and section titles onto generated sheets, using column positions and
' text options copied from ModelMakerOptions at construction. InsertLabels decides from a
' variable's group whether it sits on a table-axis or time-axis sheet and routes to the matching
' writer. Both writers build label text through labelTextOrFormula and GetLabel, and units through
' unitsTextOrFormula. When live labels are on and a local clone's original is found in the
' workbook, label and units become formulas pointing at the same-named used variable's row, so one
' source text feeds both; otherwise static text is written. AddLeftHandTitle advances the sheet's
' row cursor, so its calls must come in sheet order.
Imports SpreadsheetGear
Public Class TitleAdder

    ''' <summary>
    ''' Column option values as given; code subtracts one wherever it indexes the zero-based Cells.
    ''' </summary>
    Private _inputNameColumn As Int32
    Private _inputUnitsColumn As Int32
    Private _rowTotalColumn As Int32
    Private _openingBalancesTogether As Boolean
    Private _dimensionsInSeparateColumn As Boolean
    Private _insertNameOfFormula As Boolean
    Private _useRowTotals As Boolean
    Private _mOpeningBalancePrefixText As String
    Private _mOpeningBalanceSuffixText As String
    Private _mClosingBalancePrefixText As String
    Private _mClosingBalanceSuffixText As String
    Private _FASTLiveLabels As Boolean
    Private _titleColumn As Int32
    ''' <summary>
    ''' Fixed offset from a row's start cell for FAST block headings, so headings go one column to
    ''' the right of the row start.
    ''' </summary>
    Private _FASTHeadingsColumn As Int32 = 1

    Public Sub New(OptionsChosen As ModelMakerOptions)
        _inputNameColumn = OptionsChosen.InputNameColumn
        _inputUnitsColumn = OptionsChosen.InputUnitsColumn

        _mOpeningBalancePrefixText = OptionsChosen.OpeningBalanceTextPrefix
        _mOpeningBalanceSuffixText = OptionsChosen.OpeningBalanceTextSuffix
        _mClosingBalancePrefixText = OptionsChosen.ClosingBalanceTextPrefix
        _mClosingBalanceSuffixText = OptionsChosen.ClosingBalanceTextSuffix
        _dimensionsInSeparateColumn = OptionsChosen.DimensionsInSeparateColumn

        _FASTLiveLabels = OptionsChosen.FastLiveLabels
        _titleColumn = OptionsChosen.TitleColumn - 1              ' options are 1-based, columns are 0-based
        _insertNameOfFormula = OptionsChosen.InsertNameOfFormulaForAllRows

        If OptionsChosen.FastRowTotals Then
            _useRowTotals = True
            ' _rowTotalColumn is only set here. Otherwise it stays 0 and is not read, because
            ' _useRowTotals stays False.
            _rowTotalColumn = OptionsChosen.FastTotalsColumn
        End If
    End Sub


    ''' <summary>
    ''' Overload for titles not tied to a group, so no contents-page name is registered.
    ''' </summary>
    Friend Sub AddLeftHandTitle(sht As WorksheetExtended, titleText As String, blankLinesBefore As Int32, blankLinesAfter As Int32, titleColumnOffset As Int32, headingColour As System.Drawing.Color?)
        AddLeftHandTitle(sht, titleText, blankLinesBefore, blankLinesAfter, titleColumnOffset, Nothing, headingColour)
    End Sub


    ''' <summary>
    ''' Moves the sheet's row cursor down by blankLinesBefore, writes the bold title at the offset
    ''' column, then skips blankLinesAfter + 1 rows, the extra one covering the title row itself.
    ''' Example: _titleColumn 1 with titleColumnOffset -2 gives -1, which is clamped to column 0,
    ''' and there the text is uppercased.
    ''' </summary>
    Friend Sub AddLeftHandTitle(sht As WorksheetExtended, titleText As String, blankLinesBefore As Int32, blankLinesAfter As Int32, titleColumnOffset As Int32, group As MMGroup, headingColour As System.Drawing.Color?)
        sht.SkipRows(blankLinesBefore)
        Dim column = _titleColumn + titleColumnOffset
        If column < 0 Then
            column = 0
        End If
        Dim titlePosSearch = sht.StartOfNextRow.Offset(0, column)
        With titlePosSearch
            If column = 0 Then
                .Value = titleText.ToUpper
            Else
                .Value = titleText
            End If
            .Font.Bold = True
            ' Nothing or an empty colour means no fill. Otherwise the whole row is filled, and
            ' StyleApplier picks the font colour from the fill.
            If headingColour Is Nothing OrElse headingColour.Value.IsEmpty Then
                ' don't fill
            Else
                Dim fillColor = headingColour.Value
                ' The System.Drawing colour is rebuilt from its ARGB parts because SpreadsheetGear
                ' uses its own Color type.
                .EntireRow.Interior.Color = SpreadsheetGear.Color.FromArgb(fillColor.A, fillColor.R, fillColor.G, fillColor.B)
                .EntireRow.Font.Color = StyleApplier.OptimalFontColourGivenFill(fillColor)
                ' The title cell was captured before this skip, so the extra row only pushes later
                ' content down.
                If ModelMakerOptions.BlankRowAfterFilledRow Then
                    sht.SkipRows(1)
                End If
            End If
        End With

        ' style code handles the indent amount defined in the Heading style
        StyleApplier.ApplyHeadingStyleIfExists(titlePosSearch, titleColumnOffset + 1)
        ' Registers the title cell as the group's named location for the contents page.
        If group IsNot Nothing Then
            ContentsPageHandler.AddName(sht.Parent, group, titlePosSearch)
        End If
        sht.SkipRows(blankLinesAfter + 1)
    End Sub


    ''' <summary>
    ''' Copies cells from the row where the referenced variable already sits, so a local clone
    ''' mirrors its source's label presentation. All targets are relative to copySource, and
    ''' locationDifference is the distance back to the name cell. Example: copySource in zero-based
    ''' column 10 with _inputNameColumn 3 gives 8, so column -8 lands on column 2. With
    ''' _inputUnitsColumn 5, charsBetweenNameAndUnits is -6, which reaches column 4, the units cell.
    ''' </summary>
    Friend Sub AddLocalCloneLiveLabels(whichElements As MMElements, formulaToAdd As ISourceModelVariable, axis As TimeAxis, desiredFont As SpreadsheetGear.IFont)

        ' get a cell range where the referenced variable is in the sheet
        Dim copySource = formulaToAdd.GetWhereInExcel(whichElements, False, axis)
        ' For a constant not calculated separately per axis, a miss on the requested axis is
        ' retried on TimeAxis.Main.
        If copySource Is Nothing AndAlso formulaToAdd.IsConstant AndAlso Not formulaToAdd.SeparateCalcsForEachAxis Then
            ' we want the label to appear in the main axis
            copySource = formulaToAdd.GetWhereInExcel(whichElements, False, TimeAxis.Main)
        End If

        ' Write the label
        Dim labelReferencingColumn = copySource.Column
        Dim locationDifference = copySource.Column - _inputNameColumn + 1
        If formulaToAdd.IsConstant Then
            Dim charsBetweenNameAndUnits As Int32 = _inputUnitsColumn - labelReferencingColumn - 1
            ' The first paste (type 5) covers the name through the units cell; the second (type 4)
            ' covers only the cells strictly between them.
            copySource.Copy(copySource.Cells(0, -locationDifference, 0, charsBetweenNameAndUnits), CType(5, SpreadsheetGear.PasteType), SpreadsheetGear.PasteOperation.None, False, False)
            copySource.Copy(copySource.Cells(0, -locationDifference + 1, 0, charsBetweenNameAndUnits - 1), CType(4, SpreadsheetGear.PasteType), SpreadsheetGear.PasteOperation.None, False, False)
        Else
            ' we are filling the 'calculations' sheet
            copySource.Copy(copySource.Cells(0, -locationDifference, 0, -1), CType(5, SpreadsheetGear.PasteType), SpreadsheetGear.PasteOperation.None, False, False)
            ' The offset is taken relative to copySource, so the paste lands in zero-based column
            ' _rowTotalColumn on the same row.
            If _useRowTotals Then
                Dim fastTotalsColDiff = _rowTotalColumn - copySource.Column
                copySource.Copy(copySource.Offset(0, fastTotalsColDiff), CType(4, SpreadsheetGear.PasteType), SpreadsheetGear.PasteOperation.None, False, False)
            End If
            ' copy the spaces between columns, the arrow, and the name
            copySource.Copy(copySource.Offset(0, -1), CType(4, SpreadsheetGear.PasteType), SpreadsheetGear.PasteOperation.None, False, False)
            copySource.Copy(copySource.Cells(0, -locationDifference + 1, 0, -1), CType(4, SpreadsheetGear.PasteType), SpreadsheetGear.PasteOperation.None, False, False)
            ' The units don't need to be copied, they are identical
        End If
    End Sub

    ''' <summary>
    ''' Example: a row starting in column A gets the bold name in B, and the block's top-left corner
    ''' is A on the next row.
    ''' </summary>
    Friend Function AddFASTBlockHeading(formulaToAdd As ISourceModelVariable, startOfRow As IRange) As IRange
        ' puts the heading name in the correct cell, and returns the cell where the top left corner of the block should be put
        Dim labelCell = startOfRow.Offset(0, _FASTHeadingsColumn)
        labelCell.Value = formulaToAdd.Name
        labelCell.Font.Bold = True
        Return startOfRow.Offset(1, 0)
    End Function

    ''' <summary>
    ''' The writer is chosen by axis type. The type comes from the variable's own group when the
    ''' group sits under the inputs group, and from the group's top ancestor otherwise. A variable
    ''' with no group is reported through telemetry and treated as time-based.
    ''' </summary>
    Friend Sub InsertLabels(destCell As IRange, whichElements As MMElements, formulaToAdd As ISourceModelVariable, mainCalcFont As SpreadsheetGear.IFont)
        Dim FASTLiveLabelCopySources = New List(Of IRange)

        Dim tGroup = formulaToAdd.Group
        Dim tAxisType As SheetXAxisType
        If tGroup Is Nothing Then
            Telemetry.SubmitIssue(formulaToAdd.Name & " is not in a sheet or section", Nothing)
            tAxisType = SheetXAxisType.Time  ' just set to a default, better chance of getting formulas included in graphs etc
        ElseIf tGroup.UltimateParent.IsInputsGroup Then
            tAxisType = tGroup.GroupXAxisType
        Else
            tAxisType = tGroup.UltimateParent.GroupXAxisType
        End If

        Select Case tAxisType
            Case SheetXAxisType.Table
                InsertLabelsTable(destCell, formulaToAdd, whichElements, mainCalcFont, _inputNameColumn, _inputUnitsColumn, _dimensionsInSeparateColumn, _FASTLiveLabels)

            Case SheetXAxisType.Time
                InsertLabelsTime(destCell, whichElements, formulaToAdd, mainCalcFont)

            Case Else
                Throw New InvalidOperationException(tGroup.GroupXAxisType.ToString)
        End Select
    End Sub

    ''' <summary>
    ''' Inserts labels for table-based formulas and lookups.
    ''' </summary>
    Private Shared Sub InsertLabelsTable(destCell As IRange, formulaToAdd As ISourceModelVariable, whichElements As MMElements, mainCalcFont As SpreadsheetGear.IFont, inputNameCol As Int32, inputUnitsCol As Int32, dimensionsInSeparateCol As Boolean, FASTLiveLabels As Boolean)
        Dim labelCell = destCell.Offset(0, 0 - destCell.Column + inputNameCol - 1)
        Dim tGroup As MMGroup
        If formulaToAdd.IsLocalClone AndAlso formulaToAdd.UsedBy IsNot Nothing Then
            FASTLiveLabels = False
            tGroup = formulaToAdd.UsedBy.Group
        Else
            tGroup = formulaToAdd.Group
        End If
        Dim tgroupDims As MMDimensions
        If tGroup.UltimateParent.IsInputsGroup Then
            tgroupDims = tGroup.DimensionsAcross
        Else
            tgroupDims = tGroup.UltimateParent.DimensionsAcross
        End If

        Dim displayElems = stripAcrossElems(whichElements, tgroupDims)

        ' Fonts are applied only in the separate-column case; the single-cell label keeps its
        ' existing font.
        If dimensionsInSeparateCol AndAlso displayElems IsNot Nothing Then

            FormulaPutter.SetFormula(labelCell, labelTextOrFormula(formulaToAdd, displayElems, "", "", FASTLiveLabels, dimensionsInSeparateCol, inputNameCol))

            labelCell.Offset(0, 1).Value = displayElems.AsCommaSeparatedList
            applyFont(labelCell, mainCalcFont)
            applyFont(labelCell.Offset(0, 1), mainCalcFont)
        Else
            FormulaPutter.SetFormula(labelCell, labelTextOrFormula(formulaToAdd, displayElems, "", "", FASTLiveLabels, dimensionsInSeparateCol, inputNameCol))
        End If


        ' add the units
        destCell.Offset(0, 0 - destCell.Column + inputUnitsCol - 1).Formula = unitsTextOrFormula(formulaToAdd, displayElems, FASTLiveLabels, inputUnitsCol)


    End Sub

    ''' <summary>
    ''' Keeps, in order, the elements whose parent dimension is not across. Nothing in gives Nothing
    ''' out, while an all-across set gives an empty collection, which GetLabel treats like no
    ''' elements. Example: {North, Gas} with North's dimension across gives {Gas}.
    ''' </summary>
    Private Shared Function stripAcrossElems(whichElements As MMElements, dimensionsAcross As MMDimensions) As MMElements
        If whichElements Is Nothing Then
            Return Nothing
        End If
        Dim displayElems = New MMElements
        For Each tElem In whichElements
            If Not dimensionsAcross.Contains(tElem.Parent) Then
                displayElems.Add(tElem)
            End If
        Next
        Return displayElems
    End Function

    ''' <summary>
    ''' destCell must be the name cell, because the units cell is found at offset _inputUnitsColumn
    ''' - _inputNameColumn from it. The live-label branch copies cells from the original's row
    ''' instead of writing text.
    ''' </summary>
    Private Sub InsertLabelsTime(destCell As IRange, whichElements As MMElements, formulaToAdd As ISourceModelVariable, mainCalcFont As SpreadsheetGear.IFont)
        If _FASTLiveLabels AndAlso formulaToAdd.IsLocalClone AndAlso formulaToAdd.OriginalVariableOfLocalClone.GetWhereInExcel(whichElements, False) IsNot Nothing Then
            ' check that the label source isn't constant. If it is, the copy-from range will not exist because the constant will be bypassed entirely
            AddLocalCloneLiveLabels(whichElements, formulaToAdd, formulaToAdd.MainAxis, mainCalcFont)
        Else
            ' write the correct title for the given element type, and reference that cell as the source of the label
            Dim tPrefixText = ""
            Dim tSuffixText = ""
            If formulaToAdd.IsCorkscrew Then
                tPrefixText = _mClosingBalancePrefixText
                tSuffixText = _mClosingBalanceSuffixText
            End If
            ' Checked after the corkscrew case, so a variable that is both gets the
            ' opening-balance texts.
            If formulaToAdd.IsOpeningBalancePointer Then
                tPrefixText = _mOpeningBalancePrefixText
                tSuffixText = _mOpeningBalanceSuffixText
            End If

            If _dimensionsInSeparateColumn Then
                FormulaPutter.SetFormula(destCell, labelTextOrFormula(formulaToAdd, whichElements, tPrefixText, tSuffixText, _FASTLiveLabels, _dimensionsInSeparateColumn, _inputNameColumn))

                ' The font is applied to the neighbouring cell even when there are no elements,
                ' leaving it empty but styled.
                If whichElements IsNot Nothing Then
                    destCell.Offset(0, 1).Value = whichElements.AsCommaSeparatedList
                End If
                applyFont(destCell, mainCalcFont)
                applyFont(destCell.Offset(0, 1), mainCalcFont)
            Else
                FormulaPutter.SetFormula(destCell, labelTextOrFormula(formulaToAdd, whichElements, tPrefixText, tSuffixText, _FASTLiveLabels, _dimensionsInSeparateColumn, _inputNameColumn))

            End If
            ' add the units
            FormulaPutter.SetFormula(destCell.Offset(0, _inputUnitsColumn - _inputNameColumn), unitsTextOrFormula(formulaToAdd, whichElements, _FASTLiveLabels, _inputUnitsColumn))

        End If

    End Sub


    ''' <summary>
    ''' Copies only name, size, bold and italic; a Nothing font leaves the cell untouched.
    ''' </summary>
    Private Shared Sub applyFont(pCell As IRange, desiredFont As SpreadsheetGear.IFont)
        If desiredFont Is Nothing Then
            Exit Sub
        End If
        pCell.Font.Name = desiredFont.Name
        pCell.Font.Size = desiredFont.Size
        pCell.Font.Bold = desiredFont.Bold
        pCell.Font.Italic = desiredFont.Italic
    End Sub


    ''' <summary>
    ''' Builds a formula that drops the last Len("POS") + 1 = 4 characters of the referenced cell's
    ''' text, matching the " POS" marker labelTextOrFormula adds to sign-switched labels. Example: a
    ''' cell holding "Revenue POS" yields "Revenue". The address is relative and not
    ''' sheet-qualified, so it refers to the sheet the formula is placed on.
    ''' </summary>
    Friend Shared Function GetSignSwitchLiveLabelFormula(posCell As IRange) As String
        Dim sourceText = posCell.GetAddress(False, False, ReferenceStyle.A1, False, Nothing)
        Return "= LEFT(" & sourceText & " , LEN(" & sourceText & ") - " & Len("POS") + 1 & " )"
    End Function

    ''' <summary>
    ''' For a live-labelled local clone, units become a sheet-qualified reference to zero-based
    ''' column inputUnitsCol - 1, on the row where the same-named variable in UsedFunctions sits on
    ''' its main axis. Otherwise the variable's static UnitsExcel text is returned.
    ''' </summary>
    Private Shared Function unitsTextOrFormula(localVar As ISourceModelVariable, elements As MMElements, fastLiveLabels As Boolean, inputUnitsCol As Int32) As String
        Dim unitsCopy As String
        If fastLiveLabels AndAlso localVar.IsLocalClone AndAlso localVar.OriginalVariableOfLocalClone.GetWhereInExcel(elements, False) IsNot Nothing Then
            Dim liveLabelEquivalent = localVar.UsedFunctions.ItemByName(localVar.Name, False)
            Dim srcCell = liveLabelEquivalent.GetWhereInExcel(elements, True, liveLabelEquivalent.MainAxis).EntireRow.Cells(0, inputUnitsCol - 1)
            Dim addr = srcCell.GetAddress(False, False, ReferenceStyle.A1, True, Nothing)
            unitsCopy = "=" & addr
        Else
            unitsCopy = localVar.UnitsExcel
        End If
        Return unitsCopy
    End Function

    ''' <summary>
    ''' Shortcut with no prefix or suffix, using this adder's own live-label, column-layout and
    ''' name-column settings.
    ''' </summary>
    Private Function labelTextOrFormula(localVar As ISourceModelVariable, elements As MMElements) As String
        Return labelTextOrFormula(localVar, elements, "", "", _FASTLiveLabels, _dimensionsInSeparateColumn, _inputNameColumn)
    End Function


    ''' <summary>
    ''' Returns either plain label text or an Excel formula string. The period-number variable gets
    ''' its bare name, ignoring prefix, suffix and the POS marker. Live labels reference the name
    ''' cell of the same-named used variable's row, using its closing location when the first
    ''' XLFunction entry is "[CLOSING]"; that address is row-absolute, column-relative,
    ''' sheet-qualified and carries no POS marker. Otherwise GetLabel composes the text, and
    ''' placeholders are wrapped in square brackets.
    ''' </summary>
    Private Shared Function labelTextOrFormula(localVar As ISourceModelVariable, elements As MMElements, prefixText As String, suffixText As String, fastLiveLabels As Boolean, dimensionsInSeparateCol As Boolean, inputNameCol As Int32) As String
        Dim formula As String
        Dim usedByReportSheet As ISourceModelVariable
        Dim cellOfFormulaUsed As IRange

        Dim posSuffix As String
        ' Inputs and placeholders never get the marker, even when sign switching is requested.
        If localVar.SwitchSignForReport AndAlso Not localVar.IsInput AndAlso Not localVar.IsPlaceholder Then
            posSuffix = " POS"
        Else
            posSuffix = ""
        End If

        ' Spacing is added here so callers can pass bare words: a prefix "Closing" becomes
        ' "Closing " before the name.
        If prefixText <> "" Then
            prefixText += " "
        End If
        If suffixText <> "" Then
            suffixText = " " & suffixText
        End If

        If localVar.StandardName = StandardNameEnum.PeriodNumber Then
            formula = localVar.Name
            ' deal with special case: the period initial variable; just put a simple label on the sheet
        Else
            Dim usesClosingSubFunc As Boolean         ' if true, then the XLfunction references are those of the closing balance, not the opening
            If localVar.XLFunction IsNot Nothing Then
                usesClosingSubFunc = localVar.XLFunction(0) = "[CLOSING]"
            End If
            If fastLiveLabels AndAlso localVar.IsLocalClone AndAlso localVar.OriginalVariableOfLocalClone.GetWhereInExcel(elements, False) IsNot Nothing Then

                ' reference the label of the UsedFunc version of this variable, so that the same label source is used
                usedByReportSheet = localVar.UsedFunctions.ItemByName(localVar.Name, False)

                If usesClosingSubFunc Then
                    cellOfFormulaUsed = usedByReportSheet.GetWhereClosingInExcel(elements, True, usedByReportSheet.MainAxis).EntireRow.Cells(0, inputNameCol - 1)
                    ' get the label cell of the UsedFunc version of the formula: see how it is labelled
                Else
                    cellOfFormulaUsed = usedByReportSheet.GetWhereInExcel(elements, True, usedByReportSheet.MainAxis).EntireRow.Cells(0, inputNameCol - 1)
                    ' get the label cell of the UsedFunc version of the formula: see how it is labelled
                End If

                If prefixText = "" Then
                    formula = "=" & cellOfFormulaUsed.GetAddress(True, False, ReferenceStyle.A1, True, Nothing)
                Else
                    formula = "= " & prefixText & cellOfFormulaUsed.GetAddress(True, False, ReferenceStyle.A1, True, Nothing) & suffixText
                End If

            Else
                ' normal situation
                Dim nam = GetLabel(localVar, elements, dimensionsInSeparateCol, prefixText, suffixText, posSuffix)
                If localVar.IsPlaceholder Then
                    formula = "[" & nam & "]"   ' so that it can be picked up easier in the output generation and replaced with liveLabels
                Else
                    formula = nam
                End If

            End If
        End If
        Return formula
    End Function

    ''' <summary>
    ''' Composes label text from the trimmed name. With StripTrailingScenarioInLabels and exactly
    ''' one dimension, a trailing copy of that dimension's name is removed, compared
    ''' case-insensitively; if the dimension name ends in S, its singular form is also matched.
    ''' Example: "Price Scenario" with dimension "Scenarios" fails the plural test but passes the
    ''' singular one, keeping 14 - 9 + 1 = 6 characters, which trim to "Price".
    ''' </summary>
    Public Shared Function GetLabel(pVariable As ISourceModelVariable, elements As MMElements, dimensionsAreInSeparateColumn As Boolean, prefixText As String, suffixText As String, posSuffix As String) As String
        ' puts the element combinations on a variable
        Dim colonText = ""
        Dim nam = pVariable.TrimmedName


        If ModelMakerOptions.StripTrailingScenarioInLabels Then
            If pVariable.HasDimensions AndAlso pVariable.DimensionCount = 1 Then
                Dim tDim = pVariable.Dimensions.Item(0)
                Dim tDimName = tDim.Name.ToUpperInvariant
                Dim varName = nam.ToUpperInvariant

                If varName.EndsWith(tDimName) Then
                    nam = nam.Substring(0, nam.Length - tDimName.Length).Trim
                ElseIf tDimName.EndsWith("S") AndAlso
                        varName.EndsWith(tDimName.Substring(0, tDimName.Length - 1)) Then
                    nam = nam.Substring(0, nam.Length - tDimName.Length + 1).Trim
                End If
            End If
        End If

        ' Element names are appended only when dimensions lack their own column and there is at
        ' least one element. They are comma-joined in brackets, so "Cash" with North and Gas gives
        ' "Cash (North,Gas) " followed by the suffix and the POS marker.
        If dimensionsAreInSeparateColumn Then
            Return prefixText & nam & suffixText & posSuffix
        ElseIf elements Is Nothing OrElse Not elements.Any Then
            Return prefixText & nam & suffixText & posSuffix
        Else
            Dim isFirstElement = True
            For Each tElem In elements
                If isFirstElement Then
                    colonText &= tElem.Name
                    isFirstElement = False
                Else
                    colonText &= "," & tElem.Name
                End If

            Next
            Return prefixText & nam & " (" & colonText & ") " & suffixText & posSuffix
        End If
    End Function
    ''' <summary>
    ''' row is one-based, hence row - 1 in every Cells call. Writes the label with axisText
    ''' appended, the element text in the next column when dimensions are separate, and the static
    ''' units. Each written cell is collected in newCells so the font is applied once at the end.
    ''' </summary>
    Friend Sub AddTitles(titleSheet As IWorksheet, row As Int32, variable As ISourceModelVariable, elements As MMElements, desiredFont As SpreadsheetGear.IFont)

        Dim elementsString As String
        Dim newCells = New List(Of IRange)()

        ' THE LABEL
        If elements Is Nothing Then
            FormulaPutter.SetFormula(titleSheet.Cells(row - 1, _inputNameColumn - 1), labelTextOrFormula(variable, elements) & axisText(variable))
            newCells.Add(titleSheet.Cells(row - 1, _inputNameColumn - 1))
        Else
            elementsString = elements.ToString
            If _dimensionsInSeparateColumn Then
                FormulaPutter.SetFormula(titleSheet.Cells(row - 1, _inputNameColumn - 1), labelTextOrFormula(variable, elements) & axisText(variable))
                newCells.Add(titleSheet.Cells(row - 1, _inputNameColumn - 1))

                titleSheet.Cells(row - 1, _inputNameColumn).Value = elementsString
                newCells.Add(titleSheet.Cells(row - 1, _inputNameColumn))

            Else
                ' add the dimensions to the name of the variable
                FormulaPutter.SetFormula(titleSheet.Cells(row - 1, _inputNameColumn - 1), labelTextOrFormula(variable, elements) & axisText(variable))
                newCells.Add(titleSheet.Cells(row - 1, _inputNameColumn - 1))

            End If
        End If


        ' THE UNITS
        titleSheet.Cells(row - 1, _inputUnitsColumn - 1).Value = variable.UnitsExcel
        newCells.Add(titleSheet.Cells(row - 1, _inputUnitsColumn - 1))

        ' FONT
        If desiredFont IsNot Nothing AndAlso newCells IsNot Nothing Then
            For Each pCell In newCells
                pCell.Font.Name = desiredFont.Name
                pCell.Font.Size = desiredFont.Size
                pCell.Font.Bold = desiredFont.Bold
                pCell.Font.Italic = desiredFont.Italic
            Next
        End If
    End Sub

    ''' <summary>
    ''' Example: a variable calculated separately per axis with MainAxis Primary gives " (Primary)";
    ''' every other variable gives an empty string.
    ''' </summary>
    Private Function axisText(pVar As ISourceModelVariable) As String
        If pVar.SeparateCalcsForEachAxis Then
            Return " (" & pVar.MainAxis.ToString & ")"
        Else
            Return ""
        End If
    End Function
End Class
