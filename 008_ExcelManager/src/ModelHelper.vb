' Inspects and repairs error cells in workbooks. ScrubRefErrors hands the sheets to
' privScrubRefErrors. That method turns off display alerts and automatic calculation once, walks
' the visible worksheets with scrubRefErrorsOneSheet, and restores both settings afterwards.
' scrubRefErrorsOneSheet finds formula cells showing #REF and passes them to toggleFormula, which
' writes each formula out and back in. The HasErrors overloads do the same visibility walk for a
' NetOffice or a SpreadsheetGear workbook and report whether any error cell exists, optionally
' ignoring #N/A.
Imports NetOffice.ExcelApi.Enums
Imports FenbeRo

Public Class ModelHelper

    Private Shared Function scrubRefErrorsOneSheet(tSheet As NetOffice.ExcelApi.Worksheet) As Boolean
        Dim errorsScrubbed As Boolean

        Dim errCellRange As NetOffice.ExcelApi.Range
        Try
            ' SpecialCells throws when no cell matches, so a sheet without error formulas ends
            ' here with False.
            errCellRange = tSheet.Cells.SpecialCells(XlCellType.xlCellTypeFormulas, XlSpecialCellsValue.xlErrors)
        Catch ex As Exception
            Return False
        End Try

        If errCellRange IsNot Nothing Then
            If errCellRange.Count > 0 Then
                For Each cell In errCellRange
                    If cell.Text.ToString.Contains("#REF") Then
                        toggleFormula(cell)
                        errorsScrubbed = True
                    End If
                Next
            End If
        End If

        Return errorsScrubbed

    End Function

    Private Shared Sub toggleFormula(tcell As NetOffice.ExcelApi.Range)
        Dim myF As String
        Try
            ' If the formula cannot be read, the cell is left untouched.
            myF = tcell.Formula
        Catch ex As Exception
            Return
        End Try
        ' Only cells whose own formula text holds #REF are rewritten; cells that merely inherit
        ' the error from a precedent keep their formula as it is.
        If myF.Contains("#REF") Then
            tcell.Formula = "0"
            tcell.Formula = myF
        End If
    End Sub

    ''' <summary>
    ''' Checks only the visible sheets for errors
    ''' </summary>
    ''' <param name="pBook"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Returns true if at least one ref error was scrubbed
    ''' This magnitude of error is relatively benign and should be handled automatically
    ''' </remarks>
    Public Shared Function ScrubRefErrors(pBook As NetOffice.ExcelApi.Workbook) As Boolean

        If pBook Is Nothing Then
            Telemetry.SubmitIssue("Tried to scrub ref errors from a non-existant workbook", Nothing)
            Return False
        End If
        Dim sheets As NetOffice.ExcelApi.Sheets = ExcelTrier.tryGetworksheets(pBook, False)
        If sheets Is Nothing Then Return False

        ' A failed or empty result from the wrapped call counts as no errors scrubbed.
        Return ExcelTrier.tryExcelFunction(Function() privScrubRefErrors(sheets), False, False).GetValueOrDefault

    End Function

    ''' <summary>
    ''' Ensures the heavy handed slow call to shut off display alerts and calculation is done only ONCE for all sheets
    ''' </summary>
    Private Shared Function privScrubRefErrors(tSheets As NetOffice.ExcelApi.Sheets) As Boolean
        Dim errorsScrubbed As Boolean = False

        Dim trueApp As NetOffice.ExcelApi.Application = tSheets.Application

        ' Both settings are read as nullable values so that only values actually read are restored
        ' in the Finally block.
        Dim storedDisplayAlert As Nullable(Of Boolean) = ExcelTrier.tryGetDisplayAlerts(trueApp, False)
        ExcelTrier.trySetDisplayAlerts(trueApp, False, False)
        Dim storedCalc As Nullable(Of XlCalculation) = ExcelTrier.tryGetCalculation(trueApp, False)
        ExcelTrier.trySetCalculation(trueApp, XlCalculation.xlCalculationManual)
        Try
            For Each potentialSheet In tSheets
                Dim tSheet As NetOffice.ExcelApi.Worksheet = TryCast(potentialSheet, NetOffice.ExcelApi.Worksheet)
                ' True converts to -1, the value of xlSheetVisible, so hidden (0) and very hidden
                ' (2) sheets are skipped, and chart sheets fail the cast.
                If tSheet IsNot Nothing AndAlso tSheet.Visible = True Then
                    ' A failure on one sheet yields False for that sheet and the loop moves on.
                    If ExcelTrier.tryExcelFunction(Function() scrubRefErrorsOneSheet(tSheet), False, True).GetValueOrDefault Then
                        errorsScrubbed = True
                    End If
                End If
            Next
        Catch ex As OfficeException
            'just fail to fix it

        Finally
            If storedDisplayAlert.HasValue Then
                ExcelTrier.trySetDisplayAlerts(tSheets.Application, storedDisplayAlert.GetValueOrDefault, False)
            End If
            If storedCalc.HasValue Then
                ExcelTrier.trySetCalculation(trueApp, storedCalc.GetValueOrDefault)
            End If
        End Try
        Return (errorsScrubbed)

    End Function

    Private Shared Function hasErrorCells(pSheet As NetOffice.ExcelApi.Worksheet) As Boolean
        Return hasErrorCells(pSheet, False)
    End Function

    Private Shared Function hasErrorCells(pSheet As NetOffice.ExcelApi.Worksheet, ignoreNA As Boolean) As Boolean
        Dim errCellRange As NetOffice.ExcelApi.Range
        Try
            errCellRange = pSheet.Cells.SpecialCells(XlCellType.xlCellTypeFormulas, XlSpecialCellsValue.xlErrors)

            ' Without ignoreNA, finding any error formula is enough; with it, the first error cell
            ' not showing #N/A returns True, and a range of only #N/A cells returns False.
            If ignoreNA Then
                For Each cell In errCellRange
                    If Not cell.Text.ToString.Contains("#N/A") Then
                        Return True
                    End If
                Next
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Overloads Shared Function HasErrors(pBook As NetOffice.ExcelApi.Workbook) As Boolean
        Return HasErrors(pBook, False)
    End Function

    Public Overloads Shared Function HasErrors(pBook As NetOffice.ExcelApi.Workbook, ignoreNA As Boolean) As Boolean

        Dim tSheets As NetOffice.ExcelApi.Sheets = ExcelTrier.tryGetworksheets(pBook, False)
        If tSheets Is Nothing Then Return False

        For Each potentialSheet In tSheets
            Dim tSheet As NetOffice.ExcelApi.Worksheet = TryCast(potentialSheet, NetOffice.ExcelApi.Worksheet)

            If tSheet IsNot Nothing Then
                ' A sheet whose visibility cannot be read is treated as hidden.
                If ExcelTrier.tryExcelFunction(Function() tSheet.Visible = True, False, False).GetValueOrDefault Then
                    If ExcelTrier.tryExcelFunction(Function() hasErrorCells(tSheet, ignoreNA), False, False).GetValueOrDefault Then
                        ' The search stops at the first visible sheet that has an error cell.
                        Return True
                    End If
                End If
            End If
        Next
        Return False

    End Function

    Public Overloads Shared Function HasErrors(pBook As SpreadsheetGear.IWorkbook) As Boolean
        Return HasErrors(pBook, False)
    End Function

    Public Overloads Shared Function HasErrors(pBook As SpreadsheetGear.IWorkbook, ignoreNA As Boolean) As Boolean


        For Each tSheet As SpreadsheetGear.IWorksheet In pBook.Worksheets

            ' The sheet named exactly REVIEW is skipped, as are hidden sheets.
            If tSheet.Visible = SpreadsheetGear.SheetVisibility.Visible AndAlso tSheet.Name <> "REVIEW" Then

                ' Every cell of the used range is visited, so the cost grows with the sheet's used
                ' area.
                For Each xRange As SpreadsheetGear.IRange In tSheet.UsedRange
                    If xRange.ValueType = SpreadsheetGear.ValueType.Error Then
                        ' With ignoreNA set, an error is reported only when its text does not
                        ' contain #N/A.
                        If Not ignoreNA Then Return True
                        If Not xRange.Text.Contains("#N/A") Then Return True
                    End If
                Next

            End If
        Next

        Return False

    End Function

End Class
