' Lays out one model variable's rows on a worksheet and returns the row-start cell where the next
' placement should begin. PlaceFormula routes each variable: sum-of-above and report-only
' variables take no rows, corkscrew (balance) variables go through the opening/flows/closing path,
' and all others go through the flow-block path. That path writes one row per element combination
' via addFlowFormulaSubscripted. Balances are laid out in one of two ways, chosen by
' _openingBalancesTogether. The grouped way writes all openings, then all flows, then all
' closings. The separate way repeats opening, flows and closing for each combination. Every
' placement records cell positions on the variable through InitialisePositionInExcel and formats
' cells through the shared _formatter. Column offsets and spacing come from the protected fields,
' which this part of the class reads but never assigns.
Imports SpreadsheetGear

Partial Friend MustInherit Class FormulaPlacer

    Protected _groupBlocks As Boolean
    ''' <summary>
    ''' Column offset from the row start of the single value cell of a constant variable;
    ''' time-series variables use _defaultFirstTimeColumn instead.
    ''' </summary>
    Protected _inputConstantsColumn As Integer
    ''' <summary>
    ''' Extra blank rows between consecutive opening or closing rows in the grouped balance layout;
    ''' each step there advances 1 + this value.
    ''' </summary>
    Protected _spacingBetweenFormulae As Integer
    Protected _spacingBetweenBlocks As Integer
    ''' <summary>
    ''' True selects the grouped balance layout (all openings, flows, all closings); False repeats
    ''' opening, flows and closing for each element combination.
    ''' </summary>
    Protected _openingBalancesTogether As Boolean
    Protected _pivotRefs As Boolean
    Protected _titleHandler As TitleAdder
    Protected _formatter As Formatter
    Protected _enforceOneFormulaPerBlock As Boolean
    Protected _reviewColumn As Boolean
    Protected _2dConstantsInTables As Boolean
    Protected _previousFormulaWas1D As Boolean

    ''' <summary>
    ''' The "plus"/"less" flow labels are written one column left of this column, reached by an
    ''' offset from each flow's value cell.
    ''' </summary>
    Protected _inputNameColumn As Integer
    Protected _inputUnitsColumn As Integer
    Protected _dimensionsColumn As Integer
    Protected _dimensionsColumnSeparate As Boolean
    Protected _rowTotals As Boolean
    Protected _rowTotalsColumn As Integer
    ''' <summary>
    ''' Column offset of the first time-period cell. Time-series flow values and balance opening and
    ''' closing cells all sit in this column.
    ''' </summary>
    Protected _defaultFirstTimeColumn As Integer
    Protected _spacingBetweenInputs As Integer
    Protected _allInputsNA As Boolean
    Protected _numberOfPeriods As Dictionary(Of TimeAxis, Integer)
    Protected _showPlaceholdersInPlace As Boolean
    ''' <summary>
    ''' Passed as the anchorRows argument for flows placed inside a per-combination balance.
    ''' </summary>
    Protected _anchorBalanceFlows As Boolean
    Protected _spacingRowsSmall As Boolean
    Public Property AddBlockTitles As Boolean = ModelMakerOptions.AddBlockTitles

    Public MustOverride Function AddRowTotalOrScenarioDependent(ByVal startRow As IRange, ByVal axis As TimeAxis, ByVal pElemComb As MMElements, ByVal sheetByElems As Boolean, ByVal sheetRepeatElements As List(Of MMElements), ByVal depFormula As ISourceModelVariable) As IRange
    Public MustOverride Function PlaceOneFormulaNotBlock(resultNotCalc As Boolean, ByVal startOfRow As IRange, formulaToAdd As ISourceModelVariable, ByVal anchorRows As Boolean, ByVal spacerRowsAfter As Boolean, ByVal axis As TimeAxis, ByVal sheetRepeatElements As List(Of MMElements)) As IRange

    ''' <summary>
    ''' Returns the row-start cell after the placed rows. sheetRepeatElements reaches only the
    ''' corkscrew path, and elemComb (default Nothing) narrows which element combinations are
    ''' written.
    ''' </summary>
    Friend Overridable Function PlaceFormula(resultNotCalc As Boolean, startOfRow As IRange, formulaToAdd As ISourceModelVariable,
                                             ByVal anchorRows As Boolean, ByVal spacerRowsAfter As Boolean, ByVal axis As TimeAxis, ByVal sheetRepeatElements As List(Of MMElements), Optional ByVal elemComb As MMElements = Nothing) As IRange

        ' These variables occupy no rows here, so the input cell is returned unchanged and the
        ' next placement starts on the same row.
        If formulaToAdd.IsSumOfAbove OrElse formulaToAdd.PutCalculationOnReport Then
            Return startOfRow
        ElseIf formulaToAdd.IsCorkscrew Then
            Return addCorkscrewBlock(formulaToAdd, startOfRow, axis, elemComb, sheetRepeatElements)
        Else
            Return placeWholeFlowBlock(resultNotCalc, startOfRow, formulaToAdd, anchorRows, spacerRowsAfter, axis, elemComb)
        End If
    End Function

    ''' <summary>
    ''' Both layouts already return the row below their last closing row; the extra Offset moves the
    ''' result one further row down.
    ''' </summary>
    Private Function addCorkscrewBlock(ByVal formulaToAdd As ISourceModelVariable, ByVal startOfRow As IRange, ByVal axis As TimeAxis, ByVal elemComb As MMElements, sheetRepeatElements As List(Of MMElements)) As IRange
        If _openingBalancesTogether Then
            Return addCorkscrewFormulaOpeningTogether(formulaToAdd, startOfRow, axis, elemComb, sheetRepeatElements).Offset(1, 0)
        Else
            Return addCorkscrewFormulaOpeningSeparate(formulaToAdd, startOfRow, axis, elemComb, sheetRepeatElements).Offset(1, 0)
        End If

    End Function
    ''' <summary>
    ''' Dimensioned variables get one row per element combination, skipping combinations that do not
    ''' contain all of pElemComb. Undimensioned ones get a single row with no elements. Example:
    ''' with three kept combinations and spacerRowsAfter True, dest advances 1 + 1 rows per
    ''' combination, six rows in all.
    ''' </summary>
    Protected Overridable Function placeWholeFlowBlock(ByVal resultNotCalc As Boolean, ByVal startOfRow As IRange, ByVal formulaToAdd As ISourceModelVariable,
                                                        ByVal anchorRows As Boolean, ByVal spacerRowsAfter As Boolean, ByVal axis As TimeAxis, ByVal pElemComb As MMElements) As IRange

        If formulaToAdd.HasDimensions Then
            Dim dest As IRange = startOfRow
            For Each elemComb In formulaToAdd.ElementCombinations(pElemComb)
                If elemComb.ContainsAll(pElemComb) Then
                    dest = addFlowFormulaSubscripted(dest, formulaToAdd, elemComb, anchorRows, axis)
                    If spacerRowsAfter Then dest = dest.Offset(1, 0)
                End If
            Next
            Return dest
        Else
            Return addFlowFormulaSubscripted(startOfRow, formulaToAdd, Nothing, anchorRows, axis)
        End If
    End Function
    ''' <summary>
    ''' Dimensioned balances get a full opening–flows–closing group per combination; an
    ''' undimensioned one gets a single group with no elements.
    ''' </summary>
    Protected Overridable Function addCorkscrewFormulaOpeningSeparate(ByVal formulaToAdd As ISourceModelVariable, ByVal startOfRow As IRange,
           ByVal axis As TimeAxis, ByVal pElemComb As MMElements, sheetRepeatElements As List(Of MMElements)) As IRange
        If formulaToAdd.HasDimensions Then
            Return addDimensionedBalanceFormulaOpeningSeparate(formulaToAdd, startOfRow, axis, pElemComb)
        Else
            Return addUndimensionedBalance(formulaToAdd, startOfRow, axis)
        End If
    End Function
    ''' <summary>
    ''' An undimensioned balance has only one group, so it shares the single-group path used by the
    ''' separate layout.
    ''' </summary>
    Protected Overridable Function addCorkscrewFormulaOpeningTogether(ByVal formulaToAdd As ISourceModelVariable,
        ByVal startOfRow As IRange, ByVal mainAxis As TimeAxis, ByVal elemComb As MMElements, sheetRepeatElements As List(Of MMElements)) As IRange

        If formulaToAdd.HasDimensions Then
            Return addDimensionedBalanceFormulaOpeningTogether(formulaToAdd, startOfRow, mainAxis, elemComb)
        Else
            Return addUndimensionedBalance(formulaToAdd, startOfRow, mainAxis)
        End If

    End Function

    ''' <summary>
    ''' Example: two combinations, _spacingBetweenFormulae 0, and one inflow and one outflow that
    ''' each expand to two combinations. Openings land in rows 0–1, the inflow in rows 2–3, the
    ''' outflow in rows 4–5 and the closings in rows 6–7, and the row-8 cell is returned.
    ''' </summary>
    Protected Function addDimensionedBalanceFormulaOpeningTogether(ByVal formulaToAdd As ISourceModelVariable, ByVal targetCell As IRange, ByVal mainAxis As TimeAxis, ByVal pElemComb As MMElements) As IRange
        Dim newInflow As ISourceModelVariable
        Dim inflows As New List(Of ISourceModelVariable)
        Dim outFlows As New List(Of ISourceModelVariable)
        Dim usedVars As New List(Of ISourceModelVariable)
        Dim ActualInflowLoc As New Dictionary(Of String, IRange)
        Dim actualBalanceOpenings As New Dictionary(Of MMElements, IRange)
        Dim actualBalanceClosings As New Dictionary(Of MMElements, IRange)
        Dim elemCombs As List(Of MMElements) = formulaToAdd.ElementCombinations(pElemComb)
        For Each elemComb In elemCombs
            ' Opening cells are kept per combination so they can be paired with the closings once
            ' those are placed further down.
            actualBalanceOpenings.Add(elemComb, targetCell.Offset(0, _defaultFirstTimeColumn))
            _formatter.FormatAsCalculation(targetCell.Offset(0, _defaultFirstTimeColumn), formulaToAdd)
            ' With _spacingBetweenFormulae 1, this leaves one blank row between consecutive
            ' openings.
            targetCell = targetCell.Offset(1 + _spacingBetweenFormulae, 0)
        Next
        Dim locs As New Dictionary(Of String, ISpreadsheetLocations)
        ' Flows are placed only when no movement locations exist yet for this axis, while the
        ' closings below, like the openings above, are placed on every call. SetWhereMovements
        ' below runs either way, so a second call records an empty map.
        If formulaToAdd.GetWhereMovementsInExcel(mainAxis).Count = 0 Then
            Dim targetRow As Integer = elemCombs.Count
            For Each inflow In formulaToAdd.InFlows
                ' Each flow is placed as a local clone; the clone's Locations go into locs under
                ' its name, so two flows with the same name would make locs.Add throw.
                newInflow = inflow.LocalClone(False)
                inflows.Add(newInflow)
                targetCell = placeWholeFlowBlock(False, targetCell, newInflow, True, False, mainAxis, pElemComb)
                locs.Add(newInflow.Name, newInflow.Locations)
                ' addFlowFormulaSubscripted puts the value cell at the constants column or the
                ' first time column, so ColDiff is measured back from whichever was used. Example:
                ' name column 3 and first time column 8 give 3 - 8 - 1 = -6, so the label lands in
                ' column 2.
                Dim ColDiff As Integer
                If newInflow.IsConstant Then
                    ColDiff = _inputNameColumn - _inputConstantsColumn - 1
                Else
                    ColDiff = _inputNameColumn - _defaultFirstTimeColumn - 1
                End If
                For Each loc As IRange In newInflow.Locations.AllLocations
                    ' Inflows are labelled "plus" and outflows "less" beside every location of the
                    ' clone.
                    loc.Offset(0, ColDiff).Value = "plus"
                Next
                ' Marks the row only when _showPlaceholdersInPlace is set and the clone's original
                ' variable is a placeholder.
                markRowForConversionToLocalPlaceholderIfNecessary(_showPlaceholdersInPlace, newInflow, _myBook)
            Next
            For Each outFlow In formulaToAdd.OutFlows
                newInflow = outFlow.LocalClone(False)
                outFlows.Add(newInflow)
                targetCell = placeWholeFlowBlock(False, targetCell, newInflow, True, False, mainAxis, pElemComb)
                locs.Add(newInflow.Name, newInflow.Locations)
                Dim ColDiff As Integer
                If newInflow.IsConstant Then
                    ColDiff = _inputNameColumn - _inputConstantsColumn - 1
                Else
                    ColDiff = _inputNameColumn - _defaultFirstTimeColumn - 1
                End If
                For Each loc As IRange In newInflow.Locations.AllLocations
                    loc.Offset(0, ColDiff).Value = "less"
                Next
                markRowForConversionToLocalPlaceholderIfNecessary(_showPlaceholdersInPlace, newInflow, _myBook)
            Next

            usedVars.AddRange(inflows)
            usedVars.AddRange(outFlows)
            formulaToAdd.SetUsedFunctionsLocal(usedVars, True)
        End If

        ' Closings use the same spacing as the openings. When the flows were skipped, they follow
        ' directly after the openings.
        For Each elemComb In elemCombs
            actualBalanceClosings.Add(elemComb, targetCell.Offset(0, _defaultFirstTimeColumn))
            _formatter.FormatAsCalculation(targetCell.Offset(0, _defaultFirstTimeColumn), formulaToAdd)
            targetCell = targetCell.Offset(1 + _spacingBetweenFormulae, 0)
        Next

        formulaToAdd.SetWhereMovements(locs, mainAxis)
        ' Pairs each combination's opening and closing cell through the two dictionaries;
        ' combinations that compare equal would already have made the earlier Add calls throw.
        For Each elemComb In elemCombs
            formulaToAdd.InitialisePositionInExcel(actualBalanceOpenings(elemComb), actualBalanceClosings(elemComb), elemComb, mainAxis)
        Next

        Return targetCell

    End Function

    ''' <summary>
    ''' Each combination gets its own balance group with the default inflows-first order, and one
    ''' blank row follows each group.
    ''' </summary>
    Private Function addDimensionedBalanceFormulaOpeningSeparate(ByVal formulaToAdd As ISourceModelVariable, ByVal targetCell As IRange, ByVal mainAxis As TimeAxis, ByVal pElemComb As MMElements) As IRange
        Dim elemCombs As List(Of MMElements) = formulaToAdd.ElementCombinations(pElemComb)
        Dim inflows As New List(Of ISourceModelVariable)

        For Each elemComb In elemCombs
            targetCell = addBalanceOneElement(formulaToAdd, targetCell, mainAxis, elemComb)
            targetCell = targetCell.Offset(1, 0)
        Next

        Return targetCell

    End Function
    Private Function addUndimensionedBalance(ByVal formulaToAdd As ISourceModelVariable, ByVal startOfRow As IRange, ByVal mainAxis As TimeAxis) As IRange
        Return addBalanceOneElement(formulaToAdd, startOfRow, mainAxis, Nothing)

    End Function


    ''' <summary>
    ''' Returns an empty string for a missing element set instead of dereferencing Nothing.
    ''' </summary>
    Private Shared Function commaList(ByVal elem As MMElements) As String
        If elem Is Nothing Then Return ""
        Return elem.AsCommaSeparatedList
    End Function

    ''' <summary>
    ''' The default True writes all inflows before outflows; False hands the layout to
    ''' addBalanceOneElementFormulaOrder.
    ''' </summary>
    Protected Function addBalanceOneElement(ByVal formulaToAdd As ISourceModelVariable, ByVal startOfRow As IRange, ByVal mainAxis As TimeAxis, ByVal elem As MMElements, Optional ByVal inflowsFirst As Boolean = True) As IRange
        If inflowsFirst Then
            Return addBalanceOneElementInflowsFirst(formulaToAdd, startOfRow, mainAxis, elem)
        Else
            Return addBalanceOneElementFormulaOrder(formulaToAdd, startOfRow, mainAxis, elem)
        End If
    End Function

    ''' <summary>
    ''' Writes the opening row at startOfRow, then one row per flow not yet positioned for elem,
    ''' then the closing row, and returns the row after the closing. Example: two inflows and one
    ''' outflow, none placed yet, give opening row 0, flow rows 1–3, closing row 4 and a returned
    ''' row 5.
    ''' </summary>
    Private Function addBalanceOneElementInflowsFirst(ByVal formulaToAdd As ISourceModelVariable, ByVal startOfRow As IRange, ByVal mainAxis As TimeAxis, ByVal elem As MMElements) As IRange
        Dim startOfOpening As IRange = startOfRow.Offset(0, _defaultFirstTimeColumn)
        _formatter.FormatAsCalculation(startOfOpening, formulaToAdd)
        Dim targetCell As IRange = startOfRow.Offset(1, 0)
        Dim ActualInflowLoc As New Dictionary(Of ISourceModelVariable, IRange)

        Dim inflows As New List(Of ISourceModelVariable)
        Dim outFlows As New List(Of ISourceModelVariable)
        Dim usedVars As New List(Of ISourceModelVariable)
        Dim ActualInflowLocB As New Dictionary(Of String, IRange)
        For Each inflow In formulaToAdd.InFlows
            ' Reuses a clone already in the balance's local used list (matched by name), so
            ' repeated calls for other combinations share one clone; new clones are added to that
            ' list.
            Dim newInflow As ISourceModelVariable = getOrMakeLocalClone(formulaToAdd, inflow, formulaToAdd.Dimensions, True)
            ' A non-Nothing position means this clone already has rows for elem, so nothing is
            ' written for it again.
            Dim existingPositionIfAny As ISpreadsheetLocations = newInflow.GetWhereInExcel(elem, False)
            If existingPositionIfAny Is Nothing Then
                ActualInflowLocB.Add(newInflow.Name, startOfRow.Offset(0, _defaultFirstTimeColumn))
                targetCell = addFlowFormulaSubscripted(targetCell, newInflow, elem, _anchorBalanceFlows, mainAxis)

                Dim ColDiff As Integer
                If newInflow.IsConstant Then
                    ColDiff = _inputNameColumn - _inputConstantsColumn - 1
                Else
                    ColDiff = _inputNameColumn - _defaultFirstTimeColumn - 1
                End If
                For Each loc As IRange In newInflow.Locations.AllLocations
                    loc.Offset(0, ColDiff).Value = "plus"
                Next
                markRowForConversionToLocalPlaceholderIfNecessary(_showPlaceholdersInPlace, newInflow, _myBook)
            End If
        Next
        For Each outflow In formulaToAdd.OutFlows
            Dim newOutflow As ISourceModelVariable = getOrMakeLocalClone(formulaToAdd, outflow, formulaToAdd.Dimensions, True)
            Dim existingPositionIfAny As ISpreadsheetLocations = newOutflow.GetWhereInExcel(elem, False)
            If existingPositionIfAny Is Nothing Then
                outFlows.Add(newOutflow)

                ActualInflowLocB.Add(newOutflow.Name, startOfRow.Offset(0, _defaultFirstTimeColumn))
                targetCell = addFlowFormulaSubscripted(targetCell, newOutflow, elem, _anchorBalanceFlows, mainAxis)
                Dim ColDiff As Integer
                If newOutflow.IsConstant Then
                    ColDiff = _inputNameColumn - _inputConstantsColumn - 1
                Else
                    ColDiff = _inputNameColumn - _defaultFirstTimeColumn - 1
                End If
                For Each loc As IRange In newOutflow.Locations.AllLocations
                    loc.Offset(0, ColDiff).Value = "less"
                Next
                markRowForConversionToLocalPlaceholderIfNecessary(_showPlaceholdersInPlace, newOutflow, _myBook)
            End If
        Next


        usedVars = New List(Of ISourceModelVariable)
        usedVars.AddRange(inflows)
        usedVars.AddRange(outFlows)
        formulaToAdd.SetUsedFunctionsLocal(usedVars, True)

        ' The closing cell sits in the first time column of the row after the last written flow.
        Dim endOfRow As IRange = targetCell.Offset(0, _defaultFirstTimeColumn)
        _formatter.FormatAsCalculation(endOfRow, formulaToAdd)

        targetCell = targetCell.Offset(1, 0)

        ' Stores the opening cell, the per-flow map and the closing cell for this one combination.
        formulaToAdd.InitialisePositionInExcel(startOfOpening, ActualInflowLocB, endOfRow, elem, mainAxis)

        Return targetCell
    End Function

    ''' <summary>
    ''' Writes one row for one element combination and returns the next row start. The value cell
    ''' goes in the constants column for constants and in the first time column otherwise. That cell
    ''' is recorded as the variable's position for whichElements and axis, then formatted, and the
    ''' row-total cell is formatted too when _rowTotals is set. Corkscrew variables are rejected
    ''' because they must go through the balance methods.
    ''' </summary>
    Protected Function addFlowFormulaSubscripted(ByVal startOfRow As IRange, ByVal formulaToAdd As ISourceModelVariable, ByVal whichElements As MMElements,
            ByVal anchorRows As Boolean, ByVal axis As TimeAxis) As IRange
        If formulaToAdd.IsCorkscrew Then
            Throw New InvalidOperationException
        End If

        Dim original As IRange
        If formulaToAdd.IsConstant Then
            original = startOfRow.Offset(0, _inputConstantsColumn)
        Else
            original = startOfRow.Offset(0, _defaultFirstTimeColumn)
        End If

        formulaToAdd.InitialisePositionInExcel(original, whichElements, axis)
        _formatter.FormatAsCalculation(original, formulaToAdd)
        Review.insertReviewColumnIfNeeded(original, formulaToAdd, whichElements, _reviewColumn)
        If _rowTotals Then
            _formatter.FormatAsCalculation(startOfRow.Offset(0, _rowTotalsColumn), formulaToAdd)
        End If
        Return startOfRow.Offset(1, 0)
    End Function
    Protected Shared Function applicableElems(ByVal elems As MMElements, ByVal tFlag As ISourceModelVariable) As MMElements
        Return tFlag.ApplicableElems(elems)
    End Function
    Protected Overloads Shared Sub markRowForConversionToLocalPlaceholderIfNecessary(ByVal showPlaceholdersInPlace As Boolean,
            ByVal formulaToAdd As ISourceModelVariable, ByVal myBook As WorkbookExtended)
        ' AndAlso short-circuits, so OriginalVariableOfLocalClone is only read for variables that
        ' are local clones.
        If showPlaceholdersInPlace AndAlso formulaToAdd.IsLocalClone AndAlso formulaToAdd.OriginalVariableOfLocalClone.IsPlaceholder Then
            myBook.MarkRowForConversionToLocalPlaceholder(formulaToAdd)
        End If
    End Sub
    ''' <summary>
    ''' Passing Nothing dimensions makes the other overload clone with plain LocalClone(False).
    ''' </summary>
    Protected Overloads Shared Function getOrMakeLocalClone(ByVal formulaToAdd As ISourceModelVariable, ByVal tInflow As ISourceModelVariable, ByVal addToLocalUsed As Boolean) As ISourceModelVariable
        Return getOrMakeLocalClone(formulaToAdd, tInflow, Nothing, addToLocalUsed)
    End Function
    ''' <summary>
    ''' Looks the flow up by name in formulaToAdd's local used functions. A match is returned as is,
    ''' even if its dimensions differ from cloneDimensions. With no list or no match, a new clone is
    ''' made. With addToLocalUsed False, that clone isn't stored, so each call returns a fresh one.
    ''' </summary>
    Protected Overloads Shared Function getOrMakeLocalClone(ByVal formulaToAdd As ISourceModelVariable,
                                                            ByVal tInflow As ISourceModelVariable,
                                                            ByVal cloneDimensions As MMDimensions,
                                                            ByVal addToLocalUsed As Boolean) As ISourceModelVariable

        Dim localUsedFunctions As SourceModelVariables = formulaToAdd.UsedFunctionsLocal
        Dim result As ISourceModelVariable
        If localUsedFunctions IsNot Nothing AndAlso localUsedFunctions.ContainsVariableOfName(tInflow.Name) Then
            result = localUsedFunctions.ItemByName(tInflow.Name, False)
        Else
            Dim newInflow As ISourceModelVariable
            If cloneDimensions Is Nothing Then
                newInflow = tInflow.LocalClone(False)
            Else
                newInflow = tInflow.LocalClone(False, cloneDimensions)
            End If
            If addToLocalUsed Then formulaToAdd.AddToUsedFunctionsLocal(newInflow, False)
            result = newInflow
        End If
        Return result

    End Function

End Class
