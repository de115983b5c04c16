' Adds report rows holding the negated value of a variable flagged with SwitchSignForReport. The
' entry points check the flags and route balances and flows. A dimensioned variable gets one row
' per element combination from ElementCombinations, and any other variable gets one row. Every
' path ends in addSignSwitchesSingleLine, which copies the source row below its block, writes "=
' -1 * source", a label, a units link and any row total, and records the new cell through
' SetWhereNegativeForReport. Returned ranges point at column A of the row after the last
' sign-switch row written.
Imports SpreadsheetGear
Class SignSwitchAdder
    Private _inputNameColumn As Integer
    Private _fastHandler As FASTItems
    Private _numberOfPeriodsPrimaryAxis As Integer
    Private _dimensionsInSeparateColumn As Boolean
    Private _openingBalancesTogether As Boolean
    Private _unitsColumn As Integer

    Friend Sub New(ByVal InputNameColumn As Integer, ByVal UnitsColumn As Integer, ByVal NumberOfPeriodsPrimaryAxis As Integer, ByVal FASTHandler As FASTItems, ByVal DimensionsInSeparateColumn As Boolean, ByVal OpeningBalancesTogether As Boolean)
        _inputNameColumn = InputNameColumn
        _unitsColumn = UnitsColumn
        _fastHandler = FASTHandler
        _numberOfPeriodsPrimaryAxis = NumberOfPeriodsPrimaryAxis
        _dimensionsInSeparateColumn = DimensionsInSeparateColumn
        _openingBalancesTogether = OpeningBalancesTogether
    End Sub

    Friend Function AddSignSwitchesSubscriptedCorkscrew(ByVal funcToAdd As ISourceModelVariable, ByVal tElem As MMElements, ByVal sheetRepeatElements As List(Of MMElements)) As IRange
        ' Both flags must be set, otherwise an ArgumentException is thrown.
        If funcToAdd.SwitchSignForReport = False OrElse funcToAdd.IsBalance = False Then
            Throw New ArgumentException
        End If
        Dim resultRange = addSignSwitchesBalance(funcToAdd, tElem, sheetRepeatElements)
        ' Moves the returned cell to column index 0 of the row after the new sign-switch row.
        Return resultRange.Offset(0, -resultRange.Column)
    End Function

    Friend Function AddSignSwitches(ByVal startRow As IRange, ByVal funcToAdd As ISourceModelVariable, ByVal pElemComb As MMElements, ByVal sheetRepeatElements As List(Of MMElements)) As IRange
        If funcToAdd.SwitchSignForReport = False Then
            Throw New ArgumentException
        End If

        Dim resultRange As IRange
        ' Balances are placed relative to their closing position and flows relative to the row
        ' itself.
        If funcToAdd.IsBalance Then
            resultRange = addSignSwitchesBalance(startRow, funcToAdd, pElemComb, sheetRepeatElements)
        Else
            resultRange = addSignSwitchesFlow(startRow, funcToAdd, pElemComb, sheetRepeatElements)
        End If

        Return resultRange.Offset(0, -resultRange.Column)
    End Function

    Private Function addSignSwitchesBalance(ByVal startRow As IRange, ByVal funcToAdd As ISourceModelVariable, ByVal pElemComb As MMElements, ByVal sheetRepeatElements As List(Of MMElements)) As IRange
        'startRow is the lhs of the row being switched, to get the units

        Dim lastBalanceReturned As IRange
        If funcToAdd.HasDimensions Then
            ' Each combination writes its own row; only the last returned position is kept for the
            ' caller.
            For Each ElemComb In funcToAdd.ElementCombinations(pElemComb)
                lastBalanceReturned = addSignSwitchesBalance(funcToAdd, ElemComb, sheetRepeatElements)
            Next
        Else
            lastBalanceReturned = addSignSwitchesBalance(funcToAdd, Nothing, sheetRepeatElements)
        End If
        Return lastBalanceReturned.Offset(0, -lastBalanceReturned.Column)
    End Function

    Private Function addSignSwitchesBalance(ByVal funcToAdd As ISourceModelVariable, ByVal tElem As MMElements, ByVal sheetRepeatElements As List(Of MMElements)) As IRange
        ' Both branches build the row the same way and differ only in which GetWhereClosingInExcel
        ' call supplies the source position.
        If ModelMakerOptions.BalanceSignSwitchOutsideMainCorkscrew Then
            Return addSignSwitchOutsideBlockForBalance(funcToAdd, tElem, sheetRepeatElements)
        Else
            Return addSignSwitchesSingleLine(funcToAdd, funcToAdd.GetWhereClosingInExcel(tElem, False, TimeAxis.Primary), tElem, _numberOfPeriodsPrimaryAxis, sheetRepeatElements)
        End If
    End Function

    Private Function addSignSwitchOutsideBlockForBalance(ByVal funcToAdd As ISourceModelVariable, ByVal tElem As MMElements, ByVal sheetRepeatElements As List(Of MMElements)) As IRange
        'get the where clause element for the units and labels etc
        Dim posCell As IRange
        posCell = funcToAdd.GetWhereClosingInExcel(tElem, False)
        Return addSignSwitchesSingleLine(funcToAdd, posCell, tElem, _numberOfPeriodsPrimaryAxis, sheetRepeatElements)
    End Function

    Private Function addSignSwitchesFlow(ByVal startRow As IRange, ByVal funcToAdd As ISourceModelVariable, ByVal pElemComb As MMElements, ByVal sheetRepeatElements As List(Of MMElements)) As IRange
        'startRow is the lhs of the row being switched, to get the units
        Dim posCell, LastPosCell As IRange
        Dim noOfPeriods As Integer = _numberOfPeriodsPrimaryAxis

        If funcToAdd.HasDimensions Then
            For Each ElemComb In funcToAdd.ElementCombinations(pElemComb)
                'get the where clause element for the units and labels etc
                posCell = funcToAdd.GetWhereInExcel(ElemComb, False, TimeAxis.Primary)
                LastPosCell = addSignSwitchesSingleLine(funcToAdd, posCell, ElemComb, noOfPeriods, sheetRepeatElements)
            Next
        Else
            posCell = funcToAdd.GetWhereInExcel(Nothing, False, TimeAxis.Primary)
            ' A flow without dimensions gets an empty repeat list, which the single-line routine
            ' does not consult for a single row.
            LastPosCell = addSignSwitchesSingleLine(funcToAdd, posCell, Nothing, noOfPeriods, New List(Of MMElements))
        End If

        Return LastPosCell.Offset(0, -LastPosCell.Column)
    End Function

    Private Function addSignSwitchesSingleLine(ByVal funcToAdd As ISourceModelVariable, _
                                                ByVal posCell As IRange, _
                                                ByVal elements As MMElements, _
                                                ByVal noOfPeriods As Integer, _
                                                ByVal sheetRepeatElements As List(Of MMElements), Optional ByVal SignSwitchLabelLive As Boolean = True) As IRange

        ' The whole source row is later copied so the new row inherits its formats and labels
        ' before parts are overwritten.
        Dim labelCell As IRange = posCell.EntireRow

        ' How many rows below posCell the sign-switch row goes, i.e. the height of the block it
        ' must clear.
        Dim numberOfCorkscrewRows As Integer
        If funcToAdd.HasDimensions Then
            If funcToAdd.IsBalance AndAlso Not _openingBalancesTogether Then
                ' A dimensioned balance with opening balances not kept together is placed just one
                ' row below its closing row.
                numberOfCorkscrewRows = 1
            Else
                numberOfCorkscrewRows = funcToAdd.ElementCombinations(Nothing).Count
                ' For 6 combinations split over 2 repeated sheets this gives 3 rows per sheet;
                ' with a spacing of 1, a balance then doubles it to 6. Non-integer quotients are
                ' rounded when stored back into the Integer.
                If sheetRepeatElements.Any Then numberOfCorkscrewRows /= sheetRepeatElements.Count
                ' Balance rows kept together lie SpacingBetweenFormulae rows apart.
                If funcToAdd.IsBalance Then numberOfCorkscrewRows *= 1 + ModelMakerOptions.Instance.SpacingBetweenFormulae
            End If
        Else
            numberOfCorkscrewRows = 1
        End If

        Dim signSwitchCell As IRange = posCell.Offset(numberOfCorkscrewRows)
        labelCell.Copy(signSwitchCell.EntireRow, PasteType.All, PasteOperation.None, False, False)

        ' FirstTimeColumn is 1-based, so the offset lands on zero-based column FirstTimeColumn -
        ' 1; e.g. with 6, a cell in column index 8 moves by -3 to index 5.
        funcToAdd.SetWhereNegativeForReport(elements, signSwitchCell.Offset(0, ModelMakerOptions.Instance.FirstTimeColumn - 1 - signSwitchCell.Column))

        If SignSwitchLabelLive Then
            ' A live label is a formula reading the source row's label, so renaming the source
            ' updates this row too; otherwise static text is written.
            FormulaPutter.SetFormula(signSwitchCell.EntireRow.Cells(0, _inputNameColumn - 1), TitleAdder.GetSignSwitchLiveLabelFormula(posCell.EntireRow.Cells(0, _inputNameColumn - 1)))
        Else
            signSwitchCell.EntireRow.Cells(0, _inputNameColumn - 1).Value = TitleAdder.GetLabel(funcToAdd, elements, _dimensionsInSeparateColumn, "", "", "")
        End If

        ' A relative reference with no sheet name, since the new row is on posCell's own sheet.
        FormulaPutter.SetFormula(signSwitchCell, "= -1 * " & posCell.GetAddress(False, False))

        ' A row total is added only where the FAST handler requires one for this variable.
        _fastHandler.AddRowTotalIfRequired(signSwitchCell, funcToAdd, noOfPeriods)

        Dim UnitCellA1 As IRange = labelCell.Cells(0, _unitsColumn - 1)
        Dim UnitCellSignSwitchEquivalent As IRange = signSwitchCell.EntireRow.Cells(0, _unitsColumn - 1)

        ' The units cell links back to the source row's units, so the two rows always show the
        ' same units.
        FormulaPutter.SetFormula(UnitCellSignSwitchEquivalent, "= " & UnitCellA1.GetAddress(False, False, , UnitCellSignSwitchEquivalent.Worksheet.Name <> UnitCellA1.Worksheet.Name))
        ' The cell below the new row, for callers that move it to column A.
        Return signSwitchCell.Offset(1)
    End Function

End Class
