Imports SpreadsheetGear

Partial Friend Class ResultLine

    ''' <summary>
    ''' Records where an actuals input sits on the report-format sheet and writes its values there:
    ''' a multi-value input along the periods, a single value (or a formula starting with "=") in
    ''' the first period cell.
    ''' </summary>
    Private Sub insertInputs(inputSheet As WorksheetExtended, firstFormulaCell As IRange, inputVar As ISourceModelVariable, subscriptElements As MMElements)
        inputVar.InitialisePositionInExcel(firstFormulaCell, subscriptElements)
        If inputVar.IsMultiValueInput Then
            InputItemInserter.InsertInputValues(firstFormulaCell.Cells(0, 0, 0, _numberOfPeriods - 1), inputVar.GetMultiValueInputs(subscriptElements), inputVar.Name)
        Else
            Dim value As String = inputVar.ConstantValue(inputVar.MainAxis, subscriptElements)
            If value IsNot Nothing AndAlso value.StartsWith("=") Then
                FormulaPutter.SetFormula(firstFormulaCell, value, inputVar)
            Else
                FormulaPutter.SetValue(firstFormulaCell, value, inputVar)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Input styles over the line's period cells, then the variable's own number format.
    ''' </summary>
    Private Sub applyInputFormatting(firstFormulaCell As IRange, inputVar As ISourceModelVariable, inputSheet As WorksheetExtended, columnsInOutputRow As Integer)
        Dim inputCells As IRange = firstFormulaCell.Cells(0, 0, 0, Math.Max(columnsInOutputRow, 1) - 1)
        StyleApplier.ApplyInputStyle(inputCells)
        If inputVar.IsDate Then StyleApplier.applyInputDateStyle(inputCells)
        If inputVar.IsPercent Then StyleApplier.ApplyInputPercentStyle(inputCells)
        StyleApplier.OverrideNumberFormatIfNeeded(inputCells, inputVar)
    End Sub

End Class
