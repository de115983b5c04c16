Option Explicit On
Imports SpreadsheetGear
Imports FenbeRo
Imports System.Text.RegularExpressions

Public Class SGManager

    ''' <summary>
    ''' XLSB always counts as macro-capable. Otherwise only Excel8 and OpenXMLWorkbookMacroEnabled
    ''' do.
    ''' </summary>
    Public Shared Function FileFormatAllowsMacros(saveFormat As FileFormat, saveAsXLSB As Boolean) As Boolean
        If saveAsXLSB Then Return True

        Select Case saveFormat
            Case FileFormat.Excel8, FileFormat.OpenXMLWorkbookMacroEnabled
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Overloads Shared Sub HideUnusedCells(pBook As IWorkbookExtended,
                                   hideRows As Boolean,
                                   hideColumns As Boolean,
                                   DontHideColumnsToLeftOf As Integer)

        For Each ws As FenbeRo.WorksheetExtended In pBook.WorksheetsExtended
            HideUnusedCells(ws, hideRows, hideColumns, DontHideColumnsToLeftOf)
        Next

    End Sub

    ''' <summary>
    ''' Sheets that RealLastCell does not search return Nothing and are left unchanged.
    ''' </summary>
    Public Overloads Shared Sub HideUnusedCells(pSheet As WorksheetExtended,
                                                hideRows As Boolean,
                                                hideColumns As Boolean,
                                                dontHideColumnsToLeftOf As Integer)
        If pSheet Is Nothing Then
            Throw New ArgumentNullException("pSheet")
        End If

        ' Get the last used cell
        Dim lastUsedCell As IRange = SGRangeHelper.RealLastCell(pSheet)


        ' If there are no used cells, return
        If lastUsedCell Is Nothing Then Return

        ' Get the column and row of the last used cell
        Dim lastUsedColumn As Integer = lastUsedCell.Column
        Dim lastUsedRow As Integer = lastUsedCell.Row

        ' Columns left of dontHideColumnsToLeftOf and rows up to the END marker stay visible even
        ' when empty.
        If lastUsedColumn < dontHideColumnsToLeftOf Then lastUsedColumn = dontHideColumnsToLeftOf
        If lastUsedRow < pSheet.EndMarkerRow Then lastUsedRow = pSheet.EndMarkerRow

        Dim invisibleSpacer As IRange = pSheet.Cells(lastUsedRow, lastUsedColumn)

        ' Hide rows beyond the last used row
        If hideRows AndAlso invisibleSpacer.Row < GlobalConstants.GMaxRowsExcel2007 Then
            ' EntireRow returns whole row
            pSheet.Range("A" & invisibleSpacer.Row + 3 & ":XFD1048576").EntireRow.Hidden = True
        End If

        ' Hide columns beyond the last used column
        If hideColumns AndAlso invisibleSpacer.Column < GlobalConstants.GMaxColumnsExcel2007 Then
            ' Zero-based column + 1 is the first column after the spacer. EntireColumn widens the
            ' selection to full height.
            pSheet.Cells(1, invisibleSpacer.Column + 1, 1048575, 16383).EntireColumn.Hidden = True
        End If
    End Sub

    ''' <summary>
    ''' The marker goes only on Cashflow, Equity and InpC sheets, always in the first column. Empty
    ''' text inserts nothing.
    ''' </summary>
    Public Shared Sub InsertENDOnAllSheets(book As IWorkbookExtended, endRowText As String)

        If String.IsNullOrEmpty(endRowText) Then Return

        For Each mySheet As WorksheetExtended In book.WorksheetsExtended
            Select Case mySheet.Type
                Case MMSheetType.Cashflow
                    insertEndMarkerOneSheet(mySheet, endRowText, 0)
                Case MMSheetType.Equity
                    insertEndMarkerOneSheet(mySheet, endRowText, 0)
                Case Else
                    If mySheet.IsInpCSheet Then
                        insertEndMarkerOneSheet(mySheet, endRowText, 0)
                    End If
            End Select

        Next


    End Sub

    Private Shared Sub insertEndMarkerOneSheet(mySheet As WorksheetExtended, endRowText As String, endRowColumn As Integer)
        Dim newRow As Integer = mySheet.CurrentRowZeroBased() + 1
        mySheet.Cells(newRow, endRowColumn).Value = endRowText
        ' Recording the row lets HideUnusedCells keep every row down to the marker visible.
        mySheet.EndMarkerRow = newRow
    End Sub

    Public Shared Sub StripUnnecessarySheetRefs(book As IWorkbookExtended)
        For Each tSheet As WorksheetExtended In book.WorksheetsExtended
            StripUnnecessarySheetRefs(tSheet)
        Next
    End Sub

#Region "Looks for ref errors to indicate some kind of gross error in the model"

    ' If sheet refs and impact formulas are the same sheet, they never moved a cell to the sheet.
    Public Shared Sub StripUnnecessarySheetRefs(tSheetToStripFrom As WorksheetExtended)

        If tSheetToStripFrom Is Nothing Then Return

        Dim sheetName As String = tSheetToStripFrom.Name
        If String.IsNullOrEmpty(sheetName) Then Return

        ' Both forms are removed, so 'My Sheet'!A1 and Sheet1!A1 each become a plain A1 reference.
        ' The plain form is removed only where it is not the tail of a longer sheet name, so
        ' CashSheet1!A1 stays as it is.
        Dim sheetRefConEscaped As String = "'" & sheetName & "'!"
        Dim sheetRefSimple As String = "(?<![\w.])" & Regex.Escape(sheetName) & "!"
        Try
            tSheetToStripFrom.Cells.Replace(sheetRefConEscaped, "", LookAt.Part, SearchOrder.ByRows, False)
            For Each tCell As IRange In tSheetToStripFrom.UsedRange
                Dim strippedFormula As String = Regex.Replace(tCell.Formula, sheetRefSimple, "", RegexOptions.IgnoreCase)
                If strippedFormula <> tCell.Formula Then tCell.Formula = strippedFormula
            Next
        Catch ex As System.Exception

            ' The message carries the failing cell's address. It is used only to log that formula,
            ' and formulas ending in # are not reported.
            If ex.Message.StartsWith("Invalid formula at ") Then
                Try 'try to see where the error is
                    Dim errorFormula As String = tSheetToStripFrom.Range(ex.Message.Substring("Invalid formula at ".Length()).TrimEnd("."c)).Formula
                    If Not errorFormula.EndsWith("#") Then
                        Telemetry.SubmitIssue("Problem replacing the sheet reference for sheet " & sheetName & " in this formula: " & errorFormula, Nothing)
                    End If
                Catch

                End Try
            End If

        End Try

    End Sub

#End Region

#Region "Hide Unused Cells"

    ''' <summary>
    ''' Fixes a painful problem with worksheets not using up cells in sheets
    ''' does not respect a PAF so inactive rows get hidden
    ''' </summary>
    ''' <param name="bookToHide"></param>
    ''' <remarks></remarks>
    Public Overloads Shared Sub ClearUnusedCells(bookToHide As IWorkbookExtended)

        For Each sheet As WorksheetExtended In bookToHide.WorksheetsExtended
            ClearUnusedCells(sheet)
        Next

    End Sub

    ''' <summary>
    ''' This uses UsedRange, not RealLastCell, so formatted-only cells count as used here.
    ''' </summary>
    Public Overloads Shared Sub ClearUnusedCells(pSheet As WorksheetExtended)
        If pSheet Is Nothing Then
            Throw New ArgumentNullException("pSheet")
        End If

        ' Get the used range
        Dim lastUsedCell As IRange = pSheet.UsedRange

        Select Case pSheet.Type
            Case MMSheetType.Income,
                    MMSheetType.Balance,
                    MMSheetType.CAlloc,
                    MMSheetType.Cashflow,
                    MMSheetType.Equity,
                    MMSheetType.Memo
                ' If there are no used cells, return
                If lastUsedCell Is Nothing Then Return

                ' Get the column and row of the last used cell
                Dim lastUsedColumn As Integer = lastUsedCell.ColumnCount - 1
                ' These offsets point inside the used range itself, so for a used range of B2:F10
                ' invisibleSpacer is F10.
                Dim lastUsedRow As Integer = lastUsedCell.RowCount - 1

                Dim invisibleSpacer As IRange = lastUsedCell.Cells(lastUsedRow, lastUsedColumn)

                ' Delete rows beyond the last used row
                If invisibleSpacer.Row < GlobalConstants.GMaxRowsExcel2007 Then
                    ' With F10, Row is 9, so deletion starts at "A11", the row directly below,
                    ' leaving no blank rows.
                    Dim RowsToDelete As IRange = pSheet.Range("A" & invisibleSpacer.Row + 2 & ":XFD1048576").EntireRow
                    RowsToDelete.ClearFormats()
                    RowsToDelete.Delete()
                End If

                ' Delete columns beyond the last used column
                If invisibleSpacer.Column < 16384 - 37 Then
                    Dim ColsToDelete As IRange = pSheet.Cells(1, invisibleSpacer.Column + 3, 1048575, 16383).EntireColumn
                    ColsToDelete.ClearFormats()
                    ColsToDelete.Delete()
                End If

            Case Else
                ' InpC sheets get the same clearing as the listed types. All other sheets are
                ' untouched.
                If pSheet.IsInpCSheet Then
                    ' If there are no used cells, return
                    If lastUsedCell Is Nothing Then Return

                    ' Get the column and row of the last used cell
                    Dim lastUsedColumn As Integer = lastUsedCell.ColumnCount - 1
                    Dim lastUsedRow As Integer = lastUsedCell.RowCount - 1

                    Dim invisibleSpacer As IRange = lastUsedCell.Cells(lastUsedRow, lastUsedColumn)

                    ' Delete rows beyond the last used row
                    If invisibleSpacer.Row < GlobalConstants.GMaxRowsExcel2007 Then
                        Dim RowsToDelete As IRange = pSheet.Range("A" & invisibleSpacer.Row + 2 & ":XFD1048576").EntireRow
                        RowsToDelete.ClearFormats()
                        RowsToDelete.Delete()
                    End If

                    ' Delete columns beyond the last used column
                    If invisibleSpacer.Column < 16384 - 37 Then
                        Dim ColsToDelete As IRange = pSheet.Cells(1, invisibleSpacer.Column + 3, 1048575, 16383).EntireColumn
                        ColsToDelete.ClearFormats()
                        ColsToDelete.Delete()
                    End If
                End If
        End Select

    End Sub

#End Region


End Class
