Imports SpreadsheetGear

Public Class FormulaPutter
    Public Shared Sub SetFormula(destRange As IRange, formula As String)
        SetFormula(destRange, formula, Nothing)
    End Sub

    Public Shared Sub SetFormula(destRange As IRange, formula As String, sourceVar As ISourceModelVariable)
        Try
            destRange.Formula = formula                      'No need for the formatting of variable if we're in the DLL
        Catch ex As Exception
            ' Without a source variable, the failure is only logged. With one, it becomes a
            ' CalmetoFormulaException naming that variable.
            If sourceVar Is Nothing Then
                Telemetry.SubmitIssue("The formula " & formula & " is not valid", Nothing)
            Else
                Telemetry.SubmitIssue("The formula for '" & sourceVar.Name & "' (= " & sourceVar.SourceFormula & ") could not be converted to an Excel formula", Nothing)
                Throw New CalmetoFormulaException(sourceVar)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This always rethrows on failure. sourceVar is read in the message, so it must not be
    ''' Nothing.
    ''' </summary>
    Public Shared Sub SetFormulaR1C1(destRange As IRange, formulaR1C1 As String, sourceVar As ISourceModelVariable)
        Try
            destRange.FormulaR1C1 = formulaR1C1                      'No need for the formatting of variable if we're in the DLL
        Catch ex As Exception
            Telemetry.SubmitIssue("The formula for '" & sourceVar.Name & "' (= " & sourceVar.SourceFormula & ") could not be converted to an R1C1 Excel formula", Nothing)
            Throw New CalmetoFormulaException(sourceVar)
        End Try
    End Sub

    ''' <summary>
    ''' On failure, both sourceVar and val are read in the message.
    ''' </summary>
    Friend Shared Sub SetValue(destRange As IRange, val As Object, sourceVar As ISourceModelVariable)
        Try
            destRange.Value = val
        Catch ex As Exception
            Telemetry.SubmitIssue("The input value for '" & sourceVar.Name & "' of (" & val.ToString & ") could not be converted to an Excel value", Nothing)
            Throw New CalmetoFormulaException(sourceVar)
        End Try
    End Sub

End Class
