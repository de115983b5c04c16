Option Explicit On

Imports FenbeRo
Imports SpreadsheetGear

Friend Class SGRangeHelper
        ''' <summary>
        ''' Only Income, Balance, CAlloc, Cashflow, Equity, Memo and InpC sheets are searched. Every
        ''' other sheet gives Nothing, which callers treat as nothing to act on.
        ''' </summary>
        Friend Shared Function RealLastCell(sheet As WorksheetExtended) As SpreadsheetGear.IRange

        Select Case sheet.Type
            Case MMSheetType.Income, MMSheetType.Balance, MMSheetType.CAlloc, MMSheetType.Cashflow, MMSheetType.Equity, MMSheetType.Memo
                Return FindLastUsedCellOptimal(sheet)
            Case Else
                If sheet.IsInpCSheet Then
                    Return FindLastUsedCellOptimal(sheet)
                Else
                    Return Nothing
                End If
        End Select

    End Function

    ''' <summary>
    ''' Finds the last used cell in a worksheet
    ''' </summary>
    ''' <param name="worksheet">The worksheet to search</param>
    ''' <returns>The last used cell or Nothing if worksheet is empty</returns>
    ''' <remarks>
    ''' The search is path dependent. Extra bounding is done to reduce the loops
    ''' Empty formulas are ignored
    ''' </remarks>
    Private Shared Function FindLastUsedCellOptimal(worksheet As IWorksheet) As IRange
        Dim usedRange As IRange = worksheet.UsedRange

        If usedRange Is Nothing Then Return Nothing

        ' These are zero-based bounds. For example, a used range starting at row 2 with 5 rows
        ' gives maxRow 6.
        Dim maxRow As Integer = usedRange.Row + usedRange.RowCount - 1
        Dim maxCol As Integer = usedRange.Column + usedRange.ColumnCount - 1
        ' lastRow and lastCol hold index + 1, so 0 means nothing was found. The final lookup
        ' subtracts the 1 again.
        Dim lastRow As Integer = 0
        Dim lastCol As Integer = 0

        ' Search from bottom-right corner
        ' First, find the last row with content
        For row As Integer = maxRow To usedRange.Row Step -1
            Dim cell = worksheet.Cells(row, usedRange.Column)
            Dim rowEnd = cell.EndRight
            ' 16383 is the last zero-based column. Landing short of it means EndRight stopped on
            ' content rather than running off an empty row.
            If (rowEnd.Column <> cell.Column) AndAlso (rowEnd.Column < 16383) AndAlso HasRealContent(rowEnd) Then
                'we know there is something in this row
                lastRow = row + 1
                lastCol = Math.Max(lastCol, rowEnd.Column + 1)
                Exit For
            Else
                If HasRealContent(cell) Then
                    lastRow = row + 1
                    For col As Integer = maxCol To usedRange.Column Step -1
                        If HasRealContent(worksheet.Cells(row, col)) Then
                            lastCol = Math.Max(lastCol, col + 1)
                            Exit For
                        End If
                    Next col
                    Exit For
                End If
            End If
        Next row

        ' Find max col separately in case a column has last content
        For col As Integer = maxCol To usedRange.Column Step -1
            Dim cell = worksheet.Cells(usedRange.Row, col)
            Dim colEnd = cell.EndDown
            ' 1048575 is the last zero-based row. Both passes only raise lastRow and lastCol
            ' through Math.Max, so the returned cell combines the two and may itself be empty.
            If (colEnd.Row <> cell.Row) AndAlso (colEnd.Row < 1048575) AndAlso HasRealContent(colEnd) Then
                lastCol = Math.Max(lastCol, col + 1)
                lastRow = Math.Max(lastRow, colEnd.Row + 1)
                Exit For
            Else
                If HasRealContent(cell) Then
                    lastCol = Math.Max(lastCol, col + 1)
                    Exit For
                End If
            End If
        Next col

        ' If no content found in used range, return Nothing
        If lastRow <= 0 OrElse lastCol <= 0 Then Return Nothing

        Return worksheet.Cells(lastRow - 1, lastCol - 1)
    End Function

    Private Shared Function HasRealContent(cell As IRange) As Boolean
        ' A cell holding only formatting has empty Formula text and does not count as used.
        Return Not String.IsNullOrEmpty(cell.Formula)
    End Function

End Class
