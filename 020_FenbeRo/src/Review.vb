' Adds optional review markers to a generated workbook. insertReviewColumnIfNeeded writes into
' column A of a destination row. For a local clone it writes a formula pointing at the original
' row's column A. Otherwise it writes a "?" cell with a Y/N/? dropdown and colour rules.
' AddReviewSheetIfNeeded fills a review sheet with one row per typed worksheet when reviewing is
' on, and deletes that sheet when it is off.
Imports SpreadsheetGear

Friend Class Review
    Friend Shared Sub insertReviewColumnIfNeeded(destCell As SpreadsheetGear.IRange, variableDefn As ISourceModelVariable, ByVal subscripts As MMElements)
        ' Uses the shared options instance for the flag, so callers need not pass it.
        insertReviewColumnIfNeeded(destCell, variableDefn, subscripts, ModelMakerOptions.Instance.ReviewColumn)
    End Sub
    Friend Shared Sub insertReviewColumnIfNeeded(destCell As SpreadsheetGear.IRange, variableDefn As ISourceModelVariable, ByVal subscripts As MMElements, reviewColumn As Boolean)
        If reviewColumn Then
            ' Only variables not internal to the source model get a review cell.
            If variableDefn.SourceModelInternal = False Then
                'to reproduce a range which is in the middle of a series of summed variables, we need to compute the sum here, not just the single variable
                If variableDefn.IsLocalClone Then
                    Dim OriginalWhereContents = variableDefn.OriginalExcelRange(subscripts, variableDefn.MainAxis)
                    ' Column index 0 of the original's row is its review cell, so the clone's
                    ' column A mirrors the original's review status.
                    Dim OriginalWhereLHS As SpreadsheetGear.IRange = OriginalWhereContents.Worksheet.Cells(OriginalWhereContents.Row, 0)
                    ' The row is absolute and the column relative, and the sheet name is included,
                    ' so the reference still resolves from another sheet.
                    destCell.Worksheet.Cells(destCell.Row, 0).Formula = "= " & OriginalWhereLHS.GetAddress(True, False, ReferenceStyle.A1, True)
                Else
                    'add review columns - first make it obvious
                    With destCell.Worksheet.Cells(destCell.Row, 0)
                        ' Starting at "?" makes an unreviewed row show orange until someone picks
                        ' Y or N.
                        .Value = "?"
                        With .Validation
                            ' The Stop alert style rejects any typed entry other than Y, N or ?.
                            .Add(SpreadsheetGear.ValidationType.List, SpreadsheetGear.ValidationAlertStyle.Stop, SpreadsheetGear.ValidationOperator.Default, "Y,N,?", "")
                            .InCellDropdown = True
                        End With

                        ' Each of the three rules matches the exact text, so the fill follows the
                        ' dropdown choice.
                        With .FormatConditions.Add(SpreadsheetGear.FormatConditionType.CellValue, SpreadsheetGear.FormatConditionOperator.Equal, "=""Y""", "")
                            .Interior.Color = SpreadsheetGear.Colors.Green
                        End With
                        With .FormatConditions.Add(SpreadsheetGear.FormatConditionType.CellValue, SpreadsheetGear.FormatConditionOperator.Equal, "=""N""", "")
                            .Interior.Color = SpreadsheetGear.Colors.Red
                        End With
                        With .FormatConditions.Add(SpreadsheetGear.FormatConditionType.CellValue, SpreadsheetGear.FormatConditionOperator.Equal, "=""?""", "")
                            .Interior.Color = SpreadsheetGear.Colors.Orange
                        End With
                    End With
                End If

            End If

        End If

    End Sub

    Friend Shared Sub AddReviewSheetIfNeeded(reviewColumn As Boolean, _myBook As WorkbookExtended, reviewSheetName As String, reviewTableTopLeftRange As String)
        'first go to review sheet, multiply column A by three, then add names
        If reviewColumn Then
            ' Only checks that the sheet exists; a missing sheet or anchor name surfaces as
            ' NotImplementedException.
            Try
                Dim sheetTest As WorksheetExtended = _myBook.WorksheetByFullName(reviewSheetName)
            Catch ex As Exception
                Throw New NotImplementedException
            End Try
            Dim sheetNames As SpreadsheetGear.IRange
            Try
                sheetNames = _myBook.Names(reviewTableTopLeftRange).RefersToRange
            Catch ex As Exception
                Throw New NotImplementedException
            End Try
            ' Counts worksheets whose type is not Undefined; the same filter decides which sheets
            ' get a row below.
            Dim iCount As Integer = 0
            For Each ws As WorksheetExtended In _myBook.WorksheetsExtended
                If ws.Type <> MMSheetType.Undefined Then
                    iCount += 1
                End If
            Next
            ' Inserts iCount - 2 rows under the anchor, e.g. 5 typed sheets gives 3 inserted rows;
            ' with 2 or fewer nothing is inserted.
            For i = 0 To iCount - 3
                sheetNames.Offset(1).EntireRow.Insert()
            Next
            Dim lRowOffset As Integer = 0
            For Each ws As WorksheetExtended In _myBook.WorksheetsExtended
                If ws.Type <> MMSheetType.Undefined Then
                    ' The sheet name goes one column left of the anchor, and the anchor's five
                    ' cells are copied across each row, including onto itself for row 0.
                    sheetNames.Offset(lRowOffset, -1).Value = ws.Name
                    sheetNames.Cells(0, 0, 0, 4).Copy(sheetNames.Offset(lRowOffset, 0))
                    lRowOffset += 1
                End If
            Next
        Else
            Try
                ' Any failure, such as the sheet not existing, is swallowed so turning reviewing
                ' off never stops the build.
                _myBook.DeleteWorksheet(reviewSheetName)
            Catch ex As Exception

            End Try

        End If


    End Sub
End Class
